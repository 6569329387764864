' Part of the stand-in for the XNA Framework 3.1 (which does not run here): Mouse and MouseState. The state is what
' the game's window has seen (pointer position in its client area, buttons held) (see InputSource).
Namespace Microsoft.Xna.Framework.Input

    Public NotInheritable Class Mouse
        Private Sub New()
        End Sub

        Public Shared Function GetState() As MouseState
            Return New MouseState(InputSource.MouseX, InputSource.MouseY, InputSource.LeftButton, InputSource.RightButton)
        End Function

        ''' <summary>Moves the pointer to (x, y) in the window's client area.</summary>
        Public Shared Sub SetPosition(x As Integer, y As Integer)
            InputSource.SetPointer(x, y)
        End Sub
    End Class

    Public Structure MouseState
        Private ReadOnly _x As Integer
        Private ReadOnly _y As Integer
        Private ReadOnly _left As ButtonState
        Private ReadOnly _right As ButtonState

        Friend Sub New(x As Integer, y As Integer, left As ButtonState, right As ButtonState)
            _x = x
            _y = y
            _left = left
            _right = right
        End Sub

        Public ReadOnly Property X As Integer
            Get
                Return _x
            End Get
        End Property

        Public ReadOnly Property Y As Integer
            Get
                Return _y
            End Get
        End Property

        Public ReadOnly Property LeftButton As ButtonState
            Get
                Return _left
            End Get
        End Property

        Public ReadOnly Property RightButton As ButtonState
            Get
                Return _right
            End Get
        End Property
    End Structure

End Namespace
