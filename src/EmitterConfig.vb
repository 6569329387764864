' Holds one spawnable type's fixed settings, read directly through Friend fields, plus a running
' score tally. The constructor sets each ReadOnly field once and builds Bounds from the first
' model. CanSpawn checks those limits against a StarSystem. RecordScore feeds the total, best and
' count that the score getters read. Name, description and hidden state come from the
' AchievementData.Resources entry at TypeID.
Imports Microsoft.Xna.Framework.Graphics
Imports Coniclysm.Graphics

Friend NotInheritable Class EmitterConfig

#Region "Structure Variables"
    Private ReadOnly TypeID As Integer
    Friend ReadOnly _minCount As Integer
    Friend ReadOnly _models As List(Of CEntityModel)
    Friend ReadOnly _turnRate As Single
    Friend ReadOnly Bounds As OrientedBox
    Friend ReadOnly _tint As Color
    Friend ReadOnly _group As Integer
    Friend ReadOnly _isRepeating As Boolean
    Friend ReadOnly _isFixed As Boolean
    Friend ReadOnly _label As String
    Friend ReadOnly _isHidden As Boolean
    Friend ReadOnly _isLocked As Boolean
    Friend ReadOnly _isLooping As Boolean
    Private TotalScore As Integer
    Private ScoreCount As Integer
    Private BestScore As Integer
    Friend ReadOnly _maxCount As Integer = 1
    Friend ReadOnly _step As Integer = 1
    Friend ReadOnly _scale As Single = 1.0F
    Friend ReadOnly _range As Single = 10.0F
    Friend ReadOnly _tier As Tier = Tier.C
    Friend ReadOnly _isEnabled As Boolean = True
    Friend ReadOnly _cost As Integer = -1
    Friend ReadOnly _maxHealth As Integer = 1000
    Friend ReadOnly _weight As Single = 1.0F
    Friend Abilities As New List(Of AbilityController.Ability)
    Friend Enum Tier
        C
    End Enum
#End Region

    ''' <summary>
    ''' models must hold at least one entry because Bounds is built from models(0); the caller's
    ''' list is kept rather than copied, so later changes to it show in _models.
    ''' </summary>
    Friend Sub New(ByVal typeIndex As Integer, ByVal models As List(Of CEntityModel), ByVal tint As Color, ByVal minCount As Integer, ByVal maxCount As Integer, ByVal stepCount As Integer, ByVal maxHealth As Integer, ByVal isFixed As Boolean, ByVal isRepeating As Boolean, ByVal weight As Single, ByVal isHidden As Boolean, ByVal isLocked As Boolean, ByVal cost As Integer, ByVal range As Single, ByVal scale As Single, ByVal turnRate As Single, ByVal isEnabled As Boolean, ByVal isLooping As Boolean, ByVal tier As Tier, ByVal group As Integer, ByVal label As String)
        TypeID = typeIndex
        _models = models
        _minCount = minCount
        _maxCount = maxCount
        _step = stepCount
        _scale = scale
        _maxHealth = maxHealth
        _isFixed = isFixed
        _isRepeating = isRepeating
        _weight = weight
        _isHidden = isHidden
        _isLocked = isLocked
        _range = range
        _tier = tier
        _isEnabled = isEnabled
        _turnRate = turnRate
        Bounds = New OrientedBox(models(0).GetBoundingBox())
        _tint = tint
        _group = group
        _cost = cost
        _isLooping = isLooping
        _label = label
    End Sub

    ''' <summary>
    ''' Both tests must pass: the level must be at least _minCount and CountOccupantsOfFaction must
    ''' be below _maxCount; with _minCount 2 and _maxCount 3, level 2 with 2 occupants returns True,
    ''' with 3 occupants False.
    ''' </summary>
    Friend Function CanSpawn(ByVal target As StarSystem, ByVal spawn As SpawnInfo) As Boolean
        If target.GetLevel() >= _minCount AndAlso target.CountOccupantsOfFaction(spawn, Me) < _maxCount Then
            Return True
        End If
        Return False
    End Function

    Friend Function GetTypeIndex() As Integer
        Return TypeID
    End Function

    ''' <summary>
    ''' BestScore starts at 0, so it stays 0 while only negative scores arrive; recording 5 then -3
    ''' gives total 2, count 2, best 5.
    ''' </summary>
    Friend Sub RecordScore(ByVal score As Integer)
        TotalScore += score
        If score > BestScore Then
            BestScore = score
        End If
        ScoreCount += 1
    End Sub

    Friend Function GetTotalScore() As Integer
        Return TotalScore
    End Function

    Friend Function GetAverageScore() As Single
        ' Before any RecordScore the count is 0, so the Single division is 0/0 and gives NaN
        ' instead of throwing; after scores 5 and -3 it returns 1.0.
        Return CSng(TotalScore) / CSng(ScoreCount)
    End Function

    Friend Function GetBestScore() As Integer
        Return BestScore
    End Function

    ''' <summary>
    ''' This, GetDescription and IsHidden all require TypeID to index an entry in
    ''' AchievementData.Resources.
    ''' </summary>
    Friend Function GetName() As String
        Return AchievementData.Resources(TypeID).GetLabel()
    End Function

    Friend Function GetDescription() As String
        Return AchievementData.Resources(TypeID).GetValue()
    End Function

    Friend Function IsHidden() As Boolean
        Return Not AchievementData.Resources(TypeID).IsEnabled()
    End Function

End Class
