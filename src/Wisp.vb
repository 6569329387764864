Imports Microsoft.Xna.Framework

''' <summary>
''' Chases its linked entity at a fixed offset while its strafe thrust sweeps back and forth. It
''' sometimes damages the target when close. Healing at full health can add shields, which grow its
''' scale.
''' </summary>
Friend NotInheritable Class Wisp
    Inherits LinkedEntity

#Region "Vars"
    ''' <summary>
    ''' Random direction scaled by 2000, chosen once per wisp and kept for every chase step.
    ''' </summary>
    Private _offset As Vector3
    ''' <summary>
    ''' Starts at 0, which counts as non-negative, so the first sweep raises the strafe thrust.
    ''' </summary>
    Private _strafeDir As SByte
#End Region

#Region "Init"

    Private Sub New(ByVal w As World, ByVal s As Vector3, ByVal f As SpawnInfo)
        Initialize(w, s, SpawnData.SpawnKind19, f)
        '*
        _offset = VectorMath.RandomDirection(World.Random) * 2000.0F
    End Sub

    '* Create
    Friend Overloads Shared Function Create(ByVal W As World, ByVal S As Vector3, ByVal F As SpawnInfo) As Wisp
        ' Returns Nothing when the battalion is full.
        If W.Entities.IsFull() Then Return Nothing
        ' Create is the only way in, since the constructor is private.
        Return New Wisp(W, S, F)
    End Function

#End Region

#Region "Logic"

    '* UpdateIdleMotion
    Protected Overrides Sub UpdateIdleMotion()
        ' Chasing, attacks and strafing happen only while TrackTarget reports TargetValid.
        ' Otherwise the strafe thrust is reset to 0.
        If TrackTarget(_linkedEntity, False) = SpaceObject.MoveResult.TargetValid Then
            '*
            SeekWithLead(_linkedEntity.GetPosition(), _offset)
            '* Chance of Attack
            If World.Random.NextDouble() <= 0.1 Then
                '* If Within Range, Attack
                If Vector3.DistanceSquared(GetPosition(), _linkedEntity.GetPosition()) <= 2.5E+07F Then
                    ' Runs on about 10% of updates and only within 5000 units, since 2.5E+07 is
                    ' 5000 squared.
                    _linkedEntity.ApplyDamage(1, Me, 64.0F, StringResolver.Lookup(1016164899))
                End If
            End If
            '*
            If GetThrustStrafe() <= -1.0F Then
                ' Reversing at -1 and +1 with 0.01 steps makes a full sweep from -1 to 1 take
                ' about 200 updates.
                _strafeDir = 1
            ElseIf GetThrustStrafe() >= 1.0F Then
                _strafeDir = -1
            End If
            '*
            If _strafeDir < 0 Then
                SetThrustStrafe(GetThrustStrafe() - 0.01F)
            Else : SetThrustStrafe(GetThrustStrafe() + 0.01F)
            End If
        Else : SetThrustStrafe(0.0F)
        End If
        ' The base idle motion runs in both branches, after the strafe thrust is set.
        MyBase.UpdateIdleMotion()
    End Sub

    '* OnHealthChanged
    Protected Overrides Sub OnHealthChanged(ByVal r As Integer)
        ' Damage and zero changes skip straight to the base handler.
        If r > 0 Then
            ' When r is at least half of max health, the chance below reaches 1, so a shield is
            ' certain.
            If GetHealth() >= GetMaxHealth() Then
                ' Healing at full health may add a shield. With max health 100 and r 10, the
                ' chance is 10/50 = 20%.
                If World.Random.NextDouble() < r / (GetMaxHealth() / 2.0F) Then
                    '* Level Up!
                    SetShields(GetShields() + 1)
                    ' Scale grows by 1/500 per shield: 1 shield gives 1.0, 501 gives 2.0.
                    Dim s As Single = 1.0F + (GetShields() - 1) / 500.0F
                    '*
                    SetScale(New Vector3(s, s, s))
                End If
            End If
        End If
        '* 
        MyBase.OnHealthChanged(r)
    End Sub

#End Region

End Class
