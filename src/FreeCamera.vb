' Camera whose rotation is a quaternion and whose location is the Position2 field. The view matrix
' is rebuilt on each call from those two values. Rotate, SetOrientation and LookAt are the ways to
' change the rotation.
Imports Microsoft.Xna.Framework.Graphics
Imports Microsoft.Xna.Framework

Friend NotInheritable Class FreeCamera
	Inherits Camera2

	Public Orientation As Quaternion = Quaternion.Identity
	Public Position2 As Vector3 = New Vector3()

	Public Sub New(ByVal game As DebugDrawGame, ByVal nearPlane As Single, ByVal farPlane As Single)
		MyBase.New(game, nearPlane, farPlane)
	End Sub

	Public Sub New(ByVal game As DebugDrawGame, ByVal screen As Viewport, ByVal nearPlane As Single, ByVal farPlane As Single)
		MyBase.New(game, screen, nearPlane, farPlane)
	End Sub

	Public Overrides Function Position() As Vector3
		Return Vector3.TransformNormal(Vector3.Up, Matrix.CreateFromQuaternion(Me.Orientation))
	End Function

	Public Overrides Function Target() As Vector3
		Return Vector3.TransformNormal(Vector3.Forward, Matrix.CreateFromQuaternion(Me.Orientation))
	End Function

	Public Overrides Function Up() As Vector3
		Return Vector3.TransformNormal(Vector3.Right, Matrix.CreateFromQuaternion(Me.Orientation))
	End Function

	Public Overrides Function Forward() As Vector3
		Return Me.Position2
	End Function

	Public Overrides Sub SetPosition(ByVal value As Vector3)
		' Position2 is the value View uses for its translation.
		Me.Position2 = value
	End Sub

	Public Overrides Function View() As Matrix
		' The world matrix rotates first and then translates, and its inverse is the view; with
		' identity orientation and Position2 at (0, 0, 10), the view just translates by (0, 0,
		' -10).
		Return Matrix.Invert(Matrix.CreateFromQuaternion(Me.Orientation) * Matrix.CreateTranslation(Me.Position2))
	End Function

	Public Sub Rotate(ByVal yaw As Single, ByVal pitch As Single, ByVal roll As Single)
		' The increment is combined with the current orientation, and normalizing after each step
		' keeps many small rotations from drifting off unit length.
		Me.Orientation = Quaternion.Concatenate(Quaternion.CreateFromYawPitchRoll(yaw, pitch, roll), Me.Orientation)
		Me.Orientation.Normalize()
	End Sub

	Public Function GetOrientation() As Quaternion
		Return Me.Orientation
	End Function

	Public Sub SetOrientation(ByVal value As Quaternion)
		Me.Orientation = value
	End Sub

	''' <summary>
	''' Turns the camera, where it stands, to face target with its top toward up. Orientation
	''' becomes the rotation of the camera's world matrix, the inverse of the look-at view.
	''' </summary>
	Public Sub LookAt(ByVal target As Vector3, ByVal up As Vector3)
		' Position2 is read here, so the position must be set before calling LookAt.
		Me.Orientation = Quaternion.CreateFromRotationMatrix(Matrix.Invert(Matrix.CreateLookAt(Me.Position2, target, up)))
	End Sub

End Class
