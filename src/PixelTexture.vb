' A single-level Color texture with per-pixel reads and writes, each done through a one-pixel
' rectangle on level 0.
Imports Microsoft.Xna.Framework
Imports Microsoft.Xna.Framework.Graphics

Friend NotInheritable Class PixelTexture : Inherits Texture2D

    Sub New(ByVal graphicsDevice As GraphicsDevice, ByVal width As Integer,
            ByVal height As Integer)
        ' A level count of 1 keeps a single level, so SetPixel covers the whole texture.
        MyBase.New(graphicsDevice, width, height, 1, TextureUsage.None,
                   SurfaceFormat.Color)
    End Sub
    Sub SetPixel(ByVal x As Integer, ByVal y As Integer, ByVal col As Color)
        ' Every call is a separate SetData transfer, so bulk changes cost one call per pixel.
        Dim r As New Rectangle(x, y, 1, 1)
        Dim cols(0) As Color
        cols(0) = col
        MyBase.SetData(Of Color)(0, r, cols, 0, 1, SetDataOptions.None)
    End Sub

    Function GetPixel(ByVal x As Integer, ByVal y As Integer) As Color
        Dim cols(0) As Color
        MyBase.GetData(Of Color)(0, New Rectangle(x, y, 1, 1), cols, 0, 1)
        Return cols(0)
    End Function


End Class
