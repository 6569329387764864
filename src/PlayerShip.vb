Imports Microsoft.Xna.Framework

''' <summary>
''' The player's ship: a SpaceObject of kind SpawnKind02, flown by the player's controls through
''' SpaceObject's movement members. Record is the run's score record. The ship also counts, per
''' entity kind, the energy it has taken in from that kind (Seeker credits every piece it delivers),
''' and taking energy in from a kind gives the ship that kind's effect (ApplyItemEffects).
''' </summary>
Friend Class PlayerShip
    Inherits SpaceObject

    ''' <summary>
    ''' What a marker placed by the player (MarkerEntity) belongs to. It carries nothing.
    ''' </summary>
    Friend NotInheritable Class Inventory2
    End Class

    Private ReadOnly _record As Coniclysm.HighScores.CEntryData
    ''' <summary>
    ''' Energy taken in per kind. A kind the ship has taken nothing from has no entry.
    ''' </summary>
    Private ReadOnly _itemTotals As New Dictionary(Of EmitterConfig, Integer)
    Private _assignedHeal As Boolean
    Private _assignedTask As Boolean
    Private _assignedGates As Boolean
    ''' <summary>
    ''' Updates in a row that ended with the ship standing still.
    ''' </summary>
    Private _stillTicks As Integer

    Private Sub New(ByVal world As World, ByVal position As Vector3, ByVal spawn As SpawnInfo)
        ' The record is made as HighScoreManager makes the player's best: no name yet (the menu
        ' writes it once the game has started), the stored entry's name as the boss, 40 ticks a
        ' second.
        _record = New Coniclysm.HighScores.CEntryData(Nothing, HighScoreManager.GetStoredEntry().Name, 40)
        Initialize(world, position, SpawnData.SpawnKind02, spawn)
    End Sub

    ''' <summary>
    ''' Returns Nothing when the entity list is full, so callers must check the result.
    ''' </summary>
    Friend Shared Function Create(ByVal world As World, ByVal position As Vector3, ByVal spawn As SpawnInfo) As PlayerShip
        If world.Entities.IsFull() Then Return Nothing
        Return New PlayerShip(world, position, spawn)
    End Function

    Friend ReadOnly Property Record() As Coniclysm.HighScores.CEntryData
        Get
            Return _record
        End Get
    End Property

#Region "Items"
    ''' <summary>
    ''' Credits amount of energy taken in from kind, then gives the ship the kind's effects. Seeker
    ''' passes Nothing for a piece of no known kind, which credits nothing.
    ''' </summary>
    Friend Sub AddItemCount(ByVal kind As EmitterConfig, ByVal amount As Integer)
        If kind Is Nothing Then Return
        _itemTotals(kind) = GetItemTotal(kind) + amount
        ApplyItemEffects(kind)
    End Sub

    ''' <summary>
    ''' Credits energy taken in from a living source to the source's kind.
    ''' </summary>
    Friend Sub AddEntityCount(ByVal source As SpaceObject, ByVal amount As Integer)
        AddItemCount(source.GetDefinitionData(), amount)
    End Sub

    Friend Function GetItemTotal(ByVal kind As EmitterConfig) As Integer
        Dim total As Integer
        If kind IsNot Nothing Then _itemTotals.TryGetValue(kind, total)
        Return total
    End Function

    ''' <summary>
    ''' What taking energy in from kind gives the ship. TutorialScene pairs each goal with the kind
    ''' it teaches: SpawnKind05 assigns the task, SpawnKind15 the heal and SpawnKind13 the gates,
    ''' and SpawnKind07 adds a shield (its goal is more than four shields). Other kinds give nothing.
    ''' </summary>
    Friend Sub ApplyItemEffects(ByVal kind As EmitterConfig)
        If kind Is SpawnData.SpawnKind05 Then
            _assignedTask = True
        ElseIf kind Is SpawnData.SpawnKind15 Then
            _assignedHeal = True
        ElseIf kind Is SpawnData.SpawnKind07 Then
            SetShields(GetShields() + 1)
        ElseIf kind Is SpawnData.SpawnKind13 Then
            _assignedGates = True
        End If
    End Sub

    Friend Function HasAssignedHeal() As Boolean
        Return _assignedHeal
    End Function

    Friend Function HasAssignedTask() As Boolean
        Return _assignedTask
    End Function

    Friend Function HasAssignedGates() As Boolean
        Return _assignedGates
    End Function

    ''' <summary>
    ''' A level up, as a Wisp levels up: one more shield.
    ''' </summary>
    Friend Sub Upgrade()
        SetShields(GetShields() + 1)
    End Sub

    ''' <summary>
    ''' A player is complete (GameState.AreAllComplete) once it lives with the gates assigned, the
    ''' last goal the tutorial sets.
    ''' </summary>
    Friend Function CanEscape() As Boolean
        Return IsAlive() AndAlso _assignedGates
    End Function
#End Region

    ''' <summary>
    ''' Kills the ship at once, as BossController does to every player when the boss dies.
    ''' </summary>
    Friend Sub Die()
        SetHealth(0, String.Empty)
    End Sub

    Friend Function GetStillTicks() As Integer
        Return _stillTicks
    End Function

    Protected Overrides Sub OnPostUpdate()
        ' Each update is one tick of play time in the record.
        _record.AddTicks(1)
        If GetSpeed() = 0 Then _stillTicks += 1 Else _stillTicks = 0
        ' The player enters a tether by flying into its anchor (the AI heads for one through
        ' TryHeadToSector instead).
        TryLockNearest()
        MyBase.OnPostUpdate()
    End Sub

    Protected Overrides Sub OnHealthChanged(ByVal delta As Integer)
        ' Health is the ship's energy.
        If delta > 0 Then _record.AddEnergyGained(delta) Else _record.AddEnergyLost(-delta)
        If GetHealth() > _record.MaximumEnergy Then _record.SetMaximumEnergy(GetHealth())
        MyBase.OnHealthChanged(delta)
    End Sub

    Protected Overrides Sub OnDeath()
        ' Any reason other than the record's sentinel makes the record's GameOver true.
        _record.SetReasonForDeath(DeathReason)
        MyBase.OnDeath()
    End Sub

End Class
