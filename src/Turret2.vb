' A linked entity that picks a priority target and moves toward it when beyond range, or else
' thrusts forward. It fires bursts of projectiles aimed from a mount point on top of its model.
' Shots are gated by two cooldowns: 10 updates between shots, and a 120-update reload after each
' fifth shot. Each shot costs health equal to SpawnKind11's maximum health. While a path is set,
' it only snaps to the path target.
Imports Microsoft.Xna.Framework

Friend NotInheritable Class Turret2
    Inherits LinkedEntity

    Private _fireCooldown As Integer
    Private _reloadCooldown As Integer
    Private _burstCount As Integer

    Private Sub New(ByVal gameWorld As World, ByVal position As Vector3, ByVal spawn As SpawnInfo)
        Initialize(gameWorld, position, SpawnData.SpawnKind16, spawn)
    End Sub

    Public Shared Function Create(ByVal gameWorld As World, ByVal position As Vector3, ByVal spawn As SpawnInfo) As Turret2
        If gameWorld.Entities.IsFull() Then
            Return Nothing
        End If
        Return New Turret2(gameWorld, position, spawn)
    End Function

    Protected Overrides Sub UpdateIdleMotion()
        ' Cooldowns count down before the path check, so they also run during path travel.
        If _fireCooldown > 0 Then
            _fireCooldown -= 1
        End If
        If _reloadCooldown > 0 Then
            _reloadCooldown -= 1
        End If
        If CurrentPath IsNot Nothing Then
            SnapToPathTarget()
            Return
        End If

        TryFindPriorityTarget(False, _linkedEntity)
        If TrackTarget(_linkedEntity, False) = MoveResult.TargetValid Then
            Dim distanceSq As Single = Vector3.DistanceSquared(GetPosition(), _linkedEntity.GetPosition())
            Dim range As Single = 20000.0F
            ' The range defaults to 20000 and is replaced by the sector node's world radius when a
            ' sector exists.
            If GetSector() IsNot Nothing Then
                range = GetSector().GetNode().GetBounds().GetWorldRadius()
            End If
            If distanceSq > range * range Then
                MoveToward(_linkedEntity.GetPosition())
            Else
                SetThrustForward(1.0F)
            End If
            If _fireCooldown <= 0 AndAlso _reloadCooldown <= 0 Then
                Fire()
                Return
            End If
        Else
            ' Without a valid target, strafing stops and no shot is fired.
            SetThrustStrafe(0.0F)
        End If
    End Sub

    Private Function GetRange() As Single
        Return 20000.0F
    End Function

    Private Sub Fire()
        ' The projectile spawns ahead along the aim by speed plus twice the bounding radius; when
        ' stationary, that is 1536 + 2r.
        Dim speed As Single = GetForwardSpeed() + 1536.0F
        Dim damage As Single = 12.0F
        Dim direction As Vector3 = GetAimDirection()
        Projectile.Create(World, Me, GetPosition() + GetAimDirection() * (speed + GetModelInstance().GetBounds().GetRadius() * 2.0F), direction, speed, False, damage)
        AdjustHealth(-SpawnData.SpawnKind11._maxHealth, StringResolver.Lookup(1016150838))
        _fireCooldown = 10
        _burstCount += 1
        ' Shots go out 10 updates apart, with five shots over 40 updates, then a 120-update pause.
        If _burstCount >= 5 Then
            _reloadCooldown = 120
            _burstCount = 0
        End If
    End Sub

    Protected Overrides Sub DrawSegment(ByVal segment As Integer, ByVal culler As FrustumCuller)
        If segment = 0 Then
            MyBase.DrawSegment(segment, culler)
            Return
        End If
        ' Non-base segments are rotated to the aim direction and placed at the mount point.
        MyBase.DrawPart(segment, DirectionMath.CreateRotation(GetAimDirection()) * Matrix.CreateTranslation(GetMountPosition()), culler)
    End Sub

    Private Function GetMountPosition() As Vector3
        ' The mount is offset along the up vector by the shape's Y half-extent.
        Return GetPosition() + GetUpVector() * (GetModelInstance().GetShape().GetHalfExtents().Y)
    End Function

    Private Function GetAimDirection() As Vector3
        If GetLinkedEntity() IsNot Nothing Then
            Return VectorMath.Direction(GetMountPosition(), _linkedEntity.GetPosition())
        End If
        Return GetForwardVector()
    End Function
End Class
