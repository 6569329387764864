' Part of the stand-in for the XNA Framework 3.1 (which does not run here): PresentationParameters (the back buffer's size and format).
Namespace Microsoft.Xna.Framework.Graphics

    Public NotInheritable Class PresentationParameters
        Friend Sub New()
        End Sub

        Public Property BackBufferWidth As Integer
        Public Property BackBufferHeight As Integer
        Public Property BackBufferFormat As SurfaceFormat = SurfaceFormat.Color
    End Class

End Namespace
