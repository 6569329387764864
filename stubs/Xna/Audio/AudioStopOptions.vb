' Part of the stand-in for the XNA Framework 3.1 (which does not run here): AudioStopOptions.
Namespace Microsoft.Xna.Framework.Audio

    Public Enum AudioStopOptions
        Immediate = 1
    End Enum

End Namespace
