' Part of the stand-in for the XNA Framework 3.1 (which does not run here): Texture, the base of the textures.
Namespace Microsoft.Xna.Framework.Graphics

    Public MustInherit Class Texture
        Inherits GraphicsResource

        Protected Sub New()
        End Sub

        ''' <summary>Writes the texture's pixels to a PNG file (only Texture2D holds pixels here).</summary>
        Public Sub Save(filename As String, format As ImageFileFormat)
            Dim t As Texture2D = TryCast(Me, Texture2D)
            If t Is Nothing Then Throw New NotSupportedException("Only 2D textures can be saved.")
            Using bmp As System.Drawing.Bitmap = t.ToBitmap()
                bmp.Save(filename, System.Drawing.Imaging.ImageFormat.Png)
            End Using
        End Sub
    End Class

End Namespace
