' Part of the stand-in for the XNA Framework 3.1 (which does not run here): GraphicsDevice. The back buffer is a
' System.Drawing bitmap that Clear fills and SpriteBatch draws on, and that the game's window shows after each Draw.
' Render states, render targets, buffers and 3D draws are only kept (or ignored): nothing is drawn in 3D.
Namespace Microsoft.Xna.Framework.Graphics

    Public NotInheritable Class GraphicsDevice
        Private _backBuffer As System.Drawing.Bitmap
        Private _canvas As System.Drawing.Graphics
        Private _viewport As Viewport
        Private _depthStencilBuffer As DepthStencilBuffer
        Private ReadOnly _presentationParameters As New PresentationParameters()
        Private ReadOnly _renderTargets As New Dictionary(Of Integer, RenderTarget2D)
        Private ReadOnly _renderState As New RenderState()
        Private ReadOnly _samplerStates As New SamplerStateCollection()
        Private ReadOnly _textures As New TextureCollection()
        Private ReadOnly _capabilities As New GraphicsDeviceCapabilities()
        Private ReadOnly _creationParameters As GraphicsDeviceCreationParameters
        Private ReadOnly _vertices As VertexStreamCollection

        Friend Sub New(adapter As GraphicsAdapter, backBufferWidth As Integer, backBufferHeight As Integer)
            _creationParameters = New GraphicsDeviceCreationParameters(adapter)
            _vertices = New VertexStreamCollection(Me)
            ResizeBackBuffer(backBufferWidth, backBufferHeight)
        End Sub

        ''' <summary>Makes a new back buffer of the given size; the viewport then covers all of it.</summary>
        Friend Sub ResizeBackBuffer(width As Integer, height As Integer)
            width = Math.Max(1, width)
            height = Math.Max(1, height)
            If _canvas IsNot Nothing Then _canvas.Dispose()
            If _backBuffer IsNot Nothing Then _backBuffer.Dispose()
            _backBuffer = New System.Drawing.Bitmap(width, height, System.Drawing.Imaging.PixelFormat.Format32bppArgb)
            _canvas = System.Drawing.Graphics.FromImage(_backBuffer)
            _canvas.Clear(System.Drawing.Color.Black)
            _presentationParameters.BackBufferWidth = width
            _presentationParameters.BackBufferHeight = height
            _depthStencilBuffer = New DepthStencilBuffer(Me, width, height, DepthFormat.Depth24Stencil8)
            ResetViewport(width, height)
        End Sub

        Private Sub ResetViewport(width As Integer, height As Integer)
            _viewport = New Viewport() With {.X = 0, .Y = 0, .Width = width, .Height = height, .MinDepth = 0.0F, .MaxDepth = 1.0F}
        End Sub

        ''' <summary>The bitmap the window shows.</summary>
        Friend ReadOnly Property BackBuffer As System.Drawing.Bitmap
            Get
                Return _backBuffer
            End Get
        End Property

        ''' <summary>Where SpriteBatch draws: the back buffer, or Nothing while a render target is set (nothing of
        ''' what goes into a render target is shown).</summary>
        Friend Function SpriteCanvas() As System.Drawing.Graphics
            If GetRenderTarget(0) IsNot Nothing Then Return Nothing
            Return _canvas
        End Function

        Public Property Viewport As Viewport
            Get
                Return _viewport
            End Get
            Set(value As Viewport)
                _viewport = value
            End Set
        End Property

        Public ReadOnly Property PresentationParameters As PresentationParameters
            Get
                Return _presentationParameters
            End Get
        End Property

        Public ReadOnly Property CreationParameters As GraphicsDeviceCreationParameters
            Get
                Return _creationParameters
            End Get
        End Property

        Public ReadOnly Property GraphicsDeviceCapabilities As GraphicsDeviceCapabilities
            Get
                Return _capabilities
            End Get
        End Property

        Public ReadOnly Property RenderState As RenderState
            Get
                Return _renderState
            End Get
        End Property

        Public ReadOnly Property SamplerStates As SamplerStateCollection
            Get
                Return _samplerStates
            End Get
        End Property

        Public ReadOnly Property Textures As TextureCollection
            Get
                Return _textures
            End Get
        End Property

        Public ReadOnly Property DepthStencilBuffer As DepthStencilBuffer
            Get
                Return _depthStencilBuffer
            End Get
        End Property

        Public ReadOnly Property Vertices As VertexStreamCollection
            Get
                Return _vertices
            End Get
        End Property

        Public Property Indices As IndexBuffer

        Public Property VertexDeclaration As VertexDeclaration

        ''' <summary>Fills the viewport of the back buffer with the colour (alpha ignored: the window shows no alpha).</summary>
        Public Sub Clear(color As Color)
            FillViewport(color)
        End Sub

        ''' <summary>Fills the viewport with the colour when the options include the render target (XNA's Target
        ''' flag, 1); depth and stencil clears have nothing to clear here.</summary>
        Public Sub Clear(options As ClearOptions, color As Color, depth As Single, stencil As Integer)
            If (CInt(options) And 1) <> 0 Then FillViewport(color)
        End Sub

        Private Sub FillViewport(color As Color)
            Dim g As System.Drawing.Graphics = SpriteCanvas()
            If g Is Nothing Then Return
            Dim state As System.Drawing.Drawing2D.GraphicsState = g.Save()
            g.CompositingMode = System.Drawing.Drawing2D.CompositingMode.SourceCopy
            Using brush As New System.Drawing.SolidBrush(System.Drawing.Color.FromArgb(255, color.R, color.G, color.B))
                g.FillRectangle(brush, _viewport.X, _viewport.Y, _viewport.Width, _viewport.Height)
            End Using
            g.Restore(state)
        End Sub

        ''' <summary>Sets (or, with Nothing, clears) a render target; the viewport then covers the new target.</summary>
        Public Sub SetRenderTarget(renderTargetIndex As Integer, renderTarget As RenderTarget2D)
            If renderTarget Is Nothing Then
                _renderTargets.Remove(renderTargetIndex)
            Else
                _renderTargets(renderTargetIndex) = renderTarget
            End If
            If renderTargetIndex = 0 Then
                If renderTarget Is Nothing Then
                    ResetViewport(_presentationParameters.BackBufferWidth, _presentationParameters.BackBufferHeight)
                Else
                    ResetViewport(renderTarget.Width, renderTarget.Height)
                End If
            End If
        End Sub

        ''' <summary>The render target set at that index; Nothing means the back buffer.</summary>
        Public Function GetRenderTarget(renderTargetIndex As Integer) As RenderTarget
            Dim target As RenderTarget2D = Nothing
            _renderTargets.TryGetValue(renderTargetIndex, target)
            Return target
        End Function

        ''' <summary>Keeps nothing: the resolved texture stays as it is.</summary>
        Public Sub ResolveBackBuffer(resolveTarget As ResolveTexture2D)
            ResolveBackBuffer(resolveTarget, 0)
        End Sub

        Public Sub ResolveBackBuffer(resolveTarget As ResolveTexture2D, backBufferIndex As Integer)
            If resolveTarget Is Nothing Then Throw New ArgumentNullException("resolveTarget")
        End Sub

        ''' <summary>Draws nothing (no 3D rendering in the stand-in).</summary>
        Public Sub DrawIndexedPrimitives(primitiveType As PrimitiveType, baseVertex As Integer, minVertexIndex As Integer, numVertices As Integer, startIndex As Integer, primitiveCount As Integer)
        End Sub

        ''' <summary>Draws nothing (no 3D rendering in the stand-in).</summary>
        Public Sub DrawUserPrimitives(Of T As Structure)(primitiveType As PrimitiveType, vertexData As T(), vertexOffset As Integer, primitiveCount As Integer)
        End Sub
    End Class

End Namespace
