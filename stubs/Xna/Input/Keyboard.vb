' Part of the stand-in for the XNA Framework 3.1 (which does not run here): Keyboard and KeyboardState. The keys
' held down are those the game's window has seen go down and not yet up (see InputSource).
Namespace Microsoft.Xna.Framework.Input

    Public NotInheritable Class Keyboard
        Private Sub New()
        End Sub

        Public Shared Function GetState() As KeyboardState
            Return New KeyboardState(InputSource.HeldKeys())
        End Function
    End Class

    Public Structure KeyboardState
        Private ReadOnly _held As Keys()

        Friend Sub New(held As Keys())
            _held = held
        End Sub

        Public Function IsKeyDown(key As Keys) As Boolean
            Return _held IsNot Nothing AndAlso Array.IndexOf(_held, key) >= 0
        End Function

        Public Function IsKeyUp(key As Keys) As Boolean
            Return Not IsKeyDown(key)
        End Function
    End Structure

End Namespace
