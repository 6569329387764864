' Drives an armed entity on each idle update. Cooldowns tick down and an existing path takes over;
' otherwise a priority target is sought, and with none the entity seeks a sector or patrols. With
' a target in reach it closes in until within 2000 units, then holds off until the target is
' beyond 20000. It fires three-shot bursts only while closing in and roughly facing the target,
' and each shot costs health.
Imports Microsoft.Xna.Framework

Friend NotInheritable Class CombatAiBehaviour : Inherits LinkedEntity

    Private _fireCooldown As Int32
    Private _burstCooldown As Int32
    Private _burstShots As Int32
    ''' <summary>
    ''' Latched on when the target comes within 2000 units; while set the entity only steers to an
    ''' offset point and never fires, until the target is beyond 20000 units.
    ''' </summary>
    Private _holdingDistance As Boolean

    Private Sub New(gameWorld As World, position As Vector3, spawn As SpawnInfo)
        MyBase.New()
        Initialize(gameWorld, position, SpawnData.SpawnKind18, spawn)
    End Sub

    ''' <summary>
    ''' Returns Nothing when the world's entity list is full; the constructor is private, so this is
    ''' the only way to build one.
    ''' </summary>
    Friend Shared Function Create(gameWorld As World, position As Vector3, spawn As SpawnInfo) As CombatAiBehaviour
        If gameWorld.Entities.IsFull() Then
            Return Nothing
        End If
        Return New CombatAiBehaviour(gameWorld, position, spawn)
    End Function

    Protected Overrides Sub UpdateIdleMotion()
        If _fireCooldown > 0 Then
            _fireCooldown -= 1
        End If
        If _burstCooldown > 0 Then
            _burstCooldown -= 1
        End If
        If CurrentPath IsNot Nothing Then
            SnapToPathTarget()
            Return
        End If
        TryFindPriorityTarget(True, _linkedEntity)
        If _linkedEntity Is Nothing Then
            If GetSector() Is Nothing Then
                SeekNearestSector()
                Return
            End If
            Patrol()
            Return
        End If
        Dim inReach As Boolean = False
        ' If either side has no sector, the target counts as in reach without calling TrackTarget.
        If GetSector() IsNot Nothing AndAlso _linkedEntity.GetSector() IsNot Nothing Then
            If TrackTarget(_linkedEntity, False) = MoveResult.TargetValid Then
                inReach = True
            End If
        Else
            inReach = True
        End If
        If inReach Then
            Dim targetDistance As Single = Vector3.DistanceSquared(GetPosition(), _linkedEntity.GetPosition())
            If _holdingDistance Then
                If targetDistance > 400000000.0F Then
                    _holdingDistance = False
                End If
                MoveToward(_linkedEntity.GetPosition() + VectorMath.Direction(_linkedEntity.GetPosition(), GetPosition()) * 20000.0F)
                Return
            End If
            ' 4,000,000 is 2000 squared: farther away the entity approaches and may fire below;
            ' nearer, it starts holding and returns.
            If targetDistance > 4000000.0F Then
                MoveToward(_linkedEntity.GetPosition())
            Else
                _holdingDistance = True
                Return
            End If
            Dim facingAngle As Single = VectorMath.AngleBetween(GetForwardVector(), VectorMath.Direction(GetPosition(), _linkedEntity.GetPosition()))
            If facingAngle < 1.1F Then
                TryFire()
            End If
        End If
    End Sub

    Private Function GetFireRange() As Single
        Return 20000.0F
    End Function

    Private Sub TryFire()
        ' Health must stay above the per-shot cost of SpawnKind11's max health, and the squared
        ' range check means within 20000 units.
        If _fireCooldown <= 0 AndAlso _burstCooldown <= 0 AndAlso GetHealth() > SpawnData.SpawnKind11._maxHealth AndAlso Vector3.DistanceSquared(GetPosition(), _linkedEntity.GetPosition()) <= GetFireRange() * GetFireRange() Then
            Fire()
        End If
    End Sub

    Private Sub Fire()
        Dim speed As Single = GetForwardSpeed() + 1024.0F
        Dim lifetime As Single = 12.0F
        Projectile.Create(World, Me, GetPosition() + GetForwardVector() * (speed + GetModelInstance().GetBounds().GetRadius() * 2.0F), GetForwardVector(), speed, False, lifetime)
        AdjustHealth(-SpawnData.SpawnKind11._maxHealth, StringResolver.Lookup(1016147408))
        _fireCooldown = 10
        _burstShots += 1
        ' Shots come 10 updates apart; after the third a 40-update pause starts and the count
        ' restarts.
        If _burstShots >= 3 Then
            _burstCooldown = 40
            _burstShots = 0
        End If
    End Sub

End Class
