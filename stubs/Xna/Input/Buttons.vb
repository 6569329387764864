' Part of the stand-in for the XNA Framework 3.1 (which does not run here): the Buttons flags (XNA's bit values)
' and ButtonState.
Namespace Microsoft.Xna.Framework.Input

    <Flags>
    Public Enum Buttons
        DPadUp = 1
        DPadDown = 2
        DPadLeft = 4
        DPadRight = 8
        Back = 32
        A = 4096
        B = 8192
        LeftThumbstickLeft = 2097152
        LeftThumbstickUp = 268435456
        LeftThumbstickDown = 536870912
        LeftThumbstickRight = 1073741824
    End Enum

    Public Enum ButtonState
        Released = 0
        Pressed = 1
    End Enum

End Namespace
