' Part of the stand-in for the XNA Framework 3.1 (which does not run here): GamePad and its state. There are no
' game pads here: every pad answers "not connected", with all buttons released and the sticks at rest.
Namespace Microsoft.Xna.Framework.Input

    Public NotInheritable Class GamePad
        Private Sub New()
        End Sub

        Public Shared Function GetState(playerIndex As PlayerIndex) As GamePadState
            Return New GamePadState()
        End Function

        Public Shared Function GetState(playerIndex As PlayerIndex, deadZoneMode As GamePadDeadZone) As GamePadState
            Return New GamePadState()
        End Function

        ''' <summary>No pad to vibrate: does nothing and answers False.</summary>
        Public Shared Function SetVibration(playerIndex As PlayerIndex, leftMotor As Single, rightMotor As Single) As Boolean
            Return False
        End Function
    End Class

    Public Enum GamePadDeadZone
        IndependentAxes = 0
    End Enum

    Public Structure GamePadState
        Private _thumbSticks As GamePadThumbSticks

        Public ReadOnly Property IsConnected As Boolean
            Get
                Return False
            End Get
        End Property

        Public ReadOnly Property ThumbSticks As GamePadThumbSticks
            Get
                Return _thumbSticks
            End Get
        End Property

        Public Function IsButtonDown(button As Buttons) As Boolean
            Return False
        End Function

        Public Function IsButtonUp(button As Buttons) As Boolean
            Return True
        End Function
    End Structure

    Public Structure GamePadThumbSticks
        Private _left As Vector2
        Private _right As Vector2

        Public ReadOnly Property Left As Vector2
            Get
                Return _left
            End Get
        End Property

        Public ReadOnly Property Right As Vector2
            Get
                Return _right
            End Get
        End Property
    End Structure

End Namespace
