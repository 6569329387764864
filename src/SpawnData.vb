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

    ''' <summary>
    ''' Builds the 29 entity definitions once; later calls return at once. SpawnKindNN gets type
    ''' index NN - 1, which is its entry in AchievementData.Resources (name, description, hidden
    ''' flag) and in a record's entity counters, and EntityTypes holds them in type-index order.
    ''' </summary>
    Friend Sub LoadEntityTypes(ByVal content As ContentManager)
        If EntityTypes IsNot Nothing Then Return
        Dim types(28) As EmitterConfig
        For index As Integer = 0 To types.Length - 1
            types(index) = LoadEntityType(content, index)
        Next
        SpawnKind01 = types(0) : SpawnKind02 = types(1) : SpawnKind03 = types(2) : SpawnKind04 = types(3)
        SpawnKind05 = types(4) : SpawnKind06 = types(5) : SpawnKind07 = types(6) : SpawnKind08 = types(7)
        SpawnKind09 = types(8) : SpawnKind10 = types(9) : SpawnKind11 = types(10) : SpawnKind12 = types(11)
        SpawnKind13 = types(12) : SpawnKind14 = types(13) : SpawnKind15 = types(14) : SpawnKind16 = types(15)
        SpawnKind17 = types(16) : SpawnKind18 = types(17) : SpawnKind19 = types(18) : SpawnKind20 = types(19)
        SpawnKind21 = types(20) : SpawnKind22 = types(21) : SpawnKind23 = types(22) : SpawnKind24 = types(23)
        SpawnKind25 = types(24) : SpawnKind26 = types(25) : SpawnKind27 = types(26) : SpawnKind28 = types(27)
        SpawnKind29 = types(28)
        EntityTypes = types
    End Sub

    ''' <summary>
    ''' The game's table of per-kind values is not in the source, so every kind gets the values that
    ''' EmitterConfig's field initializers name (at most 1 per faction and system, 1 shield, speed
    ''' gain 1 and top speed 10, tier C, oriented, never idles out, 1000 health, weight 1), white,
    ''' level 0, a turn rate of 0.1 (Turn needs one above 0) and no sound. The number of models is
    ''' the number of parts the kind's class draws; their assets are named after the kind.
    ''' </summary>
    Private Function LoadEntityType(ByVal content As ContentManager, ByVal typeIndex As Integer) As EmitterConfig
        Dim kindNumber As Integer = typeIndex + 1
        Dim partCount As Integer = 1
        Select Case kindNumber
            Case 5 : partCount = 3
            Case 1, 7, 9, 10, 14, 15, 16, 22, 23 : partCount = 2
        End Select
        Dim names(partCount - 1) As String
        For part As Integer = 0 To partCount - 1
            names(part) = "Models\Kind" & kindNumber.ToString("00") & "_" & part.ToString()
        Next
        Return New EmitterConfig(typeIndex, LoadModels(content, names), Graphics.Color.White, 0, 1, 1, 1000, False, False, 1.0F, False, False, -1, 10.0F, 1.0F, 0.1F, True, False, EmitterConfig.Tier.C, 0, Nothing)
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
