' Decides whether one recorded game entry meets a single requirement, chosen by kind, against a
' threshold given at construction. IsMatch dispatches on the kind. Most counter kinds need exact
' equality, some kinds are lower or upper bounds, and the GameOver and Won flags need the flag set
' and a threshold of 1. BossDefeated compares names and AllEntitiesEncountered walks per-entity
' counters. An unhandled kind throws.
Partial Friend NotInheritable Class HighScoreCondition
    Inherits ScoreFilter

    Private _kind As GlobalRequirementKind

    ''' <summary>
    ''' What the score means depends on the kind: an exact count, a bound in seconds or points, or 1
    ''' for the flag kinds.
    ''' </summary>
    Public Sub New(ByVal kind As GlobalRequirementKind, ByVal score As Integer)
        _kind = kind
        _score = score
    End Sub

    Public Overrides Function IsMatch(ByVal data As Coniclysm.HighScores.CEntryData) As Boolean
        Select Case _kind
            Case GlobalRequirementKind.GatesBuilt
                Return data.GatesBuilt = _score
            Case GlobalRequirementKind.BossDefeated
                ' BossDefeated ignores the threshold; it matches only a won entry whose Name
                ' equals BossName after both are lowered.
                Return data.Won AndAlso data.Name.ToLower() = data.BossName.ToLower()
            Case GlobalRequirementKind.GatesDestroyed
                Return data.GatesDestroyed = _score
            Case GlobalRequirementKind.ShotsFired
                Return data.ShotsFired = _score
            Case GlobalRequirementKind.GameOver
                ' GameOver and Won match only when the flag is set and the threshold is exactly 1;
                ' any other threshold never matches.
                Return data.GameOver AndAlso _score = 1
            Case GlobalRequirementKind.PlayTimeAtLeast
                ' Total seconds keep their fraction while the threshold is whole; with 300, a play
                ' time of 299.5 s fails the at-least test and passes the at-most test.
                Return data.PlayTime.TotalSeconds >= _score
            Case GlobalRequirementKind.PlayTimeAtMost
                Return data.PlayTime.TotalSeconds <= _score
            Case GlobalRequirementKind.EnergyGiven
                ' EnergyGiven and EnergyStolen are lower bounds, unlike the counters below that
                ' need equality.
                Return data.EnergyGiven >= _score
            Case GlobalRequirementKind.AllEntitiesEncountered
                ' The same index is used into entityCounters and AchievementData.Resources, so the
                ' two must line up. Disabled resources are skipped, the first enabled one with no
                ' hits fails the test, and an empty counter array passes.
                For index As Integer = 0 To data.entityCounters.Length - 1
                    If AchievementData.Resources(index).IsEnabled() AndAlso data.entityCounters(index).GetHits() <= 0 Then
                        Return False
                    End If
                Next
                Return True
            Case GlobalRequirementKind.ScoreBelow
                ' ScoreBelow is strict and ScoreAtLeast is inclusive, so with the same threshold,
                ' such as 1000, each score matches exactly one of them.
                Return data.Score < _score
            Case GlobalRequirementKind.ScoreAtLeast
                Return data.Score >= _score
            Case GlobalRequirementKind.EnergyStolen
                Return data.EnergyStolen >= _score
            Case GlobalRequirementKind.EntitiesDestroyed
                ' The counter kinds from here on need exact equality; a threshold of 5 fails at 6.
                Return data.EntitiesDestroyed = _score
            Case GlobalRequirementKind.EntitiesDestroyedByShooting
                Return data.EntitiesDestroyedByShooting = _score
            Case GlobalRequirementKind.EntitiesDestroyedByDrainingEnergy
                Return data.EntitiesDestroyedByDrainingEnergy = _score
            Case GlobalRequirementKind.EntitiesDestroyedByOvercharging
                Return data.EntitiesDestroyedByOvercharging = _score
            Case GlobalRequirementKind.EntitiesDestroyedByRamming
                Return data.EntitiesDestroyedByRamming = _score
            Case GlobalRequirementKind.EntitiesDestroyedByVortexes
                Return data.EntitiesDestroyedByVortexes = _score
            Case GlobalRequirementKind.EntitiesDroppedOff
                Return data.EntitiesDroppedOff = _score
            Case GlobalRequirementKind.EntitiesEnslaved
                Return data.EntitiesEnslaved = _score
            Case GlobalRequirementKind.EntitiesPickedUp
                Return data.EntitiesPickedUp = _score
            Case GlobalRequirementKind.UseCarryingAsShield
                Return data.UseCarryingAsShield = _score
            Case GlobalRequirementKind.MinionsBuilt
                Return data.MinionsBuilt = _score
            Case GlobalRequirementKind.SuperShotsFired
                Return data.SuperShotsFired = _score
            Case GlobalRequirementKind.WormholesEntered
                Return data.WormholesEntered = _score
            Case GlobalRequirementKind.VortexesBuilt
                Return data.VortexesBuilt = _score
            Case GlobalRequirementKind.Won
                Return data.Won AndAlso _score = 1
            Case Else
                Throw New Exception(StringResolver.Lookup(1016170134))
        End Select
    End Function

    ''' <summary>
    ''' The statistic of a CEntryData that a condition tests; IsMatch says how each is compared.
    ''' </summary>
    Public Enum GlobalRequirementKind
        ''' <summary>
        ''' Members take values from 0 in declaration order, so inserting one renumbers every member
        ''' after it.
        ''' </summary>
        GatesBuilt
        BossDefeated
        GatesDestroyed
        ShotsFired
        GameOver
        PlayTimeAtLeast
        PlayTimeAtMost
        EnergyGiven
        AllEntitiesEncountered
        ScoreBelow
        ScoreAtLeast
        EnergyStolen
        EntitiesDestroyed
        EntitiesDestroyedByShooting
        EntitiesDestroyedByDrainingEnergy
        EntitiesDestroyedByOvercharging
        EntitiesDestroyedByRamming
        EntitiesDestroyedByVortexes
        EntitiesDroppedOff
        EntitiesEnslaved
        EntitiesPickedUp
        UseCarryingAsShield
        MinionsBuilt
        SuperShotsFired
        WormholesEntered
        VortexesBuilt
        Won
    End Enum
End Class
