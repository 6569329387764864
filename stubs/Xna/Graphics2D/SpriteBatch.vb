' Part of the stand-in for the XNA Framework 3.1 (which does not run here): SpriteBatch. Between Begin and End it
' draws onto the device's back buffer with System.Drawing: strings in a monospace font sized from the SpriteFont,
' sprites as rectangles filled with the tint (times the texture's mean colour when the texture holds pixel data).
' Position, origin, scale and rotation are honoured; flips and layer depth are not. Nothing is drawn while a render
' target is set, and nothing for textures that stand for rendered images (render targets, resolved back buffers).
Imports Gdi = System.Drawing

Namespace Microsoft.Xna.Framework.Graphics

    Public Class SpriteBatch
        Inherits GraphicsResource

        Private _begun As Boolean
        Private _blendMode As SpriteBlendMode

        Private Shared _advancePerEm As Single
        Private Shared _heightPerEm As Single
        Private Shared ReadOnly _fonts As New Dictionary(Of Integer, Gdi.Font)

        Public Sub New(graphicsDevice As GraphicsDevice)
            If graphicsDevice Is Nothing Then Throw New ArgumentNullException("graphicsDevice")
            Me.GraphicsDevice = graphicsDevice
        End Sub

        Public Sub Begin()
            Begin(SpriteBlendMode.AlphaBlend, SpriteSortMode.Deferred, SaveStateMode.None)
        End Sub

        ''' <summary>
        ''' sortMode and stateMode are ignored, and each Draw paints at once, unlike XNA. With
        ''' Deferred, XNA holds sprites until End, sorts them in the other sort modes, and saves and
        ''' restores device state when asked to.
        ''' </summary>
        Public Sub Begin(blendMode As SpriteBlendMode, sortMode As SpriteSortMode, stateMode As SaveStateMode)
            If _begun Then Throw New InvalidOperationException("End must be called before Begin can be called again.")
            _begun = True
            ' Only None is told apart from the other modes, in FinalColor, so Additive draws like
            ' AlphaBlend here. XNA's Additive instead adds the sprite's colour to what lies
            ' beneath it.
            _blendMode = blendMode
        End Sub

        Public Sub [End]()
            If Not _begun Then Throw New InvalidOperationException("Begin must be called before End.")
            _begun = False
        End Sub

        Public Sub Draw(texture As Texture2D, destinationRectangle As Rectangle, color As Color)
            CheckTexture(texture)
            FillSprite(texture, destinationRectangle.X, destinationRectangle.Y, destinationRectangle.Width, destinationRectangle.Height, 0.0F, 0.0F, 0.0F, color)
        End Sub

        Public Sub Draw(texture As Texture2D, position As Vector2, color As Color)
            CheckTexture(texture)
            FillSprite(texture, position.X, position.Y, texture.Width, texture.Height, 0.0F, 0.0F, 0.0F, color)
        End Sub

        Public Sub Draw(texture As Texture2D, destinationRectangle As Rectangle, sourceRectangle As Rectangle?, color As Color, rotation As Single, origin As Vector2, effects As SpriteEffects, layerDepth As Single)
            CheckTexture(texture)
            ' The source rectangle picks no part of the texture here; only its size is used, to
            ' scale the origin into destination units, and the fill stays one solid colour.
            Dim srcW As Single = If(sourceRectangle.HasValue, sourceRectangle.Value.Width, texture.Width)
            Dim srcH As Single = If(sourceRectangle.HasValue, sourceRectangle.Value.Height, texture.Height)
            Dim kx As Single = If(srcW = 0, 0.0F, destinationRectangle.Width / srcW)
            Dim ky As Single = If(srcH = 0, 0.0F, destinationRectangle.Height / srcH)
            FillSprite(texture, destinationRectangle.X, destinationRectangle.Y, destinationRectangle.Width, destinationRectangle.Height, rotation, origin.X * kx, origin.Y * ky, color)
        End Sub

        Public Sub Draw(texture As Texture2D, position As Vector2, sourceRectangle As Rectangle?, color As Color, rotation As Single, origin As Vector2, scale As Single, effects As SpriteEffects, layerDepth As Single)
            CheckTexture(texture)
            Dim srcW As Single = If(sourceRectangle.HasValue, sourceRectangle.Value.Width, texture.Width)
            Dim srcH As Single = If(sourceRectangle.HasValue, sourceRectangle.Value.Height, texture.Height)
            FillSprite(texture, position.X, position.Y, srcW * scale, srcH * scale, rotation, origin.X * scale, origin.Y * scale, color)
        End Sub

        Public Sub DrawString(spriteFont As SpriteFont, text As String, position As Vector2, color As Color)
            DrawString(spriteFont, text, position, color, 0.0F, New Vector2(0.0F, 0.0F), 1.0F, SpriteEffects.None, 0.0F)
        End Sub

        ''' <summary>
        ''' Characters the SpriteFont does not hold are still drawn here in the system monospace
        ''' font. XNA throws ArgumentException for them unless the font has a default character.
        ''' </summary>
        Public Sub DrawString(spriteFont As SpriteFont, text As String, position As Vector2, color As Color, rotation As Single, origin As Vector2, scale As Single, effects As SpriteEffects, layerDepth As Single)
            If spriteFont Is Nothing Then Throw New ArgumentNullException("spriteFont")
            If text Is Nothing Then Throw New ArgumentNullException("text")
            CheckBegun()
            Dim g As Gdi.Graphics = Canvas()
            If g Is Nothing OrElse scale <= 0.0F OrElse text.Length = 0 Then Return
            Dim argb As Integer = FinalColor(color, 0, False)
            If ((argb >> 24) And 255) = 0 Then Return
            Dim font As Gdi.Font = FontFor(spriteFont, scale)
            Dim state As Gdi.Drawing2D.GraphicsState = g.Save()
            Try
                Place(g, position.X, position.Y, rotation)
                g.TextRenderingHint = Gdi.Text.TextRenderingHint.AntiAlias
                Dim lines As String() = SpriteFont.SplitLines(text)
                Using brush As New Gdi.SolidBrush(Gdi.Color.FromArgb(argb))
                    For i As Integer = 0 To lines.Length - 1
                        If lines(i).Length = 0 Then Continue For
                        g.DrawString(lines(i), font, brush, -origin.X * scale, (i * spriteFont.LineHeight - origin.Y) * scale, Gdi.StringFormat.GenericTypographic)
                    Next
                End Using
            Finally
                g.Restore(state)
            End Try
        End Sub

        Private Sub CheckBegun()
            If Not _begun Then Throw New InvalidOperationException("Begin must be called before Draw.")
        End Sub

        Private Sub CheckTexture(texture As Texture2D)
            If texture Is Nothing Then Throw New ArgumentNullException("texture")
            CheckBegun()
        End Sub

        ''' <summary>The back buffer's drawing surface, or Nothing when nothing is to be shown.</summary>
        Private Function Canvas() As Gdi.Graphics
            If GraphicsDevice Is Nothing Then Return Nothing
            Return GraphicsDevice.SpriteCanvas()
        End Function

        ''' <summary>Clips to the viewport and moves the origin to the drawing position (inside the viewport), rotated.</summary>
        Private Sub Place(g As Gdi.Graphics, x As Single, y As Single, rotation As Single)
            Dim vp As Viewport = GraphicsDevice.Viewport
            g.SetClip(New Gdi.Rectangle(vp.X, vp.Y, vp.Width, vp.Height))
            g.TranslateTransform(vp.X + x, vp.Y + y)
            If rotation <> 0.0F Then g.RotateTransform(CSng(rotation * 180.0 / Math.PI))
        End Sub

        ''' <summary>Tint, times the texture's mean colour when given; opaque when blending is off.</summary>
        Private Function FinalColor(tint As Color, textureArgb As Integer, useTexture As Boolean) As Integer
            Dim a As Integer = tint.A, r As Integer = tint.R, g As Integer = tint.G, b As Integer = tint.B
            If useTexture Then
                a = a * ((textureArgb >> 24) And 255) \ 255
                r = r * ((textureArgb >> 16) And 255) \ 255
                g = g * ((textureArgb >> 8) And 255) \ 255
                b = b * (textureArgb And 255) \ 255
            End If
            If _blendMode = SpriteBlendMode.None Then a = 255
            Return (a << 24) Or (r << 16) Or (g << 8) Or b
        End Function

        Private Sub FillSprite(texture As Texture2D, x As Single, y As Single, width As Single, height As Single, rotation As Single, originX As Single, originY As Single, tint As Color)
            If texture.IsRenderResult Then Return
            Dim g As Gdi.Graphics = Canvas()
            If g Is Nothing Then Return
            Dim mean As Integer
            Dim hasPixels As Boolean = texture.TryGetMeanColor(mean)
            Dim argb As Integer = FinalColor(tint, mean, hasPixels)
            If ((argb >> 24) And 255) = 0 Then Return
            Dim left As Single = -originX, top As Single = -originY
            If width < 0 Then left += width : width = -width
            If height < 0 Then top += height : height = -height
            Dim state As Gdi.Drawing2D.GraphicsState = g.Save()
            Try
                Place(g, x, y, rotation)
                Using brush As New Gdi.SolidBrush(Gdi.Color.FromArgb(argb))
                    g.FillRectangle(brush, left, top, width, height)
                End Using
            Finally
                g.Restore(state)
            End Try
        End Sub

        ''' <summary>A monospace font whose character advance and line height fit in the SpriteFont's cell at this scale.</summary>
        Private Shared Function FontFor(spriteFont As SpriteFont, scale As Single) As Gdi.Font
            If _advancePerEm = 0.0F Then
                Using probe As New Gdi.Font(Gdi.FontFamily.GenericMonospace, 100.0F, Gdi.GraphicsUnit.Pixel),
                      bmp As New Gdi.Bitmap(1, 1),
                      g As Gdi.Graphics = Gdi.Graphics.FromImage(bmp)
                    Dim size As Gdi.SizeF = g.MeasureString(New String("M"c, 10), probe, Gdi.PointF.Empty, Gdi.StringFormat.GenericTypographic)
                    _heightPerEm = probe.GetHeight(g) / 100.0F
                    _advancePerEm = size.Width / 1000.0F
                End Using
                If _advancePerEm <= 0.0F Then _advancePerEm = 0.6F
                If _heightPerEm <= 0.0F Then _heightPerEm = 1.2F
            End If
            Dim em As Single = Math.Min(spriteFont.CharWidth * scale / _advancePerEm, spriteFont.LineHeight * scale / _heightPerEm)
            Dim key As Integer = Math.Max(4, CInt(Math.Round(em * 4.0F)))
            Dim font As Gdi.Font = Nothing
            If Not _fonts.TryGetValue(key, font) Then
                font = New Gdi.Font(Gdi.FontFamily.GenericMonospace, key / 4.0F, Gdi.GraphicsUnit.Pixel)
                _fonts(key) = font
            End If
            Return font
        End Function
    End Class

End Namespace
