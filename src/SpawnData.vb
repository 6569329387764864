Imports Coniclysm.Graphics
Imports Microsoft.Xna.Framework
Imports Microsoft.Xna.Framework.Content

Friend Module SpawnData

#Region "Constants"
    ''' <summary>
    ''' TimeSpan(days, hours, minutes, seconds, ms), so this is ten minutes.
    ''' </summary>
    Friend ReadOnly ExpiryDuration As New TimeSpan(0, 0, 10, 0, 0)

#End Region

#Region "Fields"
    Friend Catalog As AbilityController
    Friend EntityTypes As EmitterConfig()

    Friend SpawnKind01 As EmitterConfig, SpawnKind02 As EmitterConfig, SpawnKind03 As EmitterConfig, SpawnKind04 As EmitterConfig,
        SpawnKind05 As EmitterConfig, SpawnKind06 As EmitterConfig, SpawnKind07 As EmitterConfig, SpawnKind08 As EmitterConfig,
        SpawnKind09 As EmitterConfig, SpawnKind10 As EmitterConfig, SpawnKind11 As EmitterConfig, SpawnKind12 As EmitterConfig,
        SpawnKind13 As EmitterConfig, SpawnKind14 As EmitterConfig, SpawnKind15 As EmitterConfig, SpawnKind16 As EmitterConfig,
        SpawnKind17 As EmitterConfig, SpawnKind18 As EmitterConfig, SpawnKind19 As EmitterConfig, SpawnKind20 As EmitterConfig,
        SpawnKind21 As EmitterConfig, SpawnKind22 As EmitterConfig, SpawnKind23 As EmitterConfig, SpawnKind24 As EmitterConfig,
        SpawnKind25 As EmitterConfig, SpawnKind26 As EmitterConfig, SpawnKind27 As EmitterConfig, SpawnKind28 As EmitterConfig,
        SpawnKind29 As EmitterConfig

    Friend SpawnCount As Integer

#End Region

#Region "Methods"

    Friend Function RandomDistance(ByVal rng As Random) As Single
        ' NextDouble is in [0, 1), so the result is at least 20000 and below 35000.
        Return CSng(rng.NextDouble()) * 15000.0F + 20000.0F
    End Function

    Friend Function RandomOffset(ByVal rng As Random) As Vector3
        ' Each axis is drawn separately and always positive, so offsets lie in the positive
        ' octant. Their length falls between about 34641 and 60622.
        Return New Vector3(RandomDistance(rng), RandomDistance(rng), RandomDistance(rng))
    End Function

    Private Function LoadModels(ByVal content As ContentManager, ByVal names As String()) As List(Of CEntityModel)
        ' One model per name, in order; an empty array gives an empty list.
        Dim models As New List(Of CEntityModel)(names.Length)
        For i As Integer = 0 To names.Length - 1
            models.Add(New CEntityModel(content, names(i)))
        Next
        Return models
    End Function

#End Region

End Module
