' Entity that chases a linked target, damages it at close range, and splits half its health into a
' new copy when outside the world's core. Create returns Nothing when the world's entity storage
' is full. UpdateIdleMotion runs target selection, the chase or contact step, and splitting, in
' that order, before the base update.
Imports Microsoft.Xna.Framework


Friend NotInheritable Class Pursuer
    Inherits LinkedEntity
    Private mVelocity As Vector3
    Private Sub New(ByVal owner As World, ByVal seg As Vector3, ByVal team As SpawnInfo, ByVal _target As SpaceObject)
        Initialize(owner, seg, SpawnData.SpawnKind27, team)
        Me._linkedEntity = _target
        ' Random heading scaled by 2500. It serves as the lead when seeking and as the push-out
        ' direction on overlap.
        Me.mVelocity = VectorMath.RandomDirection(World.Random) * 2500.0F
    End Sub
    Friend Shared Function Create(ByVal owner As World, ByVal seg As Vector3, ByVal team As SpawnInfo, ByVal _target As SpaceObject) As Pursuer
        If owner.Entities.IsFull() Then
            Return Nothing
        End If
        Return New Pursuer(owner, seg, team, _target)
    End Function
    Protected Overrides Sub UpdateIdleMotion()
        Me.TryFindPriorityTarget(True, Me._linkedEntity)
        If Me._linkedEntity Is Nothing Then
            If Me.IsCurrentWorldIndex() Then
                Me.TryFindTarget(True, Me._linkedEntity)
            End If
        Else
            Dim distSqrd As Single = Vector3.DistanceSquared(Me.GetPosition(), Me._linkedEntity.GetPosition())
            Dim combinedRadius As Single = SpaceObject.GetFormationSpacing(Me, Me._linkedEntity)
            If distSqrd > combinedRadius * combinedRadius Then
                Me.SeekWithLead(Me._linkedEntity.GetPosition(), Me.mVelocity)
            Else
                Me.SetThrustForward(0.0F)
                Me.ForwardSpeed = 0.0F
                ' Inside the spacing the entity is placed at 0.9 of it along the heading: a
                ' spacing of 100 and a distance of 50 put it 90 units from the target.
                If distSqrd < combinedRadius * combinedRadius Then
                    Me.SetPosition(Me._linkedEntity.GetPosition() + Vector3.Normalize(Me.mVelocity) * (combinedRadius * 0.9F))
                End If
                If World.Random.NextDouble() < 0.5 Then
                    Me._linkedEntity.ApplyDamage(3, Me, 320.0F, "NEW WRITER")
                End If
            End If
            ' Needs a current target and fewer than 25 of this kind. With health 41 and limit 80,
            ' 41 > 40 passes; the copy gets 41 \ 2 = 20 and this one drops to 21.
            If Not World.Core.ContainsPoint(Me.GetPosition()) AndAlso Me.GetHealth() > Me.GetHealthLimit() \ 2 AndAlso World.Entities.GetOfKind(SpawnData.SpawnKind27).Count < 25 Then
                Dim mist As Pursuer = Pursuer.Create(World, Me.GetPosition(), Me.GetCurrentRegion(), Nothing)
                If mist IsNot Nothing Then
                    mist.SetHealth(Me.GetHealth() \ 2, "the mist is not strong enough to expand beyond this")
                    Me.AdjustHealth(-Me.GetHealth() \ 2, "")
                End If
            End If
        End If
        MyBase.UpdateIdleMotion()
    End Sub
End Class
