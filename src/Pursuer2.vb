' Moves a free camera toward a randomly chosen live entity. Each call picks a new target when
' there is none, the current one is dead, or on a 1-in-100000 chance. Speed rises 1% per call
' beyond 20000 units (400000000 is its square) and falls 1% within that distance, and the target
' is dropped within four bounding radii. Movement and view use separate rotations eased toward the
' target at different rates, so the view turns faster than the path.
Imports Microsoft.Xna.Framework

Friend NotInheritable Class Pursuer2
    Private _target As SpaceObject
    Private _speed As Single = 1.0F
    Private _moveRotation As Quaternion = Quaternion.Identity
    Private _lookRotation As Quaternion = Quaternion.Identity

    Public Sub New()
    End Sub

    Friend Sub Pursue(ByVal gameWorld As World, ByVal viewCamera As FreeCamera)
        If _target Is Nothing OrElse Not _target.IsAlive() OrElse gameWorld.Random.NextDouble() < 0.00001 Then
            _target = Nothing
            If gameWorld.Entities.GetAll().Count > 0 Then
                _target = gameWorld.Entities.GetAll()(gameWorld.Random.Next(0, gameWorld.Entities.GetAll().Count))
            End If
        End If

        If _target IsNot Nothing Then
            Dim distanceSq As Single = Vector3.DistanceSquared(viewCamera.Position2, _target.GetPosition())
            If distanceSq <= 400000000.0F Then
                _speed *= 0.99F
                ' 16·r² is (4r)², so a target of radius 100 is dropped within 400 units.
                If distanceSq <= _target.GetModelInstance().GetBounds().GetRadius() * _target.GetModelInstance().GetBounds().GetRadius() * 16.0F Then
                    _target = Nothing
                    Return
                End If
            Else
                _speed *= 1.01F
            End If

            ' Speed is floored at 1.1× the target's speed + 1 and then capped at 256, so a target
            ' faster than about 231.8 still gives 256.
            If _speed < _target.GetForwardSpeed() * 1.1F + 1.0F Then
                _speed = _target.GetForwardSpeed() * 1.1F + 1.0F
            End If
            If _speed > 256.0F Then
                _speed = 256.0F
            End If
            If _speed > 0.0F Then
                viewCamera.Position2 = viewCamera.Position2 + GetMoveDirection() * _speed
            End If

            Dim direction As Vector3 = VectorMath.Direction(viewCamera.Position2, _target.GetPosition())
            ' The path direction eases at 0.01 per call and the view at 0.02.
            _moveRotation = RotationHelper.SlerpTowardDirection(_moveRotation, direction, 0.01F)
            _lookRotation = RotationHelper.SlerpTowardDirection(_lookRotation, direction, 0.02F)
            viewCamera.LookAt(viewCamera.Position2 + GetLookDirection(), GetLookUp())
            gameWorld.Listener.Position = viewCamera.Position2
        End If
    End Sub

    Private Function GetMoveDirection() As Vector3
        Return Vector3.TransformNormal(Vector3.Forward, Matrix.CreateFromQuaternion(_moveRotation))
    End Function

    Private Function GetLookDirection() As Vector3
        Return Vector3.TransformNormal(Vector3.Forward, Matrix.CreateFromQuaternion(_lookRotation))
    End Function

    Private Function GetLookUp() As Vector3
        Return Vector3.TransformNormal(Vector3.Up, Matrix.CreateFromQuaternion(_lookRotation))
    End Function
End Class
