' Part of the stand-in for the XNA Framework 3.1 (which does not run here): Texture2D. Width/Height are real and
' GetData/SetData keep real pixel data (an array of the element type, width*height long, mip level 0 only).
Namespace Microsoft.Xna.Framework.Graphics

    Public Class Texture2D
        Inherits Texture

        Private ReadOnly _width As Integer
        Private ReadOnly _height As Integer
        Private _data As Array
        Private _meanKnown As Boolean
        Private _meanArgb As Integer

        ''' <summary>True when the texture stands for a rendered image (render target or resolved back buffer):
        ''' the stand-in renderer has no such image, so SpriteBatch draws nothing for it.</summary>
        Friend IsRenderResult As Boolean

        Public Sub New(graphicsDevice As GraphicsDevice, width As Integer, height As Integer)
            If width <= 0 OrElse height <= 0 Then Throw New ArgumentOutOfRangeException(If(width <= 0, "width", "height"))
            Me.GraphicsDevice = graphicsDevice
            _width = width
            _height = height
        End Sub

        ''' <summary>
        ''' numberLevels, usage and format are ignored in this stub, whereas XNA makes the texture
        ''' with that many mip levels in that surface format.
        ''' </summary>
        Public Sub New(graphicsDevice As GraphicsDevice, width As Integer, height As Integer, numberLevels As Integer, usage As TextureUsage, format As SurfaceFormat)
            Me.New(graphicsDevice, width, height)
        End Sub

        Public ReadOnly Property Width As Integer
            Get
                Return _width
            End Get
        End Property

        Public ReadOnly Property Height As Integer
            Get
                Return _height
            End Get
        End Property

        Public Sub GetData(Of T As Structure)(data As T())
            If data Is Nothing Then Throw New ArgumentNullException("data")
            GetData(0, Nothing, data, 0, data.Length)
        End Sub

        Public Sub GetData(Of T As Structure)(level As Integer, rect As Rectangle?, data As T(), startIndex As Integer, elementCount As Integer)
            If data Is Nothing Then Throw New ArgumentNullException("data")
            Dim stored As T() = TryCast(_data, T())
            For i As Integer = 0 To elementCount - 1
                Dim index As Integer = PixelIndex(rect, i, elementCount)
                ' A level other than 0, or an element type other than the one last given to
                ' SetData, reads default values in this stub, whereas XNA reads that mip level, or
                ' the same bytes as the requested type.
                data(startIndex + i) = If(stored Is Nothing OrElse level <> 0, Nothing, stored(index))
            Next
        End Sub

        Public Sub SetData(Of T As Structure)(data As T())
            If data Is Nothing Then Throw New ArgumentNullException("data")
            SetData(0, Nothing, data, 0, data.Length, SetDataOptions.None)
        End Sub

        Public Sub SetData(Of T As Structure)(level As Integer, rect As Rectangle?, data As T(), startIndex As Integer, elementCount As Integer, options As SetDataOptions)
            If data Is Nothing Then Throw New ArgumentNullException("data")
            ' A level other than 0 is silently ignored in this stub, whereas XNA writes to that
            ' mip level.
            If level <> 0 Then Return
            Dim stored As T() = TryCast(_data, T())
            If stored Is Nothing Then
                ' An element type other than the stored one starts a fresh blank array and drops
                ' the earlier pixels, whereas XNA keeps them in the surface format.
                stored = New T(_width * _height - 1) {}
                _data = stored
            End If
            For i As Integer = 0 To elementCount - 1
                stored(PixelIndex(rect, i, elementCount)) = data(startIndex + i)
            Next
            _meanKnown = False
        End Sub

        ''' <summary>Index in the stored pixels of the i-th element written to or read from rect (or the whole texture).</summary>
        Private Function PixelIndex(rect As Rectangle?, i As Integer, elementCount As Integer) As Integer
            If Not rect.HasValue Then
                If elementCount > _width * _height Then Throw New ArgumentException("More elements than the texture holds.")
                Return i
            End If
            Dim r As Rectangle = rect.Value
            If r.Width <= 0 OrElse r.Height <= 0 OrElse r.X < 0 OrElse r.Y < 0 OrElse r.X + r.Width > _width OrElse r.Y + r.Height > _height Then
                Throw New ArgumentException("The rectangle lies outside the texture.")
            End If
            If elementCount > r.Width * r.Height Then Throw New ArgumentException("More elements than the rectangle holds.")
            Return (r.Y + i \ r.Width) * _width + r.X + i Mod r.Width
        End Function

        ''' <summary>Loads an image with System.Drawing; a stream that holds no readable image gives a blank 64x64 texture.</summary>
        Public Shared Function FromFile(graphicsDevice As GraphicsDevice, textureStream As IO.Stream) As Texture2D
            If textureStream Is Nothing Then Throw New ArgumentNullException("textureStream")
            Dim bmp As System.Drawing.Bitmap
            Try
                bmp = New System.Drawing.Bitmap(textureStream)
            Catch ex As ArgumentException
                ' XNA throws on a stream it cannot decode, unlike this stub.
                Return New Texture2D(graphicsDevice, 64, 64)
            End Try
            Using bmp
                Dim result As New Texture2D(graphicsDevice, bmp.Width, bmp.Height)
                Dim area As New System.Drawing.Rectangle(0, 0, bmp.Width, bmp.Height)
                Dim bits As System.Drawing.Imaging.BitmapData = bmp.LockBits(area, System.Drawing.Imaging.ImageLockMode.ReadOnly, System.Drawing.Imaging.PixelFormat.Format32bppArgb)
                Dim argb(bmp.Width * bmp.Height - 1) As Integer
                For row As Integer = 0 To bmp.Height - 1
                    System.Runtime.InteropServices.Marshal.Copy(bits.Scan0 + row * bits.Stride, argb, row * bmp.Width, bmp.Width)
                Next
                bmp.UnlockBits(bits)
                Dim pixels(argb.Length - 1) As Color
                For i As Integer = 0 To argb.Length - 1
                    Dim p As Integer = argb(i)
                    pixels(i) = New Color(CByte((p >> 16) And 255), CByte((p >> 8) And 255), CByte(p And 255), CByte((p >> 24) And 255))
                Next
                result.SetData(pixels)
                Return result
            End Using
        End Function

        ''' <summary>The pixels as a bitmap (transparent where the texture holds no Color data).</summary>
        Friend Function ToBitmap() As System.Drawing.Bitmap
            Dim bmp As New System.Drawing.Bitmap(_width, _height, System.Drawing.Imaging.PixelFormat.Format32bppArgb)
            Dim pixels As Color() = TryCast(_data, Color())
            If pixels Is Nothing Then Return bmp
            Dim argb(pixels.Length - 1) As Integer
            For i As Integer = 0 To pixels.Length - 1
                argb(i) = ToArgb(pixels(i))
            Next
            Dim area As New System.Drawing.Rectangle(0, 0, _width, _height)
            Dim bits As System.Drawing.Imaging.BitmapData = bmp.LockBits(area, System.Drawing.Imaging.ImageLockMode.WriteOnly, System.Drawing.Imaging.PixelFormat.Format32bppArgb)
            For row As Integer = 0 To _height - 1
                System.Runtime.InteropServices.Marshal.Copy(argb, row * _width, bits.Scan0 + row * bits.Stride, _width)
            Next
            bmp.UnlockBits(bits)
            Return bmp
        End Function

        ''' <summary>The mean colour of the pixels as ARGB, when the texture holds Color data; False for a blank texture.</summary>
        Friend Function TryGetMeanColor(ByRef argb As Integer) As Boolean
            Dim pixels As Color() = TryCast(_data, Color())
            If pixels Is Nothing Then Return False
            If Not _meanKnown Then
                Dim r As Long, g As Long, b As Long, a As Long
                For Each p As Color In pixels
                    r += p.R : g += p.G : b += p.B : a += p.A
                Next
                Dim n As Long = pixels.Length
                _meanArgb = (CInt(a \ n) << 24) Or (CInt(r \ n) << 16) Or (CInt(g \ n) << 8) Or CInt(b \ n)
                _meanKnown = True
            End If
            argb = _meanArgb
            Return True
        End Function

        Private Shared Function ToArgb(c As Color) As Integer
            Return (CInt(c.A) << 24) Or (CInt(c.R) << 16) Or (CInt(c.G) << 8) Or CInt(c.B)
        End Function
    End Class

    ''' <summary>A texture the back buffer is resolved into. The stand-in renderer keeps no copy of the back buffer here.</summary>
    Public Class ResolveTexture2D
        Inherits Texture2D

        Public Sub New(graphicsDevice As GraphicsDevice, width As Integer, height As Integer, numberLevels As Integer, format As SurfaceFormat)
            MyBase.New(graphicsDevice, width, height)
            IsRenderResult = True
        End Sub
    End Class

End Namespace
