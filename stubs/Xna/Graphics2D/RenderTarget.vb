' Part of the stand-in for the XNA Framework 3.1 (which does not run here): RenderTarget, RenderTarget2D and
' DepthStencilBuffer. They keep their sizes; nothing is rendered into them.
Namespace Microsoft.Xna.Framework.Graphics

    Public MustInherit Class RenderTarget
        Inherits GraphicsResource

        Private ReadOnly _width As Integer
        Private ReadOnly _height As Integer

        Friend Sub New(graphicsDevice As GraphicsDevice, width As Integer, height As Integer)
            Me.GraphicsDevice = graphicsDevice
            _width = width
            _height = height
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
    End Class

    Public Class RenderTarget2D
        Inherits RenderTarget

        Private _texture As Texture2D

        ''' <summary>
        ''' numberLevels and format are ignored here, whereas XNA creates the target surface with
        ''' that mip level count and surface format.
        ''' </summary>
        Public Sub New(graphicsDevice As GraphicsDevice, width As Integer, height As Integer, numberLevels As Integer, format As SurfaceFormat)
            MyBase.New(graphicsDevice, width, height)
        End Sub

        ''' <summary>The texture holding what was rendered into the target (the same texture every time).</summary>
        Public Function GetTexture() As Texture2D
            If _texture Is Nothing Then
                _texture = New Texture2D(GraphicsDevice, Width, Height)
                _texture.IsRenderResult = True
            End If
            Return _texture
        End Function
    End Class

    Public Class DepthStencilBuffer
        Inherits GraphicsResource

        Private ReadOnly _width As Integer
        Private ReadOnly _height As Integer
        Private ReadOnly _format As DepthFormat

        Public Sub New(graphicsDevice As GraphicsDevice, width As Integer, height As Integer, format As DepthFormat)
            Me.GraphicsDevice = graphicsDevice
            _width = width
            _height = height
            _format = format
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

        Public ReadOnly Property Format As DepthFormat
            Get
                Return _format
            End Get
        End Property
    End Class

End Namespace
