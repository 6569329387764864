' Stores an orientation as yaw, pitch and roll angles and converts it to and from quaternions and
' matrices; up, forward and right come from rotating the basis vectors.
Imports Microsoft.Xna.Framework

Friend NotInheritable Class RotationState
    Public _yaw As Single, _pitch As Single, _roll As Single

    Public Function ToQuaternion() As Quaternion
        Return Quaternion.CreateFromYawPitchRoll(_yaw, _pitch, _roll)
    End Function

    Public Sub SetQuaternion(ByVal rotation As Quaternion)
        With rotation
            _yaw = CSng(System.Math.Atan2(2.0 * (.W * .Y + .X * .Z), 1.0 - 2.0 * (.X * .X + .Y * .Y)))
            ' Rounding can push the sine slightly past ±1, and the clamp keeps Asin from returning
            ' NaN. The identity quaternion (W=1) gives 0 for all three angles.
            _pitch = CSng(System.Math.Asin(MathHelper.Clamp(2.0F * (.W * .X - .Y * .Z), -1.0F, 1.0F)))
            _roll = CSng(System.Math.Atan2(2.0 * (.W * .Z + .X * .Y), 1.0 - 2.0 * (.X * .X + .Z * .Z)))
        End With
    End Sub

    Public Function ToMatrix() As Matrix
        Return Matrix.CreateFromQuaternion(ToQuaternion())
    End Function

    Public Function GetUp() As Vector3
        ' Each direction getter rebuilds the matrix from the angles, so reading several directions
        ' repeats the conversion.
        Return Vector3.Transform(Vector3.Up, ToMatrix())
    End Function

    Public Function GetForward() As Vector3
        Return Vector3.Transform(Vector3.Forward, ToMatrix())
    End Function

    Public Function GetRight() As Vector3
        Return Vector3.Transform(Vector3.Right, ToMatrix())
    End Function
End Class
