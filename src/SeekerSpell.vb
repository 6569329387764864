' Defines a spawnable seeker that, on each idle update, looks for a sector, patrols, closes on its
' linked target, or bursts into ten homing projectiles and dies once the target is near. Create
' returns Nothing when the owner's entity collection reports full.
Imports Microsoft.Xna.Framework

Friend NotInheritable Class SeekerSpell
    Inherits LinkedEntity

    Private Sub New(ByVal owner As World, ByVal position As Vector3, ByVal info As SpawnInfo)
        Initialize(owner, position, SpawnData.SpawnKind20, info)
    End Sub

    Friend Shared Function Create(ByVal owner As World, ByVal position As Vector3, ByVal info As SpawnInfo) As SeekerSpell
        If owner.Entities.IsFull() Then
            Return Nothing
        End If
        Return New SeekerSpell(owner, position, info)
    End Function

    Protected Overrides Sub UpdateIdleMotion()
        If GetSector() Is Nothing AndAlso _linkedEntity Is Nothing Then
            SeekNearestSector()
            Return
        End If
        Select Case TrackTarget(_linkedEntity, False)
            Case SpaceObject.MoveResult.NoTarget, SpaceObject.MoveResult.TargetLost
                Patrol()
            Case SpaceObject.MoveResult.TargetValid
                ' 25000000 is a squared distance, so detonation happens within 5000 units of the
                ' target.
                If Vector3.DistanceSquared(GetPosition(), _linkedEntity.GetPosition()) < 25000000.0F Then
                    Detonate()
                Else
                    MoveToward(_linkedEntity.GetPosition())
                End If
        End Select
        MyBase.UpdateIdleMotion()
    End Sub

    Private Sub Detonate()
        ' Each of the ten projectiles gets a tenth of current health by integer division; 95
        ' health gives 9 damage each.
        Dim damage As Integer = GetHealth() \ 10
        For i As Integer = 0 To 9
            Projectile.CreateHoming(World, Me, GetPosition(), _
                Vector3.Normalize(VectorMath.RandomDirection(World.Random) + VectorMath.Direction(GetPosition(), _linkedEntity.GetPosition())), _
                damage, damage, 512.0F, False, 1.0F)
        Next
        SetHealth(0, StringResolver.Lookup(1016161001))
    End Sub
End Class
