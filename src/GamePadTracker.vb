' Keeps the gamepad state from the last two updates so callers can tell a fresh press from a held
' input. Update must run once per frame before any query, moving the current state into the
' previous slot. The directional helpers treat the left thumbstick and the D-pad as one input, and
' either source counts.
Imports Microsoft.Xna.Framework.Input

Public NotInheritable Class GamePadTracker
    Public _current As GamePadState
    Public _previous As GamePadState

    Public Sub Update(ByRef aNewState As GamePadState)
        Me._previous = Me._current
        Me._current = aNewState

    End Sub

    ''' <summary>
    ''' By-value entry point that forwards to Update, for callers that pass a state expression
    ''' rather than a variable.
    ''' </summary>
    Public Sub UpdateFrom(ByVal aNewState As GamePadState)
        Me.Update(aNewState)

    End Sub

    Public Function WasPressed(ByVal aButton As Buttons) As Boolean
        ' True only on the update where the button went from up to down; on the next update a
        ' still-held button gives False here, while the Is*Held helpers keep returning True.
        Return Me._previous.IsButtonUp(aButton) AndAlso Me._current.IsButtonDown(aButton)

    End Function

    Public Function WasUpPressed() As Boolean
        Return Me.WasPressed(Buttons.LeftThumbstickUp) OrElse Me.WasPressed(Buttons.DPadUp)

    End Function
    Public Function IsUpHeld() As Boolean
        Return Me._current.IsButtonDown(Buttons.LeftThumbstickUp) OrElse Me._current.IsButtonDown(Buttons.DPadUp)

    End Function

    Public Function WasDownPressed() As Boolean
        Return Me.WasPressed(Buttons.LeftThumbstickDown) OrElse Me.WasPressed(Buttons.DPadDown)

    End Function
    Public Function IsDownHeld() As Boolean
        Return Me._current.IsButtonDown(Buttons.LeftThumbstickDown) OrElse Me._current.IsButtonDown(Buttons.DPadDown)

    End Function

    Public Function WasLeftPressed() As Boolean
        Return Me.WasPressed(Buttons.LeftThumbstickLeft) OrElse Me.WasPressed(Buttons.DPadLeft)

    End Function
    Public Function IsLeftHeld() As Boolean
        Return Me._current.IsButtonDown(Buttons.LeftThumbstickLeft) OrElse Me._current.IsButtonDown(Buttons.DPadLeft)

    End Function

    Public Function WasRightPressed() As Boolean
        Return Me.WasPressed(Buttons.LeftThumbstickRight) OrElse Me.WasPressed(Buttons.DPadRight)

    End Function
    Public Function IsRightHeld() As Boolean
        Return Me._current.IsButtonDown(Buttons.LeftThumbstickRight) OrElse Me._current.IsButtonDown(Buttons.DPadRight)

    End Function

End Class
