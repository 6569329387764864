' A camera whose orientation lives in a RotationState of yaw, pitch and roll and whose position is
' _origin. Rotate and the Add helpers accumulate angles, while LookAt sets them from a target
' point. View builds the view matrix by inverting the attitude's rotation followed by the
' translation to _origin.
Imports Microsoft.Xna.Framework

Friend NotInheritable Class FirstPersonCamera
    Inherits Camera2

#Region "Vars"

    Public _attitude As RotationState = New RotationState
    Protected _origin As Vector3 = New Vector3(0, 0, 0)

#End Region

#Region "Init"

    Sub New(game As DebugDrawGame, x As Single, y As Single)
        MyBase.New(game, x, y)
    End Sub

#End Region

#Region "Rotation Methods"

    Public Overrides Function Position() As Vector3
        Return _attitude.GetUp()
    End Function

    Public Overrides Function Target() As Vector3
        Return _attitude.GetForward()
    End Function

    Public Overrides Function Up() As Vector3
        Return _attitude.GetRight()
    End Function

    '* LookAt
    'Faces forward from another position.
    Public Sub LookAt(v As Vector3)
        ' Forward() returns the camera position, so the angles are measured from the camera to v.
        ' Example: v one unit along +X gives Atan2(1, 0) = Pi/2, so yaw is 3Pi/2. A point 1 up and
        ' 1 across gives pitch Atan2(1, 1) = Pi/4. Roll is cleared.
        _attitude._yaw = MathHelper.Pi + CType(Math.Atan2(CDbl(v.X - Forward().X), CDbl(v.Z - Forward().Z)), Single)
        Dim dist As Single = Vector2.Distance(New Vector2(v.X, v.Z), New Vector2(Forward().X, Forward().Z))
        _attitude._pitch = CSng(Math.Atan2(CDbl(v.Y - Forward().Y), CDbl(dist)))
        _attitude._roll = 0.0F
    End Sub

    '* GetQuaternion
    Private Function GetQuaternion() As Quaternion
        Return _attitude.ToQuaternion()
    End Function

    '* SetQuaternion
    Private Sub SetQuaternion(q As Quaternion)
        _attitude.SetQuaternion(q)
    End Sub

    '* AddYaw
    Public Sub AddYaw(rads As Single)
        Rotate(rads, 0.0F, 0.0F)
    End Sub

    '* AddPitch
    Public Sub AddPitch(rads As Single)
        Rotate(0.0F, rads, 0.0F)
    End Sub

    '* AddRoll
    Public Sub AddRoll(rads As Single)
        Rotate(0.0F, 0.0F, rads)
    End Sub

    '* Rotate
    'On all the angles. Units in Radians.
    Public Sub Rotate(ByVal horiz As Single, ByVal vert As Single, ByVal tilt As Single)
        ' Skips the update when all three deltas are zero; the angles accumulate without wrapping.
        If horiz = 0 AndAlso vert = 0 AndAlso tilt = 0 Then Return
        _attitude._yaw += horiz
        _attitude._pitch += vert
        _attitude._roll += tilt
    End Sub

#End Region

#Region "Matrix Methods"

    '* View
    Public Overrides Function View() As Matrix
        ' Rotating first and then translating to _origin gives the camera's world transform; its
        ' inverse maps world space into camera space.
        Return Matrix.Invert(_attitude.ToMatrix() * Matrix.CreateTranslation(_origin))
    End Function

    '* Forward
    Public Overrides Function Forward() As Vector3
        ' Returns the position, not a direction; LookAt relies on this.
        Return _origin
    End Function

    '* SetPosition
    Public Overrides Sub SetPosition(v As Vector3)
        _origin = v
    End Sub

#End Region

End Class
