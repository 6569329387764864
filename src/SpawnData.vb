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
    ''' The game's table of per-kind values is not in the source; these are the plainest values with
    ''' which each kind's own code does what it is written to do. Columns: the lowest system level
    ''' the kind spawns at (for the hostile ships' spells, their tier: 1 to 11 in kind order), at
    ''' most this many per faction and system (six faces; a squad of five), max health (a shot's is
    ''' its damage and its cost), no health limit (the boss and the seeker units, which sit in the
    ''' Core and carry over a million), heads back to its system's shield when low or overfull,
    ''' solid (the player and the face parts push apart instead of trading damage), top speed and
    ''' arrival distance, speed gained per update, and the part of a turn taken per update (0.5
    ''' brings a mover onto its target instead of circling it). The rest are EmitterConfig's
    ''' defaults: white, one shield, weight 1, box collisions, never idles out, oriented, no sound.
    ''' The number of models is the number of parts the kind's class draws; their assets are named
    ''' after the kind.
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
        Dim models As List(Of CEntityModel) = LoadModels(content, names)
        Select Case kindNumber
            '                             level, max, health, no limit, returns, solid, speed, gain, turn
            Case 1 : Return Kind(typeIndex, models, 1, 1, 500, False, False, False, 100.0F, 5.0F, 0.5F)      ' HomingProjectile
            Case 2 : Return Kind(typeIndex, models, 0, 1, 2100, False, False, True, 100.0F, 2.0F, 0.5F)      ' PlayerShip
            Case 3 : Return Kind(typeIndex, models, 2, 1, 500, False, False, False, 100.0F, 5.0F, 0.5F)      ' Beam
            Case 4 : Return Kind(typeIndex, models, 3, 5, 500, False, False, False, 100.0F, 5.0F, 0.5F)      ' SquadMember
            Case 5 : Return Kind(typeIndex, models, 0, 2, 3000, False, True, False, 100.0F, 5.0F, 0.5F)      ' HostileShip
            Case 6 : Return Kind(typeIndex, models, 4, 1, 500, False, False, False, 100.0F, 5.0F, 0.5F)      ' ChaseBehaviour
            Case 7 : Return Kind(typeIndex, models, 0, 6, 1000, False, False, True, 100.0F, 5.0F, 0.5F)      ' AnchoredPart
            Case 8 : Return Kind(typeIndex, models, 5, 1, 500, False, False, False, 100.0F, 5.0F, 0.5F)      ' EscortTask
            Case 9 : Return Kind(typeIndex, models, 6, 1, 500, False, False, False, 100.0F, 5.0F, 0.5F)      ' OrbitalEffect
            Case 10 : Return Kind(typeIndex, models, 0, 1, 1000, False, False, False, 100.0F, 5.0F, 0.5F)    ' Hunter
            Case 11 : Return Kind(typeIndex, models, 0, 1, 25, False, False, False, 4096.0F, 1.0F, 0.1F)     ' Projectile
            Case 12 : Return Kind(typeIndex, models, 0, 1, 200, False, False, False, 100.0F, 5.0F, 0.5F)     ' ChaseBehavior
            Case 13 : Return Kind(typeIndex, models, 0, 2, 1000, False, False, False, 100.0F, 5.0F, 0.5F)    ' TargetSeeker
            Case 14 : Return Kind(typeIndex, models, 0, 1, 1000, True, False, False, 200.0F, 5.0F, 0.5F)     ' SeekerUnit
            Case 15 : Return Kind(typeIndex, models, 0, 1, 1000, False, False, False, 100.0F, 5.0F, 0.5F)    ' Orbiter
            Case 16 : Return Kind(typeIndex, models, 7, 1, 500, False, False, False, 100.0F, 5.0F, 0.5F)     ' Turret2
            Case 17 : Return Kind(typeIndex, models, 8, 1, 500, False, False, False, 100.0F, 5.0F, 0.5F)     ' BurstWeapon
            Case 18 : Return Kind(typeIndex, models, 9, 1, 500, False, False, False, 100.0F, 5.0F, 0.5F)     ' CombatAiBehaviour
            Case 19 : Return Kind(typeIndex, models, 10, 1, 500, False, False, False, 100.0F, 5.0F, 0.5F)    ' Wisp
            Case 20 : Return Kind(typeIndex, models, 11, 1, 500, False, False, False, 100.0F, 5.0F, 0.5F)    ' SeekerSpell
            Case 21 : Return Kind(typeIndex, models, 0, 1, 10000, True, False, False, 100.0F, 5.0F, 0.5F)   ' BossController
            Case 26 : Return Kind(typeIndex, models, 0, 1, 500, False, False, False, 100.0F, 5.0F, 0.5F)     ' ChaserUnit
            Case 27 : Return Kind(typeIndex, models, 0, 1, 300, False, False, False, 100.0F, 5.0F, 0.5F)     ' Pursuer
            ' 22 to 25 and 28 (the shield's FadingObjects, whose health the shield gives) and 29
            ' (MarkerEntity).
            Case Else : Return Kind(typeIndex, models, 0, 1, 1000, False, False, False, 100.0F, 5.0F, 0.5F)
        End Select
    End Function

    Private Function Kind(ByVal typeIndex As Integer, ByVal models As List(Of CEntityModel), ByVal minLevel As Integer, ByVal maxCount As Integer, ByVal maxHealth As Integer, ByVal noLimit As Boolean, ByVal returns As Boolean, ByVal solid As Boolean, ByVal topSpeed As Single, ByVal speedGain As Single, ByVal turnRate As Single) As EmitterConfig
        Return New EmitterConfig(typeIndex, models, Graphics.Color.White, minLevel, maxCount, 1, maxHealth, noLimit, returns, 1.0F, False, solid, -1, topSpeed, speedGain, turnRate, True, False, EmitterConfig.Tier.C, 0, Nothing)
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
