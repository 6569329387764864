' A linked entity of SpawnKind06. Without a turret it looks for a priority target, then chases it,
' closes on its sector or patrols. With a live turret it only tries to attack. Shots are paid for
' out of its own health, and _cooldown, counted down after each update, spaces them out.
Imports Microsoft.Xna.Framework

Friend NotInheritable Class ChaseBehaviour : Inherits LinkedEntity

    Private _cooldown As Integer
    Private _turret As Turret2

    ''' <summary>
    ''' Private, so instances come only from TryCreate.
    ''' </summary>
    Private Sub New(ByVal gameWorld As World, ByVal _Position As Vector3, ByVal _owner As SpawnInfo)
        MyBase.New()

        Initialize(gameWorld, _Position, SpawnData.SpawnKind06, _owner)
    End Sub

    Friend Shared Function TryCreate(ByVal gameWorld As World,
                                       ByVal position As Vector3,
                                       ByVal _owner As SpawnInfo) As ChaseBehaviour
        ' Returns Nothing when the world has no room for another entity.
        If gameWorld.Entities.IsFull() Then Return Nothing
        Return New ChaseBehaviour(gameWorld, position, _owner)
    End Function

    Protected Overrides Sub OnPostUpdate()
        ' Stops at 0. Fire sets it to 40, so shots are at least 40 post-updates apart.
        If _cooldown > 0 Then _cooldown -= 1
        MyBase.OnPostUpdate()
    End Sub

    Protected Overrides Sub UpdateIdleMotion()
        If _turret Is Nothing Then
            TryFindPriorityTarget(False, _linkedEntity)
            If _linkedEntity Is Nothing AndAlso GetSector() Is Nothing Then
                SeekNearestSector()
                Exit Sub
            End If

            ' Neither side is in a sector, so it heads straight for the target.
            If _linkedEntity IsNot Nothing AndAlso _linkedEntity.GetSector() Is Nothing AndAlso GetSector() Is Nothing Then
                Chase()
                Exit Sub
            End If
            Select Case TrackTarget(_linkedEntity, False)
                Case SpaceObject.MoveResult.TargetValid
                    Dim ball As New BoundingSphere(GetSector()._mapField.GetPosition(), GetSector()._mapField.GetRadius() * 1.25F)
                    ' Inside 1.25 times the sector's map-field radius it thrusts fully forward;
                    ' outside that it chases.
                    If ball.Contains(GetPosition()) = ContainmentType.Contains Then ThrustForward = 1.0F Else Chase()
                Case Else : Patrol()
            End Select


        ElseIf _turret.IsAlive() Then
            TryFindPriorityTarget(True, _linkedEntity)
            If _linkedEntity IsNot Nothing Then TryAttack()
        End If
        MyBase.UpdateIdleMotion()
    End Sub

    Private Function TryAttack() As Boolean
        ' 400000000 is 20000 squared, so the attack range is 20000 units. In range it stops and
        ' turns even when it cannot fire, and still returns True.
        If Vector3.DistanceSquared(GetPosition(), _linkedEntity.GetPosition()) <= 400000000.0F Then
            ThrustForward = 0.0F
            Turn(_linkedEntity.GetPosition())
            ' Each shot costs one SpawnKind11 maximum health, so requiring more than twice that
            ' leaves over one unit's worth after firing. With 50, health must exceed 100 and stays
            ' above 50.
            If _cooldown <= 0 AndAlso GetHealth() > SpawnData.SpawnKind11._maxHealth * 2 Then Fire()
            Return True
        End If
        Return False
    End Function

    Private Sub Chase()
        If Not TryAttack() Then MoveToward(_linkedEntity.GetPosition())
    End Sub

    Private Sub Fire()
        Dim bulletSpeed As Single = GetForwardSpeed() + 512.0F
        Dim lifeTime As Single = 12

        ' Spawns the projectile ahead of the nose by bulletSpeed plus twice the model radius. At a
        ' forward speed of 100 and a radius of 30, speed is 612 and the spawn point is 672 units
        ' ahead.
        Projectile.Create(World, Me, GetPosition() + GetForwardVector() * (bulletSpeed + GetModelInstance().GetBounds().GetWorldRadius() * 2.0F),
               GetForwardVector(), bulletSpeed, False, lifeTime)
        AdjustHealth(-SpawnData.SpawnKind11._maxHealth, StringResolver.Lookup(1016150838))
        _cooldown = 40
    End Sub
End Class
