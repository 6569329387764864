' Turret entity that spins its two model parts in opposite directions and tracks a target within
' range. When its cooldown expires, it spends its own health to launch up to three pursuers at
' that target. OnTargetLost does the per-call upkeep and targeting, LaunchPursuers spends the
' health and resets the cooldown, and DrawSegment queues each part with its spin.
Imports Microsoft.Xna.Framework

Friend NotInheritable Class TurretUnit
    Inherits FadingObject

    Private fireTimer As Integer
    Private spin As Single

    Private Sub New(ByVal level As Integer, ByVal owner As Ship, ByVal newID As Integer, ByVal spawn As SpawnInfo)
        MyBase.New(SpawnData.SpawnKind23, level, owner, newID, spawn)
    End Sub

    Friend Shared Function Create(ByVal level As Integer, ByVal owner As Ship, ByVal newID As Integer, ByVal spawn As SpawnInfo) As TurretUnit
        Return New TurretUnit(level, owner, newID, spawn)
    End Function

    ''' <summary>
    ''' Spin advances 0.1 radian per call and wraps near a full turn; fireTimer counts down to 0 and
    ''' stops there.
    ''' </summary>
    Protected Overrides Sub OnTargetLost()
        spin += 0.1F
        If spin > 6.28F Then
            spin -= 6.28F
        End If
        If fireTimer > 0 Then
            fireTimer -= 1
        End If
        TryFindPriorityTarget(True, _target)

        ' Drop a target that has moved too far away and look for a new one.
        If _target IsNot Nothing AndAlso Vector3.DistanceSquared(GetPosition(), _target.GetPosition()) > 400000000.0F Then
            ' 400000000 is a squared distance, so targets beyond 20000 units are dropped.
            SetLinkedEntity(Nothing)
            TryFindTarget(True, _target)
        End If
        If _target IsNot Nothing Then
            SeekWithLead(_target.GetPosition(), _offset)
            If fireTimer <= 0 Then
                LaunchPursuers(_target)
            End If
        End If

        MyBase.OnTargetLost()
    End Sub

    Private Sub LaunchPursuers(ByVal target As SpaceObject)
        ' Each of the three tries costs the full max health of the spawned kind and runs only if
        ' that much health remains. With health 250 and a cost of 100, two pursuers launch and 50
        ' remains. The cooldown resets to 200 even if none launch.
        For i As Integer = 0 To 2
            If GetHealth() >= SpawnData.SpawnKind27._maxHealth Then
                AdjustHealth(-SpawnData.SpawnKind27._maxHealth, StringResolver.Lookup(1016147130))
                ' Each pursuer appears one model bounding radius from the turret, in a random
                ' direction.
                Pursuer.Create(World, GetPosition() + VectorMath.RandomDirection(World.Random) * GetModelInstance().GetBounds().GetRadius(), GetCurrentRegion(), target)
            End If
        Next
        fireTimer = 200
    End Sub

    Protected Overrides Sub DrawSegment(ByVal shape As Integer, ByVal culler As FrustumCuller)
        If shape = 0 Then
            culler.QueueSphere(ModelInstance.GetBounds().ToBoundingSphere(), Definition._models(0).GetModel().InstancingEffect, Matrix.CreateRotationX(spin) * GetDrawTransform(), GetTintColor(), False, HasPath())
        Else
            culler.QueueSphere(ModelInstance.GetBounds().ToBoundingSphere(), Definition._models(1).GetModel().InstancingEffect, Matrix.CreateRotationX(-spin) * GetDrawTransform(), GetTintColor(), False, HasPath())
        End If
    End Sub
End Class
