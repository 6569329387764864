' A pooled shot fired by a SpaceObject. CreateHoming takes a Projectile from a shared pool, sets
' its damage and penetration, and aims it. It can lock onto the opponent nearest its line of fire,
' stretches the model by speed, moves it ahead and adds it to the World. Each idle step marks it
' charged once health reaches penetration, then drives thrust and steering. Collision damage is
' scaled by the charge ratio.
Imports Microsoft.Xna.Framework.Graphics
Imports Microsoft.Xna.Framework

Friend NotInheritable Class Projectile
    Inherits SpaceObject

    'INITIALIZATION
    Public Sub New()
    End Sub
    Private Shared _pool As New ObjectPool2(Of Projectile)
    Friend Shared Function Create(ByVal world_ As World, ByVal shooter_ As SpaceObject, ByVal pos_ As Vector3, ByVal dir_ As Vector3, _
                               ByVal speed_ As Single, ByVal homing_ As Boolean, ByVal chargeratio_ As Single) As Projectile
        ' Damage and penetration both come from SpawnKind11's maximum health.
        Return CreateHoming(world_, shooter_, pos_, dir_, SpawnData.SpawnKind11._maxHealth, SpawnData.SpawnKind11._maxHealth, speed_, homing_, chargeratio_)
    End Function

    Friend Shared Function CreateHoming(ByVal world_ As World, ByVal shooter_ As SpaceObject, ByVal pos_ As Vector3, ByVal dir_ As Vector3, _
                               ByVal damage_ As Integer, ByVal penetration_ As Integer, ByVal speed_ As Single, _
                               ByVal homing_ As Boolean, ByVal chargeratio_ As Single) As Projectile

        ' A full entity list means no shot, so callers must handle Nothing.
        If (world_.Entities.IsFull) Then
            Return Nothing
        End If

        Dim ret As Projectile = _pool.Add

        ret.Initialize(world_, pos_, SpawnData.SpawnKind11, shooter_.GetCurrentRegion)
        ret._penetration = penetration_
        ret._damage = damage_
        ret.SetHealth(ret._damage, StringResolver.Lookup(1016153026))

        ' GetMaxHealth returns penetration, so a shot starts charged when its health is at least
        ' its penetration. For example, damage 5 with penetration 3 starts charged.
        ret._charged = ret.GetHealth >= ret.GetMaxHealth()

        ret.SetOrientation(RotationHelper.RotationToward(dir_))
        ret._speed = speed_

        ret._shooter = shooter_
        ret._trailColor = shooter_.GetDefinitionData._tint
        ExceptionReporter.Game.Audio.PlayCueAt(StringResolver.Lookup(1016153066), shooter_.GetEmitter)

        ret._chargeRatio = chargeratio_

        ret._homingTarget = Nothing
        If (homing_) Then
            ' Only candidates within an angle of 0.2 of the forward vector qualify. Each closer
            ' one replaces the last, so the smallest angle wins.
            Dim checkdist As Single = 0.2F

            Dim templist As IList(Of SpaceObject)
            templist = ret.World.Entities.GetOpponents(ret.GetCurrentRegion)
            Dim candidate_ As SpaceObject

            For i As Integer = 0 To templist.Count - 1
                candidate_ = templist(i)
                If (ret.CanPairWith(candidate_)) Then
                    ' SpawnKind07 candidates are cast to AnchoredPart and skipped when aligned.
                    ' Every other kind passes this check.
                    If (candidate_.GetDefinitionData IsNot SpawnData.SpawnKind07 OrElse DirectCast(candidate_, AnchoredPart).IsAligned = False) Then
                        Dim dist_ As Single = VectorMath.AngleBetween(ret.GetForwardVector, VectorMath.Direction(ret.GetPosition, candidate_.GetPosition))
                        If (dist_ < checkdist) Then
                            checkdist = dist_
                            ret._homingTarget = candidate_
                        End If
                    End If
                End If
            Next
        End If

        ret.UpdateThrust()

        ' This runs after UpdateThrust, so the length comes from _speed even when UpdateThrust has
        ' already set it from the forward speed.
        ret.ApplyLengthScale(ret._speed)

        ret.TryEngage()
        ' Shifts the shot ahead along its heading by its own world bounding radius.
        ret.SetPosition(ret.GetPosition + ret.GetForwardVector * ret.GetModelInstance().GetBounds().GetWorldRadius())

        ret.World.AddObject(ret)

        Return ret
    End Function

    'FUNCTIONALITY
    Friend Function IsAlive2() As Boolean
        Return IdleTicks <= 3
    End Function

    Private Sub ApplyLengthScale(ByVal heightbonus_ As Single)
        ' scale_ is the definition's depth along Z. The model is stretched along Z to three times
        ' the speed, never shorter than that depth, while X and Y stay at 1.5. For example, depth
        ' 10 and speed 20 give length 60 and a Z scale of 6. Speed 2 gives 6, clamped to 10, so
        ' the Z scale is 1.
        Dim scale_ As Single = GetDefinitionData.Bounds.GetMax.Z - GetDefinitionData.Bounds.GetMin.Z

        Dim height_ As Single

        If (heightbonus_ = 0) Then
            height_ = scale_
        Else
            height_ = heightbonus_ * 3
            If (height_ < 0) Then height_ *= -1
            If (height_ < scale_) Then height_ = scale_
        End If

        Dim heightratio_ As Single = 1 / scale_ * height_
        SetScale(New Vector3(1.5F, 1.5F, heightratio_))
    End Sub

    Private Sub UpdateThrust()
        ' Uncharged shots get no thrust or speed from this method.
        If (_charged) Then
            SetThrustForward(1)
            ForwardSpeed = _speed
            If (Knockback.LengthSquared > 0) Then
                ' n is the knockback component pointing against the heading. For example, forward
                ' speed 30 with 10 of knockback straight backward gives (30 - 10) / 2 = 10 as the
                ' length input.
                Dim n As Single = -Vector3.Dot(Knockback, GetForwardVector)
                ApplyLengthScale((GetForwardSpeed - n) / 2)
            Else
                ApplyLengthScale(GetForwardSpeed)
            End If
        End If
    End Sub

    'ATTRIBUTES
    Private _speed As Single 'speed
    Private _damage As Integer
    Private _penetration As Integer
    Private _charged As Boolean
    Private _homingTarget As SpaceObject
    Private _shooter As SpaceObject
    Private _chargeRatio As Single

    Friend Function GetShooter() As SpaceObject
        Return _shooter
    End Function

    Private _trailColor As Color = Color.Orange
    Friend Function GetTrailColor() As Color
        Return _trailColor
    End Function

    Friend Sub SetTrailColor(ByVal value_ As Color)
        _trailColor = value_
    End Sub
    'CONDITIONS

    Protected Overrides Function GetBaseColor() As Color
        Return ApplyTint(_trailColor)
    End Function

    Friend Overrides Function GetMaxHealth() As Integer
        Return _penetration
    End Function

    Protected Overrides Function CanShowThrust() As Boolean
        Return False
    End Function

    'PROGRAMMING
    Protected Overrides Sub OnPostUpdate()
        MyBase.OnPostUpdate()

    End Sub
    Protected Overrides Sub UpdateIdleMotion()
        ' Charging is one-way: nothing here sets _charged back to False.
        If (_charged = False AndAlso GetHealth >= GetMaxHealth()) Then
            _charged = True
        End If

        UpdateThrust()

        ' The shot turns toward its homing target each step and drops the target once it is no
        ' longer alive. No new target is picked afterwards.
        If (_homingTarget IsNot Nothing) Then
            If (_homingTarget.IsAlive) Then
                Turn(_homingTarget.GetPosition)
            Else
                _homingTarget = Nothing
            End If
        End If

        MyBase.UpdateIdleMotion()
    End Sub

    Protected Overrides Function IsValidTarget(ByVal target_ As SpaceObject) As Boolean
        ' Objects carried by the shooter cannot be hit.
        If (target_.GetCarrier Is _shooter) Then Return False
        Return True
    End Function

    Friend Sub DrawBeams(ByVal game_ As DebugDrawGame, ByVal camera_ As Camera2)
        Dim bounds_ As BoundSphereVolume = GetModelInstance.GetBounds

        ' One cross of arrows is drawn per 400 units of diameter, centered on the position. For
        ' example, radius 500 gives Ceiling(2.5) = 3 crosses, start index -3 \ 2 = -1, at offsets
        ' -400, 0 and 400.
        Dim numboxes As Integer = Math.Ceiling((bounds_.GetWorldRadius * 2) / 400)
        If (numboxes < 1) Then numboxes = 1.0F
        Dim startindex As Integer = -numboxes \ 2
        For i As Integer = startindex To startindex + numboxes - 1
            Dim pos_ As Vector3 = GetPosition + (GetForwardVector * (i * 200 * 2))

            game_.DrawWorldArrow(pos_, GetForwardVector, 200, 5.0F, Color.Cyan, camera_)
            game_.DrawWorldArrow(pos_, -GetForwardVector, 200, 5.0F, Color.Cyan, camera_)
            game_.DrawWorldArrow(pos_, GetUpVector, 200, 5.0F, Color.Cyan, camera_)
            game_.DrawWorldArrow(pos_, -GetUpVector, 200, 5.0F, Color.Cyan, camera_)
            game_.DrawWorldArrow(pos_, GetRightVector, 200, 5.0F, Color.Cyan, camera_)
            game_.DrawWorldArrow(pos_, -GetRightVector, 200, 5.0F, Color.Cyan, camera_)
        Next
    End Sub

    Protected Overrides Function GetCollisionDamage(ByVal poten_ As SpaceObject) As Integer
        ' Fix truncates, so base damage 10 with charge ratio 0.55 deals 5.
        Return CInt(Fix(MyBase.GetCollisionDamage(poten_) * _chargeRatio))
    End Function

    Protected Overrides Sub ApplyCollisionDamage(ByVal hurt_ As SpaceObject, ByVal damage_ As Integer, ByVal deliverer_ As SpaceObject)
        MyBase.ApplyCollisionDamage(hurt_, damage_, deliverer_)

        ' A kill is credited only when the shooter is a PlayerShip and the hit object is no longer
        ' alive afterwards.
        If (hurt_.IsAlive = False AndAlso TypeOf (_shooter) Is PlayerShip) Then
            DirectCast(_shooter, PlayerShip).Record.AddEntitiesDestroyedByShooting(hurt_.GetDefinitionData.GetTypeIndex)
        End If
    End Sub

    Protected Overrides Sub OnDeath()
        MyBase.OnDeath()
        ' The pool entry is removed only when IsDestroyed is false.
        If (IsDestroyed = False) Then
            _pool.Remove(Me)
        End If
    End Sub
End Class
