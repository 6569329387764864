' Part of the stand-in for the XNA Framework 3.1 (which does not run here): MessageBoxIcon (only passed through).
Namespace Microsoft.Xna.Framework.GamerServices

    Public Enum MessageBoxIcon
        None = 0
    End Enum

End Namespace
