' Extends the XNA Game loop into a debug-drawing host: LoadContent builds the sprite batches,
' line/rectangle/billboard renderers, a font, two models and a BasicEffect, then runs the
' derived-class hooks and the delegate lists. Each Update and Draw first calls an overridable hook
' and then the attached handlers. Those handlers use the pixel-space shape helpers, the text
' helpers and the 3D arrow, quad and billboard helpers. The shape and billboard helpers read
' drawGameTime, which Draw sets once content has loaded, so they need to be called from drawing
' code. The text helpers save render and sampler state around their SpriteBatch and put it back
' afterwards.
Imports System.Runtime.CompilerServices
Imports Microsoft.Xna.Framework
Imports Microsoft.Xna.Framework.Graphics
Imports Alneren.XNA.Graphics ' So we use the CModel class

''' <summary>
''' A derived class can override the On* hooks. Other code can attach parameterless handlers
''' instead; for each stage, the hook runs before the handlers.
''' </summary>
Public Class DebugDrawGame
    Inherits Microsoft.Xna.Framework.Game
    ''' <summary>
    ''' Created in LoadContent and exposed to other code; the text helpers here use textSpriteBatch
    ''' instead.
    ''' </summary>
    Public ShapeBatch As SpriteBatch
    ''' <summary>
    ''' Used only by DrawAlignedText and DrawAlignedOutlinedText, each of which begins and ends it
    ''' within a single call.
    ''' </summary>
    Dim textSpriteBatch As SpriteBatch
    ''' <summary>
    ''' Loaded in LoadContent; the DrawText family passes it to the Aligned helpers.
    ''' </summary>
    Public DefaultFont As SpriteFont
    ''' <summary>
    ''' Set by Draw only after the content check passes, so it stays Nothing until the first fully
    ''' loaded frame. Every shape and billboard helper reads TotalGameTime from it.
    ''' </summary>
    Dim drawGameTime As GameTime
    ''' <summary>
    ''' Stored at the start of each Update, before the hooks run, so update handlers can read it
    ''' through GetUpdateTime.
    ''' </summary>
    Dim updateGameTime As GameTime
    ''' <summary>
    ''' Its preferred back-buffer sizes drive every viewport helper below.
    ''' </summary>
    Public Graphics As GraphicsDeviceManager
    ''' <summary>
    ''' These five fields hold multicast delegates and are Nothing while empty. Every invocation
    ''' site checks for Nothing first.
    ''' </summary>
    Private contentLoadingHandlers As ContentLoadingHandler
    Private contentLoadedHandlers As ContentLoadedHandler
    Private updatingHandlers As UpdateHandler
    ''' <summary>
    ''' While any handler is attached here, Update calls these instead of both OnUpdating and
    ''' updatingHandlers.
    ''' </summary>
    Private updateOverrideHandlers As UpdateHandler
    Private drawingHandlers As DrawHandler
    ''' <summary>
    ''' DrawWorldArrow draws this model and rewrites the colour of its first mesh's first effect on
    ''' every call.
    ''' </summary>
    Dim RenderModels As CModel
    ''' <summary>
    ''' DrawQuad draws the raw Model inside this wrapper, with renderModelsBasicEffect swapped in.
    ''' </summary>
    Dim RenderModelsNotTextured As CModel
    ''' <summary>
    ''' Shared by every DrawQuad call, so colour, texture and matrices carry over from the last call
    ''' until overwritten.
    ''' </summary>
    Dim renderModelsBasicEffect As BasicEffect
    ''' <summary>
    ''' Set at the very end of LoadContent, after every load hook and handler has returned.
    ''' IsContentLoaded reports it, and Draw skips the frame until it is True.
    ''' </summary>
    Dim hasInitialized As Boolean
    ''' <summary>
    ''' Set before the load hooks run, so a hook sees IsEffectReady True while IsContentLoaded is
    ''' still False.
    ''' </summary>
    Dim hasLoadedContent As Boolean
    ''' <summary>
    ''' Targets are useful to keep track of the original rendertarget.
    ''' This is most commonly main memory, but there are cases (postprocessing/ deferred lighting)
    ''' where rendering to a rendertarget is required instead.
    ''' </summary>
    ''' <remarks></remarks>
    Dim originalGameRenderTarget As RenderTarget
    ''' <summary>
    ''' Each time at least 1000 ms of TickCount have passed, Draw copies renderFrameCount here and
    ''' resets the count.
    ''' </summary>
    Private calculatedFPSLastSecond As Integer
    Private renderFrameCount As Integer
#Region "Manager Subsystems"
    ''' <summary>
    ''' Draws every line, dot, circle, ellipse, rectangle outline and polyline helper below.
    ''' </summary>
    Public Lines As ObstacleAvoidanceRenderer = New ObstacleAvoidanceRenderer
    ''' <summary>
    ''' Used only by FillRectangle.
    ''' </summary>
    Dim rectangleDrawer As RectangleRenderer = New RectangleRenderer
    Dim billboardDrawer As BillboardRenderer = New BillboardRenderer
    ''' <summary>
    ''' Updated at the start of every Update, before any update hook or handler runs.
    ''' </summary>
    Dim inputManager As InputState = New InputState
#End Region
    ''' <summary>
    ''' Draw clears to this colour every frame; SetBackgroundColor takes effect from the next frame.
    ''' </summary>
    Dim backColor As Color = Color.CornflowerBlue
    ''' <summary>
    ''' Taken when the object is constructed, so the first FPS window also covers start-up time
    ''' before the first Draw.
    ''' </summary>
    Private lastTickCount As Integer = Environment.TickCount

    Sub New()
        ' XNA expects the GraphicsDeviceManager to be created in the Game constructor, before the
        ' device exists, so this cannot move to LoadContent.
        Graphics = New GraphicsDeviceManager(Me)
    End Sub

    ''' <summary>
    ''' Synchronized locks the instance for the call, so two threads adding or removing at once
    ''' cannot lose an update. Delegate.Combine with a Nothing list returns the handler itself.
    ''' Delegate.Remove drops the last matching entry and returns Nothing once the list is empty.
    ''' </summary>
    <MethodImpl(MethodImplOptions.Synchronized)> _
    Public Sub AddContentLoading(ByVal handler As ContentLoadingHandler)
        contentLoadingHandlers = CType([Delegate].Combine(contentLoadingHandlers, handler), ContentLoadingHandler)
    End Sub
    <MethodImpl(MethodImplOptions.Synchronized)> _
    Public Sub RemoveContentLoading(ByVal handler As ContentLoadingHandler)
        ' Removing a handler that was never added leaves the list unchanged.
        contentLoadingHandlers = CType([Delegate].Remove(contentLoadingHandlers, handler), ContentLoadingHandler)
    End Sub
    <MethodImpl(MethodImplOptions.Synchronized)> _
    Public Sub AddContentLoaded(ByVal handler As ContentLoadedHandler)
        contentLoadedHandlers = CType([Delegate].Combine(contentLoadedHandlers, handler), ContentLoadedHandler)
    End Sub
    <MethodImpl(MethodImplOptions.Synchronized)> _
    Public Sub RemoveContentLoaded(ByVal handler As ContentLoadedHandler)
        contentLoadedHandlers = CType([Delegate].Remove(contentLoadedHandlers, handler), ContentLoadedHandler)
    End Sub
    ''' <summary>
    ''' Handlers added here run on every Update unless an override handler is attached.
    ''' </summary>
    <MethodImpl(MethodImplOptions.Synchronized)> _
    Public Sub AddUpdating(ByVal handler As UpdateHandler)
        updatingHandlers = CType([Delegate].Combine(updatingHandlers, handler), UpdateHandler)
    End Sub
    <MethodImpl(MethodImplOptions.Synchronized)> _
    Public Sub RemoveUpdating(ByVal handler As UpdateHandler)
        updatingHandlers = CType([Delegate].Remove(updatingHandlers, handler), UpdateHandler)
    End Sub
    ''' <summary>
    ''' There is no event for this list; handlers are attached only through this method and detached
    ''' through RemoveUpdateOverride.
    ''' </summary>
    <MethodImpl(MethodImplOptions.Synchronized)> _
    Public Sub AddUpdateOverride(ByVal handler As UpdateHandler)
        updateOverrideHandlers = CType([Delegate].Combine(updateOverrideHandlers, handler), UpdateHandler)
    End Sub
    <MethodImpl(MethodImplOptions.Synchronized)> _
    Public Sub RemoveUpdateOverride(ByVal handler As UpdateHandler)
        updateOverrideHandlers = CType([Delegate].Remove(updateOverrideHandlers, handler), UpdateHandler)
    End Sub
    <MethodImpl(MethodImplOptions.Synchronized)> _
    Public Sub AddDrawing(ByVal handler As DrawHandler)
        drawingHandlers = CType([Delegate].Combine(drawingHandlers, handler), DrawHandler)
    End Sub
    <MethodImpl(MethodImplOptions.Synchronized)> _
    Public Sub RemoveDrawing(ByVal handler As DrawHandler)
        drawingHandlers = CType([Delegate].Remove(drawingHandlers, handler), DrawHandler)
    End Sub

    ''' <summary>
    ''' AddHandler and RemoveHandler on these events go through the Add and Remove methods above.
    ''' </summary>
    Public Custom Event ContentLoaded As ContentLoadedHandler
        AddHandler(ByVal handler As ContentLoadedHandler)
            AddContentLoaded(handler)
        End AddHandler
        RemoveHandler(ByVal handler As ContentLoadedHandler)
            RemoveContentLoaded(handler)
        End RemoveHandler
        RaiseEvent()
            ' ContentLoading handlers have no event of their own; only AddContentLoading and
            ' LoadContent reach that list.
            If contentLoadedHandlers IsNot Nothing Then contentLoadedHandlers.Invoke()
        End RaiseEvent
    End Event
    ''' <summary>
    ''' Raising this from outside Update runs only the delegates, not OnUpdating.
    ''' </summary>
    Public Custom Event Updating As UpdateHandler
        AddHandler(ByVal handler As UpdateHandler)
            AddUpdating(handler)
        End AddHandler
        RemoveHandler(ByVal handler As UpdateHandler)
            RemoveUpdating(handler)
        End RemoveHandler
        RaiseEvent()
            If updatingHandlers IsNot Nothing Then updatingHandlers.Invoke()
        End RaiseEvent
    End Event
    ''' <summary>
    ''' Draw invokes drawingHandlers directly rather than through this RaiseEvent, but both call the
    ''' same list.
    ''' </summary>
    Public Custom Event Drawing As DrawHandler
        AddHandler(ByVal handler As DrawHandler)
            AddDrawing(handler)
        End AddHandler
        RemoveHandler(ByVal handler As DrawHandler)
            RemoveDrawing(handler)
        End RemoveHandler
        RaiseEvent()
            If drawingHandlers IsNot Nothing Then drawingHandlers.Invoke()
        End RaiseEvent
    End Event

    Protected Overrides Sub LoadContent()
        ' Stored before any other work so GetMainRenderTarget returns whatever target was active
        ' at load time.
        originalGameRenderTarget = Me.GraphicsDevice.GetRenderTarget(0)
        Dim gd As GraphicsDevice = Me.Graphics.GraphicsDevice
        ' ShapeBatch and textSpriteBatch are separate instances on the same device.
        ShapeBatch = New SpriteBatch(gd)
        ' All three renderers get the same device and content manager; they must load before any
        ' drawing helper is called.
        Lines.LoadContent(gd, Me.Content)
        rectangleDrawer.LoadContent(gd, Me.Content)
        billboardDrawer.Initialize(gd, Me.Content)
        Me.textSpriteBatch = New SpriteBatch(gd)
        ' Asset names come from StringResolver.Lookup, so changing an asset means changing the
        ' resolver entry, not this line.
        Me.DefaultFont = Me.Content.Load(Of SpriteFont)(StringResolver.Lookup(1016173548))
        Me.RenderModels = New CModel(Me.Content.Load(Of Model)(StringResolver.Lookup(1016173445)))
        Me.RenderModelsNotTextured = New CModel(Me.Content.Load(Of Model)(StringResolver.Lookup(1016173491)))
        ' Created with no effect pool. DrawQuad reconfigures this effect on every call.
        Me.renderModelsBasicEffect = New BasicEffect(gd, Nothing)
        ' Set before the hooks, so load hooks that check IsEffectReady see True.
        Me.hasLoadedContent = True
        ' Order in each stage is the overridable hook first, then the attached handlers. Loading
        ' completes entirely before the Loaded stage starts.
        OnContentLoading()
        If contentLoadingHandlers IsNot Nothing Then contentLoadingHandlers.Invoke()
        OnContentLoaded()
        If contentLoadedHandlers IsNot Nothing Then contentLoadedHandlers.Invoke()
        ' Set last, so if a load hook throws, this stays False and Draw keeps skipping frames.
        Me.hasInitialized = True
    End Sub
    Protected Overridable Sub OnContentLoading()
        ' Derived class loading code runs
    End Sub
    Protected Overridable Sub OnContentLoaded()
        ' Derived class loading code runs
    End Sub

    ''' <summary>
    ''' Reports hasInitialized, the flag set after every load hook, not hasLoadedContent.
    ''' </summary>
    Public Function IsContentLoaded() As Boolean
        Return hasInitialized
    End Function
    ''' <summary>
    ''' Reports hasLoadedContent, which becomes True before the load hooks run.
    ''' </summary>
    Public Function IsEffectReady() As Boolean
        Return hasLoadedContent
    End Function

    Public Function CreateScreenTransform() As Matrix
        ' Maps pixel coordinates in the current viewport to clip space. For an 800x600 viewport,
        ' the scale is 1/400 by 1/300, then y is flipped, then the result is shifted by (-1, 1).
        ' Pixel (0,0) becomes (-1,1), pixel (400,300) becomes (0,0) and pixel (800,600) becomes
        ' (1,-1).
        Return Matrix.CreateScale(1.0! / (Me.Graphics.GraphicsDevice.Viewport.Width / 2.0!), 1.0! / (Me.Graphics.GraphicsDevice.Viewport.Height / 2.0!), 1) * Matrix.CreateScale(1, -1, 1) * Matrix.CreateTranslation(-1, 1, 0)
    End Function

    Public Function GetBackgroundColor() As Color
        Return backColor
    End Function
    Public Sub SetBackgroundColor(ByVal value As Color)
        backColor = value
    End Sub
    Public Function GetMainRenderTarget() As RenderTarget
        Return originalGameRenderTarget
    End Function
    Public Function GetBackBufferWidth() As Integer
        ' Preferred sizes are the values requested from the manager; every viewport helper below
        ' builds on them.
        Return Me.Graphics.PreferredBackBufferWidth
    End Function
    Public Function GetBackBufferHeight() As Integer
        Return Me.Graphics.PreferredBackBufferHeight
    End Function
    Public Function GetViewportBounds() As Rectangle
        ' Passes the device's current viewport, so the result follows whatever viewport is set
        ' when this is called.
        Return ViewportHelper.GetSafeArea(GraphicsDevice.Viewport)
    End Function
    Public Function GetViewportCenter() As Vector2
        Return ViewportHelper.GetSafeCenter(GraphicsDevice.Viewport)
    End Function
    ''' <summary>
    ''' Where centred menu text starts: the horizontal centre of the title-safe area, one heading line
    ''' (50 pixels) below its top, the point under a page's heading.
    ''' </summary>
    Public Function GetTitleSafeTopLeft() As Vector2
        Dim area As Rectangle = GetViewportBounds()
        ' Integer division picks the centre. For an area with Left 64, Width 1152 and Top 36, this
        ' returns (640, 86).
        Return New Vector2(area.Left + area.Width \ 2, area.Top + 50)
    End Function
    ''' <summary>
    ''' A valid viewport for the entire window client area. Should be able to show all objects that exist in 3D space (unless maxdepth is modifed etc)
    ''' </summary>
    ''' <remarks></remarks>
    Public Function GetFullViewport() As Viewport
        ' X and Y keep their default of zero. Draw assigns this viewport every frame before
        ' clearing.
        Return New Viewport() With {.Width = Me.Graphics.PreferredBackBufferWidth, .Height = Me.Graphics.PreferredBackBufferHeight, .MinDepth = 0.0F, .MaxDepth = 1.0F}
    End Function
    ''' <summary>
    ''' A valid viewport for the left half of the window client area. Should be able to show all objects that exist in 3D space (unless maxdepth is modifed etc)
    ''' </summary>
    ''' <remarks></remarks>
    Public Function GetLeftViewport() As Viewport
        ' Integer halving: with an odd width such as 801, both halves are 400 wide, and together
        ' they cover columns 0 to 799.
        Return New Viewport() With {.Width = Me.Graphics.PreferredBackBufferWidth \ 2, .Height = Me.Graphics.PreferredBackBufferHeight, .MinDepth = 0.0F, .MaxDepth = 1.0F}
    End Function
    ''' <summary>
    ''' A valid viewport for the right half of the window client area. Should be able to show all objects that exist in 3D space (unless maxdepth is modifed etc)
    ''' </summary>
    ''' <remarks></remarks>
    Public Function GetRightViewport() As Viewport
        Dim r As Viewport
        r = New Viewport
        r.Width = Me.Graphics.PreferredBackBufferWidth \ 2
        r.Height = Me.Graphics.PreferredBackBufferHeight
        r.MinDepth = 0.0F
        r.MaxDepth = 1.0F
        ' Starting at X equal to the half width places this viewport directly after
        ' GetLeftViewport's.
        r.X = r.Width
        Return r
    End Function
    ''' <summary>
    ''' A valid viewport for the top half of the window client area. Should be able to show all objects that exist in 3D space (unless maxdepth is modifed etc)
    ''' </summary>
    ''' <remarks></remarks>
    Public Function GetTopViewport() As Viewport
        ' Y stays at zero; GetBottomViewport starts at this viewport's height.
        Return New Viewport() With {.Width = Me.Graphics.PreferredBackBufferWidth, .Height = Me.Graphics.PreferredBackBufferHeight \ 2, .MinDepth = 0.0F, .MaxDepth = 1.0F}
    End Function
    ''' <summary>
    ''' A valid viewport for the bottom half of the window client area. Should be able to show all objects that exist in 3D space (unless maxdepth is modifed etc)
    ''' </summary>
    ''' <remarks></remarks>
    Public Function GetBottomViewport() As Viewport
        Dim r As Viewport
        r = New Viewport
        r.Width = Me.Graphics.PreferredBackBufferWidth
        r.Height = Me.Graphics.PreferredBackBufferHeight \ 2
        r.MinDepth = 0.0F
        r.MaxDepth = 1.0F
        ' Starting at Y equal to the half height places this viewport directly under
        ' GetTopViewport's.
        r.Y = r.Height
        Return r
    End Function
    ''' <summary>
    ''' A valid viewport for the top-left one quarter of the window client area. Should be able to show all objects that exist in 3D space (unless maxdepth is modifed etc)
    ''' </summary>
    ''' <remarks></remarks>
    Public Function GetTopLeftViewport() As Viewport
        ' Both dimensions use integer halving; X and Y stay at zero.
        Return New Viewport() With {.Width = Me.Graphics.PreferredBackBufferWidth \ 2, .Height = Me.Graphics.PreferredBackBufferHeight \ 2, .MinDepth = 0.0F, .MaxDepth = 1.0F}
    End Function
    ''' <summary>
    ''' A valid viewport for the top-right one quarter of the window client area. Should be able to show all objects that exist in 3D space (unless maxdepth is modifed etc)
    ''' </summary>
    ''' <remarks></remarks>
    Public Function GetTopRightViewport() As Viewport
        Dim r As Viewport
        r = New Viewport
        r.Width = Me.Graphics.PreferredBackBufferWidth \ 2
        r.Height = Me.Graphics.PreferredBackBufferHeight \ 2
        r.MinDepth = 0.0F
        r.MaxDepth = 1.0F
        ' Only X is offset, so this viewport sits beside the top-left quarter.
        r.X = r.Width
        Return r
    End Function
    ''' <summary>
    ''' A valid viewport for the bottom-left one quarter of the window client area. Should be able to show all objects that exist in 3D space (unless maxdepth is modifed etc)
    ''' </summary>
    ''' <remarks></remarks>
    Public Function GetBottomLeftViewport() As Viewport
        Dim r As Viewport
        r = New Viewport
        r.Width = Me.Graphics.PreferredBackBufferWidth \ 2
        r.Height = Me.Graphics.PreferredBackBufferHeight \ 2
        r.MinDepth = 0.0F
        r.MaxDepth = 1.0F
        ' Only Y is offset, so this viewport sits under the top-left quarter.
        r.Y = r.Height
        Return r
    End Function
    ''' <summary>
    ''' A valid viewport for the bottom-right one quarter of the window client area. Should be able to show all objects that exist in 3D space (unless maxdepth is modifed etc)
    ''' </summary>
    ''' <remarks></remarks>
    Public Function GetBottomRightViewport() As Viewport
        Dim r As Viewport
        r = New Viewport
        r.Width = Me.Graphics.PreferredBackBufferWidth \ 2
        r.Height = Me.Graphics.PreferredBackBufferHeight \ 2
        r.MinDepth = 0.0F
        r.MaxDepth = 1.0F
        r.X = r.Width
        ' Both offsets equal the quarter size, so this viewport starts where the other three
        ' quarters meet.
        r.Y = r.Height
        Return r
    End Function
    ''' <summary>
    ''' Helper function. Returns a DepthStencilBuffer with the size and format of the device's current depth buffer.
    ''' </summary>
    ''' <remarks></remarks>
    Public Function CreateDepthBuffer() As DepthStencilBuffer
        ' Reads width, height and format from the device's current depth buffer at call time, so
        ' the result matches whatever buffer is attached then.
        Return New DepthStencilBuffer(GraphicsDevice, GraphicsDevice.DepthStencilBuffer.Width, GraphicsDevice.DepthStencilBuffer.Height, GraphicsDevice.DepthStencilBuffer.Format)
    End Function
    Public Function GetFramesPerSecond() As Integer
        ' Holds the frame count of the last completed window of at least 1000 ms, and zero before
        ' the first window ends.
        Return calculatedFPSLastSecond
    End Function

    Protected Overrides Sub Update(ByVal gameTime As GameTime)
        ' Input is polled first, so every update hook and handler sees this frame's state.
        Me.inputManager.Update()
        Me.updateGameTime = gameTime
        ' An attached override replaces both OnUpdating and the normal update handlers for this
        ' frame.
        If updateOverrideHandlers Is Nothing Then
            OnUpdating()
            If updatingHandlers IsNot Nothing Then updatingHandlers.Invoke()
        Else
            updateOverrideHandlers.Invoke()
        End If
        ' The base Update, which updates game components, runs after all handlers.
        MyBase.Update(gameTime)
    End Sub
    Protected Overridable Sub OnUpdating()
        ' Derived class update code runs
    End Sub
    Public Function GetUpdateTime() As GameTime
        ' Returns Nothing until the first Update has run.
        Return updateGameTime
    End Function
    Public Function GetDrawTime() As GameTime
        ' Returns Nothing until Draw has run with content loaded.
        Return drawGameTime
    End Function
    Public Function GetInput() As InputState
        Return inputManager
    End Function
    Public Sub ConfigureRenderState()
        ' Cull mode and depth testing are set first. The blend settings are standard source-alpha
        ' over inverse-source-alpha. The alpha test with reference 0 and Greater discards only
        ' pixels whose alpha is exactly 0.
        Me.GraphicsDevice.RenderState.CullMode = CullMode.CullCounterClockwiseFace
        Me.GraphicsDevice.RenderState.DepthBufferEnable = True
        Me.GraphicsDevice.RenderState.AlphaBlendEnable = True
        Me.GraphicsDevice.RenderState.AlphaTestEnable = True
        Me.GraphicsDevice.RenderState.AlphaBlendOperation = BlendFunction.Add
        Me.GraphicsDevice.RenderState.SourceBlend = Blend.SourceAlpha
        Me.GraphicsDevice.RenderState.DestinationBlend = Blend.InverseSourceAlpha
        Me.GraphicsDevice.RenderState.SeparateAlphaBlendEnabled = False
        Me.GraphicsDevice.RenderState.AlphaFunction = CompareFunction.Greater
        Me.GraphicsDevice.RenderState.ReferenceAlpha = 0
        ' Sampler 0 wraps in both directions and filters anisotropically.
        Me.GraphicsDevice.SamplerStates(0).AddressU = TextureAddressMode.Wrap
        Me.GraphicsDevice.SamplerStates(0).AddressV = TextureAddressMode.Wrap
        Me.GraphicsDevice.SamplerStates(0).MagFilter = TextureFilter.Anisotropic
        Me.GraphicsDevice.SamplerStates(0).MinFilter = TextureFilter.Anisotropic
        Me.GraphicsDevice.SamplerStates(0).MipFilter = TextureFilter.Anisotropic
        Me.GraphicsDevice.SamplerStates(0).MipMapLevelOfDetailBias = 0
        Me.GraphicsDevice.SamplerStates(0).MaxMipLevel = 0 'does not apply to all video cards
        Me.GraphicsDevice.SamplerStates(0).MaxAnisotropy = 0
    End Sub
    Protected Overrides Sub Draw(ByVal gameTime As GameTime)
        ' Counted before the content check, so frames skipped during loading still count towards
        ' the FPS figure.
        renderFrameCount += 1

        ' With a 60 Hz loop, about 60 Draws fall in one window, giving 60. The window restarts at
        ' the current tick, so each window lasts at least 1000 ms.
        If System.Environment.TickCount >= (lastTickCount + 1000) Then
            calculatedFPSLastSecond = renderFrameCount
            renderFrameCount = 0
            lastTickCount = System.Environment.TickCount
        End If

        ' Returning here leaves drawGameTime unchanged, so drawing helpers called before loading
        ' finishes find it Nothing.
        If Not IsContentLoaded() Then Return

        Me.drawGameTime = gameTime

        Dim gfx As GraphicsDevice = Me.Graphics.GraphicsDevice
        ' Restoring the full viewport before the clear means a viewport left by the previous frame
        ' never limits this frame's start.
        gfx.Viewport = GetFullViewport()
        gfx.Clear(Me.backColor)

        ' Order is the overridable hook, then the handlers, then the base Draw, so game components
        ' draw over both.
        OnDrawing()
        If drawingHandlers IsNot Nothing Then drawingHandlers.Invoke()
        MyBase.Draw(gameTime)
    End Sub
    Protected Overridable Sub OnDrawing()
        ' Derived class drawing code runs
    End Sub

    Public Sub DrawLine(ByVal startPos As Vector2, ByVal endPos As Vector2, ByVal width As Single, ByVal color As Color)
        ' Uses a looked-up default label.
        DrawLabeledLine(startPos, endPos, width, color, StringResolver.Lookup(1016173438))
    End Sub
    Public Sub DrawLabeledLine(ByVal startPos As Vector2, ByVal endPos As Vector2, ByVal width As Single, ByVal color As Color, ByVal label As String)
        ' The width is halved for the segment's radius. The segment carries its own colour, so the
        ' renderer call below passes thickness 0 and TransparentBlack.
        Dim segment As CircleObstacle = New CircleObstacle(startPos, endPos, width * 0.5F, color)
        Dim elapsedTime As TimeSpan = drawGameTime.TotalGameTime
        Dim totalSeconds As Single = CSng(elapsedTime.TotalSeconds)
        Dim segments As List(Of CircleObstacle) = New List(Of CircleObstacle)()
        segments.Add(segment)
        ' The identity world and CreateScreenTransform make positions pixel coordinates. Each call
        ' builds a one-element list and issues one renderer call.
        Me.Lines.Draw(segments, 0.0F, Color.TransparentBlack, Matrix.Identity, CreateScreenTransform(), totalSeconds, label)
    End Sub
    Public Sub DrawDot(ByVal pos As Vector2, ByVal radius As Single, ByVal color As Color)
        ' A zero-length segment whose width is twice the radius: radius 5 gives width 10, which
        ' the line code halves back to 5.
        DrawLabeledLine(pos, pos, radius * 2.0F, color, StringResolver.Lookup(1016173438))
    End Sub
    Public Sub DrawLabeledDot(ByVal pos As Vector2, ByVal radius As Single, ByVal color As Color, ByVal label As String)
        DrawLabeledLine(pos, pos, radius * 2.0F, color, label)
    End Sub
    Public Sub DrawCircle(ByVal center As Vector2, ByVal radius As Single, ByVal color As Color)
        ' Uses a fixed thickness of 1 and the looked-up default label.
        DrawLabeledThickCircle(center, radius, 1.0F, color, StringResolver.Lookup(1016173438))
    End Sub
    Public Sub DrawThickCircle(ByVal center As Vector2, ByVal radius As Single, ByVal thickness As Single, ByVal color As Color)
        DrawLabeledThickCircle(center, radius, thickness, color, StringResolver.Lookup(1016173438))
    End Sub
    Public Sub DrawLabeledThickCircle(ByVal center As Vector2, ByVal radius As Single, ByVal thickness As Single, ByVal color As Color, ByVal label As String)
        ' Converts to a bounding square with Fix truncation. Centre (10.7, 20.2) with radius 3.5
        ' becomes Rectangle(7, 16, 7, 7), whose centre is (10.5, 19.5), so fractional centres can
        ' shift by up to a pixel.
        DrawLabeledEllipse(New Rectangle(CInt(Fix(center.X - radius)), CInt(Fix(center.Y - radius)), CInt(Fix(radius * 2.0F)), CInt(Fix(radius * 2.0F))), thickness, color, label)
    End Sub
    Public Sub DrawEllipse(ByVal bounds As Rectangle, ByVal color As Color)
        DrawLabeledEllipse(bounds, 1.0F, color, StringResolver.Lookup(1016173438))
    End Sub
    Public Sub DrawThickEllipse(ByVal bounds As Rectangle, ByVal thickness As Single, ByVal color As Color)
        DrawLabeledEllipse(bounds, thickness, color, StringResolver.Lookup(1016173438))
    End Sub
    Public Sub DrawLabeledEllipse(ByVal bounds As Rectangle, ByVal thickness As Single, ByVal color As Color, ByVal label As String)
        Dim elapsedTime As TimeSpan = drawGameTime.TotalGameTime
        Dim totalSeconds As Single = CSng(elapsedTime.TotalSeconds)
        ' Halved before drawing, as in DrawLabeledRectangle; DrawPolyline passes thickness
        ' unchanged.
        thickness *= 0.5F
        Dim segments As List(Of CircleObstacle) = New List(Of CircleObstacle)()
        ' Approximates the ellipse with 32 chords: 31 from the loop plus the closing one.
        Dim segmentCount As Single = 32.0F
        Dim angleStep As Single = 6.2831855F / segmentCount
        Dim center As Vector2 = New Vector2(CSng(bounds.Left + bounds.Width * 0.5), CSng(bounds.Top + bounds.Height * 0.5))
        ' Starts at angle 0, the right edge. For bounds (0,0,100,50), the centre is (50,25) and
        ' the start is (100,25).
        Dim current As Vector2 = New Vector2(CSng(center.X + bounds.Width * 0.5), center.Y)
        For i As Integer = 1 To CInt(segmentCount) - 1
            Dim previous As Vector2 = current
            ' Screen y grows downward, so increasing angles run clockwise. At i = 8 the angle is
            ' pi/2, giving (50,50), the bottom of the example ellipse.
            current = New Vector2(CSng(center.X + Math.Cos(i * angleStep) * bounds.Width * 0.5), CSng(center.Y + CSng(Math.Sin(i * angleStep)) * bounds.Height * 0.5))
            segments.Add(New CircleObstacle(previous, current))
        Next
        ' Closes the loop back to the exact start point rather than a recomputed angle of 2 pi.
        segments.Add(New CircleObstacle(current, New Vector2(center.X + CSng(bounds.Width * 0.5), center.Y)))
        ' The segments have no colour or width of their own; this call supplies both.
        Me.Lines.Draw(segments, thickness, color, Matrix.Identity, CreateScreenTransform(), totalSeconds, label)
    End Sub
    Public Sub DrawRectangle(ByVal bounds As Rectangle, ByVal thickness As Single, ByVal color As Color)
        ' Passes Nothing as the label, where the line and ellipse wrappers pass a looked-up
        ' default.
        DrawLabeledRectangle(bounds, thickness, color, Nothing)
    End Sub
    Public Sub DrawLabeledRectangle(ByVal bounds As Rectangle, ByVal thickness As Single, ByVal color As Color, ByVal label As String)
        Dim elapsedTime As TimeSpan = drawGameTime.TotalGameTime
        Dim totalSeconds As Single = CSng(elapsedTime.TotalSeconds)
        thickness *= 0.5F
        Dim segments As List(Of CircleObstacle) = New List(Of CircleObstacle)()
        ' Traces the edges clockwise: top, right, bottom, left. For bounds (10,10,20,5), the
        ' corners are (10,10), (30,10), (30,15) and (10,15).
        segments.Add(New CircleObstacle(New Vector2(bounds.X, bounds.Y), New Vector2(bounds.Right, bounds.Y)))
        segments.Add(New CircleObstacle(New Vector2(bounds.Right, bounds.Y), New Vector2(bounds.Right, bounds.Bottom)))
        segments.Add(New CircleObstacle(New Vector2(bounds.Right, bounds.Bottom), New Vector2(bounds.X, bounds.Bottom)))
        segments.Add(New CircleObstacle(New Vector2(bounds.X, bounds.Bottom), New Vector2(bounds.X, bounds.Y)))
        Me.Lines.Draw(segments, thickness, color, Matrix.Identity, CreateScreenTransform(), totalSeconds, label)
    End Sub
    Public Sub FillRectangle(ByVal bounds As Rectangle, ByVal color As Color)
        Dim elapsedTime As TimeSpan = drawGameTime.TotalGameTime
        Dim totalSeconds As Single = CSng(elapsedTime.TotalSeconds)
        ' The label is Nothing, and there is no labelled variant of this fill.
        Me.rectangleDrawer.Draw(bounds, color, Matrix.Identity, CreateScreenTransform(), totalSeconds, Nothing)
    End Sub
    Public Sub DrawPolyline(ByVal segments As List(Of CircleObstacle), ByVal thickness As Single, ByVal color As Color)
        Dim elapsedTime As TimeSpan = drawGameTime.TotalGameTime
        Dim totalSeconds As Single = CSng(elapsedTime.TotalSeconds)
        ' The caller builds and owns the segment list, and thickness goes through without halving.
        Me.Lines.Draw(segments, thickness, color, Matrix.Identity, CreateScreenTransform(), totalSeconds, Nothing)
    End Sub
    Public Sub DrawLabeledPolyline(ByVal segments As List(Of CircleObstacle), ByVal thickness As Single, ByVal color As Color, ByVal label As String)
        Dim elapsedTime As TimeSpan = drawGameTime.TotalGameTime
        Dim totalSeconds As Single = CSng(elapsedTime.TotalSeconds)
        Me.Lines.Draw(segments, thickness, color, Matrix.Identity, CreateScreenTransform(), totalSeconds, label)
    End Sub

    ''' <summary>
    ''' Draws a string in the default render system font.
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub DrawText(ByVal s As String, ByVal pos As Vector2, ByVal charSize As Single, ByVal color As Color, ByVal drawAnchor As HorizontalAlign)
        ' Each wrapper in this group substitutes DefaultFont and forwards everything else
        ' unchanged.
        DrawAlignedText(s, pos, Me.DefaultFont, charSize, color, drawAnchor)
    End Sub
    ''' <summary>
    ''' Draws a string in the default render system font.
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub DrawTextInRect(ByVal s As String, ByVal r As Rectangle, ByVal charSize As Single, ByVal color As Color, ByVal justify As HorizontalAlign, ByVal vAlign As TextAlignment)
        DrawAlignedTextInRect(s, r, Me.DefaultFont, charSize, color, justify, vAlign)
    End Sub
    ''' <summary>
    ''' Draws a string in the default render system font with an outline.
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub DrawOutlinedText(ByVal s As String, ByVal pos As Vector2, ByVal charSize As Single, ByVal color As Color, ByVal colorShadow As Color, ByVal justify As HorizontalAlign)
        DrawAlignedOutlinedText(s, pos, Me.DefaultFont, charSize, color, colorShadow, justify)
    End Sub
    ''' <summary>
    ''' Draws a string in the default render system font with an outline.
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub DrawOutlinedTextInRect(ByVal s As String, ByVal r As Rectangle, ByVal charSize As Single, ByVal color As Color, ByVal colorShadow As Color, ByVal justify As HorizontalAlign, ByVal vAlign As TextAlignment)
        DrawAlignedOutlinedTextInRect(s, r, Me.DefaultFont, charSize, color, colorShadow, justify, vAlign)
    End Sub
    ''' <summary>
    ''' Truncates the text to fit inside a screen space rectangle "windowBox". If the text is to long it will never show a partial line.
    ''' The multiline text is truncated to only display full lines.
    ''' </summary>
    ''' <param name="s"></param>
    ''' <param name="windowBox"></param>
    ''' <param name="f"></param>
    ''' <param name="charSize"></param>
    ''' <remarks></remarks>
    Public Shared Function WrapText(ByVal s As String, ByVal windowBox As Rectangle, ByVal f As SpriteFont, ByVal charSize As Single) As String
        ' Replaces the string found by lookup 1016160977 with character 10, then splits on single
        ' spaces. Despite its name, lineNum below indexes words.
        s = s.Replace(StringResolver.Lookup(1016160977), System.Convert.ToString(System.Convert.ToChar(10)))
        Dim words() As String = s.Split(" "c)
        Dim lineNum As Integer = 0
        Dim bufferLine As String = String.Empty
        Dim bufferFirstInLine As Boolean = True
        Dim ss As Vector2 = Vector2.Zero
        ' Width and height checks use the same scale that the drawing helpers apply.
        Dim fontScale As Single = FindFontSizeFromTargetCharHeight(f, charSize)

        lineNum = 0
        Do While lineNum < words.Length
            ' Measures the whole buffer plus the candidate word. For multi-line text, X is the
            ' widest line and Y is the total height.
            ss = f.MeasureString(bufferLine & words(lineNum) & StringResolver.Lookup(1016144650))
            ss = ss * fontScale
            ' Stops as soon as adding the word would make the text taller than the box. Later
            ' words are dropped, and a box shorter than one line returns an empty string.
            If ss.Y > windowBox.Height Then Exit Do
            If ss.X <= windowBox.Width Then
                ' The first word of the result never gets a separator in front of it.
                If bufferLine.Length = 0 Then
                    bufferLine = words(lineNum)
                Else
                    If Not bufferFirstInLine Then bufferLine += StringResolver.Lookup(1016144650)
                    bufferLine += words(lineNum)
                End If
                bufferFirstInLine = False
            Else
                ' The word does not fit even at the start of a line. It is kept anyway and
                ' followed by a break, so one word can be wider than the box.
                If bufferFirstInLine Then ' This means the next word in the line didn't fit on the previous line or the current line
                    bufferLine = bufferLine & words(lineNum) & StringResolver.Lookup(1016160977)
                    bufferFirstInLine = True
                Else
                    bufferLine += StringResolver.Lookup(1016160977) 'I didn't fit so make a newline and then try more lines
                    ' After the break, the same word is measured again at the start of the new
                    ' line.
                    lineNum -= 1 'My loop will increase lineNum soon but I want to stay on lineNum to try again
                    bufferFirstInLine = True
                End If
            End If
            lineNum += 1
        Loop

        Return bufferLine
    End Function
    Private Shared Function FindFontSizeFromTargetCharHeight(ByVal f As SpriteFont, ByVal charSize As Single) As Single
        ' The scale is charSize divided by 60% of the measured height of a looked-up sample. A
        ' measured height of 20 gives 12 per unit, so charSize 24 returns 2.0.
        Dim r As Single = charSize / (f.MeasureString(StringResolver.Lookup(1016173425)).Y * 0.6!)
        ' Scales within 0.1 of 1 snap to exactly 1. For example, charSize 12.5 with the same font
        ' gives about 1.04, which becomes 1.
        If (Math.Abs(1 - r) < 0.1) Then r = 1 'Correction for scale of 1
        Return r
    End Function

    Public Sub DrawAlignedText(ByVal s As String, ByVal pos As Vector2, ByVal f As SpriteFont, ByVal charSize As Single, ByVal color As Color, ByVal drawAnchor As HorizontalAlign)
        ' BEGIN SpriteBatch DrawString - Preperation for SpriteBatch.Begin()
        Dim lastCull As CullMode = Me.Graphics.GraphicsDevice.RenderState.CullMode
        ' SpriteBatch.Begin changes render and sampler state, so every setting listed here is read
        ' beforehand and written back after End.
        Dim lastDepthBufferEnable As Boolean = Me.Graphics.GraphicsDevice.RenderState.DepthBufferEnable
        Dim lastAlphaBlendEnable As Boolean = Me.Graphics.GraphicsDevice.RenderState.AlphaBlendEnable
        Dim lastAlphaTestEnable As Boolean = Me.Graphics.GraphicsDevice.RenderState.AlphaTestEnable
        Dim lastBlendFunc As BlendFunction = Me.Graphics.GraphicsDevice.RenderState.AlphaBlendOperation
        Dim lastSourceBlend As Blend = Me.Graphics.GraphicsDevice.RenderState.SourceBlend
        Dim lastDestinationBlend As Blend = Me.Graphics.GraphicsDevice.RenderState.DestinationBlend
        Dim lastSeparateAlphaBlendEnabled As Boolean = Me.Graphics.GraphicsDevice.RenderState.SeparateAlphaBlendEnabled
        Dim lastAlphaFunction As CompareFunction = Me.Graphics.GraphicsDevice.RenderState.AlphaFunction
        Dim lastReferenceAlpha As Integer = Me.Graphics.GraphicsDevice.RenderState.ReferenceAlpha
        Dim lastAddressU As TextureAddressMode = Me.Graphics.GraphicsDevice.SamplerStates(0).AddressU
        Dim lastAddressV As TextureAddressMode = Me.Graphics.GraphicsDevice.SamplerStates(0).AddressV
        Dim lastMagFilter As TextureFilter = Me.Graphics.GraphicsDevice.SamplerStates(0).MagFilter
        Dim lastMinFilter As TextureFilter = Me.Graphics.GraphicsDevice.SamplerStates(0).MinFilter
        Dim lastMipFilter As TextureFilter = Me.Graphics.GraphicsDevice.SamplerStates(0).MipFilter
        Dim lastMipMapLevelOfDetailBias As Single = Me.Graphics.GraphicsDevice.SamplerStates(0).MipMapLevelOfDetailBias
        Dim lastMaxMipLevel As Integer = Me.Graphics.GraphicsDevice.SamplerStates(0).MaxMipLevel
        ' END SpriteBatch DrawString
        Me.textSpriteBatch.Begin()
        ' The offset is measured on the unscaled string and scaled afterwards. A width of 200 with
        ' Center and scale 0.5 gives an offset of -50; Left leaves it at zero.
        Dim fontScale As Single = FindFontSizeFromTargetCharHeight(f, charSize)
        Dim distanceFromPos As Vector2 = New Vector2(0, 0)
        Dim sSize As Vector2 = f.MeasureString(s)
        Select Case drawAnchor 'Based on the anchor draw the text using that part pos
            Case HorizontalAlign.Center
                distanceFromPos.X = sSize.X * -0.5!
            Case HorizontalAlign.Right
                distanceFromPos.X = -sSize.X
        End Select
        distanceFromPos *= fontScale
        ' The origin is zero, so pos always marks the top of the text; only the horizontal
        ' position depends on the anchor.
        Me.textSpriteBatch.DrawString(f, s, pos + distanceFromPos, color, 0.0F, New Vector2(0, 0), fontScale, SpriteEffects.None, 0.5F)
        Me.textSpriteBatch.End()
        ' BEGIN SpriteBatch DrawString - Repair from SpriteBatch.Begin()
        Me.Graphics.GraphicsDevice.RenderState.CullMode = lastCull
        ' Restores the saved values in the same order they were read, leaving the device as it was
        ' before this call.
        Me.Graphics.GraphicsDevice.RenderState.DepthBufferEnable = lastDepthBufferEnable
        Me.Graphics.GraphicsDevice.RenderState.AlphaBlendEnable = lastAlphaBlendEnable
        Me.Graphics.GraphicsDevice.RenderState.AlphaTestEnable = lastAlphaTestEnable
        Me.Graphics.GraphicsDevice.RenderState.AlphaBlendOperation = lastBlendFunc
        Me.Graphics.GraphicsDevice.RenderState.SourceBlend = lastSourceBlend
        Me.Graphics.GraphicsDevice.RenderState.DestinationBlend = lastDestinationBlend
        Me.Graphics.GraphicsDevice.RenderState.SeparateAlphaBlendEnabled = lastSeparateAlphaBlendEnabled
        Me.Graphics.GraphicsDevice.RenderState.AlphaFunction = lastAlphaFunction
        Me.Graphics.GraphicsDevice.RenderState.ReferenceAlpha = lastReferenceAlpha
        Me.Graphics.GraphicsDevice.SamplerStates(0).AddressU = lastAddressU
        Me.Graphics.GraphicsDevice.SamplerStates(0).AddressV = lastAddressV
        Me.Graphics.GraphicsDevice.SamplerStates(0).MagFilter = lastMagFilter
        Me.Graphics.GraphicsDevice.SamplerStates(0).MinFilter = lastMinFilter
        Me.Graphics.GraphicsDevice.SamplerStates(0).MipFilter = lastMipFilter
        Me.Graphics.GraphicsDevice.SamplerStates(0).MipMapLevelOfDetailBias = lastMipMapLevelOfDetailBias
        Me.Graphics.GraphicsDevice.SamplerStates(0).MaxMipLevel = lastMaxMipLevel
        ' END SpriteBatch DrawString - Repair from SpriteBatch.Begin()
    End Sub

    Public Sub DrawAlignedTextInRect(ByVal s As String, ByVal r As Rectangle, ByVal f As SpriteFont, ByVal charSize As Single, ByVal color As Color, ByVal justify As HorizontalAlign, ByVal vAlign As TextAlignment)
        ' Starts at the top-left corner. A vAlign other than Center or Bottom keeps the text at
        ' the top.
        Dim x As Vector2 = New Vector2(r.Left, r.Top)
        Dim size As Vector2 = f.MeasureString(s) * FindFontSizeFromTargetCharHeight(f, charSize)
        Select Case vAlign
            Case TextAlignment.Center
                ' Uses the scaled height, so the text block is vertically centred at the requested
                ' character size.
                x.Y = r.Top + r.Height * 0.5F - size.Y * 0.5F
            Case TextAlignment.Bottom
                x.Y = (r.Top + r.Height) - size.Y
        End Select
        Select Case justify
            Case HorizontalAlign.Center
                ' Moves the anchor to the rectangle's centre or right edge. DrawAlignedText then
                ' shifts the text left by its scaled width for the same justify. For r =
                ' (100,50,200,40) and a scaled size of (80,16) with Center/Center, the anchor is
                ' (200,62) and the text spans 160 to 240.
                x.X += r.Width * 0.5F
            Case HorizontalAlign.Right
                x.X += r.Width
        End Select
        Me.DrawAlignedText(s, x, f, charSize, color, justify)
    End Sub

    Public Sub DrawAlignedOutlinedText(ByVal s As String, ByVal pos As Vector2, ByVal f As SpriteFont, ByVal charSize As Single, ByVal color As Color, ByVal colorShadow As Color, ByVal drawAnchor As HorizontalAlign)
        ' BEGIN SpriteBatch DrawString - Preperation for SpriteBatch.Begin()
        Dim lastCull As CullMode = Me.Graphics.GraphicsDevice.RenderState.CullMode
        ' The same state save as in DrawAlignedText, since this method also calls
        ' SpriteBatch.Begin.
        Dim lastDepthBufferEnable As Boolean = Me.Graphics.GraphicsDevice.RenderState.DepthBufferEnable
        Dim lastAlphaBlendEnable As Boolean = Me.Graphics.GraphicsDevice.RenderState.AlphaBlendEnable
        Dim lastAlphaTestEnable As Boolean = Me.Graphics.GraphicsDevice.RenderState.AlphaTestEnable
        Dim lastBlendFunc As BlendFunction = Me.Graphics.GraphicsDevice.RenderState.AlphaBlendOperation
        Dim lastSourceBlend As Blend = Me.Graphics.GraphicsDevice.RenderState.SourceBlend
        Dim lastDestinationBlend As Blend = Me.Graphics.GraphicsDevice.RenderState.DestinationBlend
        Dim lastSeparateAlphaBlendEnabled As Boolean = Me.Graphics.GraphicsDevice.RenderState.SeparateAlphaBlendEnabled
        Dim lastAlphaFunction As CompareFunction = Me.Graphics.GraphicsDevice.RenderState.AlphaFunction
        Dim lastReferenceAlpha As Integer = Me.Graphics.GraphicsDevice.RenderState.ReferenceAlpha
        Dim lastAddressU As TextureAddressMode = Me.Graphics.GraphicsDevice.SamplerStates(0).AddressU
        Dim lastAddressV As TextureAddressMode = Me.Graphics.GraphicsDevice.SamplerStates(0).AddressV
        Dim lastMagFilter As TextureFilter = Me.Graphics.GraphicsDevice.SamplerStates(0).MagFilter
        Dim lastMinFilter As TextureFilter = Me.Graphics.GraphicsDevice.SamplerStates(0).MinFilter
        Dim lastMipFilter As TextureFilter = Me.Graphics.GraphicsDevice.SamplerStates(0).MipFilter
        Dim lastMipMapLevelOfDetailBias As Single = Me.Graphics.GraphicsDevice.SamplerStates(0).MipMapLevelOfDetailBias
        Dim lastMaxMipLevel As Integer = Me.Graphics.GraphicsDevice.SamplerStates(0).MaxMipLevel
        ' END SpriteBatch DrawString
        Me.textSpriteBatch.Begin()
        ' The alignment offset is computed exactly as in DrawAlignedText.
        Dim fontScale As Single = FindFontSizeFromTargetCharHeight(f, charSize)
        Dim distanceFromPos As Vector2 = New Vector2(0, 0)
        Dim sSize As Vector2 = f.MeasureString(s)
        Select Case drawAnchor
            Case HorizontalAlign.Center
                distanceFromPos.X = sSize.X * -0.5!
            Case HorizontalAlign.Right
                distanceFromPos.X = -sSize.X
        End Select
        distanceFromPos *= fontScale
        ' Four shadow copies offset by one unscaled pixel left, right, up and down form the
        ' outline. The default batch draws in call order, so the main text, drawn last, sits on
        ' top.
        Me.textSpriteBatch.DrawString(f, s, pos + distanceFromPos + New Vector2(-1, 0), colorShadow, 0.0F, New Vector2(0, 0), fontScale, SpriteEffects.None, 0.5F)
        Me.textSpriteBatch.DrawString(f, s, pos + distanceFromPos + New Vector2(1, 0), colorShadow, 0.0F, New Vector2(0, 0), fontScale, SpriteEffects.None, 0.5F)
        Me.textSpriteBatch.DrawString(f, s, pos + distanceFromPos + New Vector2(0, -1), colorShadow, 0.0F, New Vector2(0, 0), fontScale, SpriteEffects.None, 0.5F)
        Me.textSpriteBatch.DrawString(f, s, pos + distanceFromPos + New Vector2(0, 1), colorShadow, 0.0F, New Vector2(0, 0), fontScale, SpriteEffects.None, 0.5F)
        Me.textSpriteBatch.DrawString(f, s, pos + distanceFromPos, color, 0.0F, New Vector2(0, 0), fontScale, SpriteEffects.None, 0.5F)
        Me.textSpriteBatch.End()
        ' BEGIN SpriteBatch DrawString - Repair from SpriteBatch.Begin()
        Me.Graphics.GraphicsDevice.RenderState.CullMode = lastCull
        ' Restores the state saved before Begin.
        Me.Graphics.GraphicsDevice.RenderState.DepthBufferEnable = lastDepthBufferEnable
        Me.Graphics.GraphicsDevice.RenderState.AlphaBlendEnable = lastAlphaBlendEnable
        Me.Graphics.GraphicsDevice.RenderState.AlphaTestEnable = lastAlphaTestEnable
        Me.Graphics.GraphicsDevice.RenderState.AlphaBlendOperation = lastBlendFunc
        Me.Graphics.GraphicsDevice.RenderState.SourceBlend = lastSourceBlend
        Me.Graphics.GraphicsDevice.RenderState.DestinationBlend = lastDestinationBlend
        Me.Graphics.GraphicsDevice.RenderState.SeparateAlphaBlendEnabled = lastSeparateAlphaBlendEnabled
        Me.Graphics.GraphicsDevice.RenderState.AlphaFunction = lastAlphaFunction
        Me.Graphics.GraphicsDevice.RenderState.ReferenceAlpha = lastReferenceAlpha
        Me.Graphics.GraphicsDevice.SamplerStates(0).AddressU = lastAddressU
        Me.Graphics.GraphicsDevice.SamplerStates(0).AddressV = lastAddressV
        Me.Graphics.GraphicsDevice.SamplerStates(0).MagFilter = lastMagFilter
        Me.Graphics.GraphicsDevice.SamplerStates(0).MinFilter = lastMinFilter
        Me.Graphics.GraphicsDevice.SamplerStates(0).MipFilter = lastMipFilter
        Me.Graphics.GraphicsDevice.SamplerStates(0).MipMapLevelOfDetailBias = lastMipMapLevelOfDetailBias
        Me.Graphics.GraphicsDevice.SamplerStates(0).MaxMipLevel = lastMaxMipLevel
        ' END SpriteBatch DrawString - Repair from SpriteBatch.Begin()
    End Sub
    Public Sub DrawAlignedOutlinedTextInRect(ByVal s As String, ByVal r As Rectangle, ByVal f As SpriteFont, ByVal charSize As Single, ByVal color As Color, ByVal colorShadow As Color, ByVal justify As HorizontalAlign, ByVal vAlign As TextAlignment)
        ' Same placement as DrawAlignedTextInRect, ending in the outlined draw.
        Dim x As Vector2 = New Vector2(r.Left, r.Top)
        Dim size As Vector2 = f.MeasureString(s) * FindFontSizeFromTargetCharHeight(f, charSize)
        Select Case vAlign
            Case TextAlignment.Center
                x.Y = r.Top + r.Height * 0.5F - size.Y * 0.5F
            Case TextAlignment.Bottom
                x.Y = (r.Top + r.Height) - size.Y
        End Select
        Select Case justify
            Case HorizontalAlign.Center
                x.X += r.Width * 0.5F
            Case HorizontalAlign.Right
                x.X += r.Width
        End Select
        Me.DrawAlignedOutlinedText(s, x, f, charSize, color, colorShadow, justify)
    End Sub

    Public Sub DrawWorldLabel(ByVal pos As Vector3, ByVal camera As Camera2, ByVal width As Single, ByVal height As Single, ByVal color As Color, ByVal s As String)
        Dim elapsedTime As TimeSpan = drawGameTime.TotalGameTime
        ' Each billboard helper passes the draw time in seconds, along with its arguments, to
        ' billboardDrawer.
        Dim totalSeconds As Single = CSng(elapsedTime.TotalSeconds)
        Me.billboardDrawer.DrawColoredBillboard(pos, camera, width, height, color, totalSeconds, s)
    End Sub
    Public Sub DrawWorldTexture(ByVal pos As Vector3, ByVal camera As Camera2, ByVal t2d As Texture2D, ByVal str As String)
        Dim elapsedTime As TimeSpan = drawGameTime.TotalGameTime
        Dim totalSeconds As Single = CSng(elapsedTime.TotalSeconds)
        Me.billboardDrawer.DrawTextureBillboardSized(pos, camera, t2d, totalSeconds, str)
    End Sub
    Public Sub DrawWorldTextureScaled(ByVal pos As Vector3, ByVal camera As Camera2, ByVal texture As Texture2D, ByVal szWidth As Single, ByVal szHeight As Single, ByVal str As String)
        Dim elapsedTime As TimeSpan = drawGameTime.TotalGameTime
        Dim totalSeconds As Single = CSng(elapsedTime.TotalSeconds)
        Me.billboardDrawer.DrawScaledTextureBillboard(pos, camera, texture, szWidth, szHeight, totalSeconds, str)
    End Sub
    Public Sub DrawWorldTextureTransformed(ByVal pos As Vector3, ByVal camera As Camera2, ByVal texture As Texture2D, ByVal view As Matrix, ByVal projection As Matrix, ByVal size As Single, ByVal str As String)
        Dim elapsedTime As TimeSpan = drawGameTime.TotalGameTime
        Dim totalSeconds As Single = CSng(elapsedTime.TotalSeconds)
        Me.billboardDrawer.DrawTexturedBillboard(pos, camera, texture, view, projection, size, totalSeconds, str)
    End Sub
    Public Sub DrawWorldArrow(ByVal pos As Vector3, ByVal tDir As Vector3, ByVal th As Single, ByVal tw As Single, ByVal frameColor As Color, ByVal camera As Camera2)
        ' Writes directly into the model's own first effect, so the colour and disabled texture
        ' remain for later draws of RenderModels.
        DirectCast(Me.RenderModels.GetMeshes()(0).Effects(0), BasicEffect).DiffuseColor = frameColor.ToVector3()
        DirectCast(Me.RenderModels.GetMeshes()(0).Effects(0), BasicEffect).TextureEnabled = False
        ' Scales the model by tw on x and y and by th on z, orients it with
        ' DirectionMath.CreateRotation(tDir), then moves it to pos.
        Me.RenderModels.DrawMeshes(Matrix.CreateScale(tw, tw, th) * DirectionMath.CreateRotation(tDir) * Matrix.CreateTranslation(pos), camera)
    End Sub
    Public Sub DrawWorldArrowBetween(ByVal p1 As Vector3, ByVal p2 As Vector3, ByVal tw As Single, ByVal frameColor As Color, ByVal camera As Camera2)
        ' From p1 (0,0,0) to p2 (0,0,5), the direction is (0,0,1) and th is 5. When p1 equals p2,
        ' d is zero and Normalize produces NaN components.
        Dim d As Vector3 = p2 - p1
        DrawWorldArrow(p1, Vector3.Normalize(d), d.Length(), tw, frameColor, camera)
    End Sub
    Public Sub DrawWorldQuadPlain(ByVal pos As Vector3, ByVal s As Vector2, ByVal face As Vector3, ByVal clr As Color, ByVal camera As Camera2)
        ' Passing Nothing as the texture makes DrawQuad disable texturing.
        DrawWorldQuad(pos, s, face, Nothing, clr, camera)
    End Sub
    Public Sub DrawQuadWithMatrix(ByVal s As Vector2, ByVal face As Vector3, ByVal clr As Color, ByVal world As Matrix, ByVal camera As Camera2)
        ' The caller's matrix replaces the translation that DrawWorldQuad builds.
        DrawQuad(s, face, Nothing, clr, world, camera)
    End Sub
    Public Sub DrawWorldQuad(ByVal pos As Vector3, ByVal s As Vector2, ByVal face As Vector3, ByVal texture As Texture2D, ByVal clr As Color, ByVal camera As Camera2)
        DrawQuad(s, face, texture, clr, Matrix.CreateTranslation(pos), camera)
    End Sub
    Public Sub DrawQuad(ByVal s As Vector2, ByVal face As Vector3, ByVal texture As Texture2D, ByVal clr As Color, ByVal world As Matrix, ByVal camera As Camera2)
        renderModelsBasicEffect.DiffuseColor = clr.ToVector3()
        ' A non-null texture enables texturing. Otherwise texturing is turned off, but the last
        ' texture stays assigned on the shared effect.
        If Not (texture Is Nothing) Then
            renderModelsBasicEffect.TextureEnabled = True
            renderModelsBasicEffect.Texture = texture
        Else
            renderModelsBasicEffect.TextureEnabled = False
        End If
        ' The quad is turned by pi about Z, scaled by s on x and y, oriented towards face, then
        ' placed by world.
        renderModelsBasicEffect.World = Matrix.CreateRotationZ(MathHelper.Pi) * Matrix.CreateScale(s.X, s.Y, 1.0!) * DirectionMath.CreateRotation(face) * world
        renderModelsBasicEffect.Projection = camera.Projection()
        renderModelsBasicEffect.View = camera.View()
        ' Draws the model with the shared effect swapped onto every part; the model's own effects
        ' are restored afterwards.
        DrawModelWithEffect(Me.RenderModelsNotTextured.GetModel(), renderModelsBasicEffect)
    End Sub
    Public Sub DrawModelWithMatrices(ByVal model As Model, ByVal view As Matrix, ByVal projection As Matrix, ByVal world As Matrix)
        ' Every mesh receives the same world matrix.
        For Each m As ModelMesh In model.Meshes
            'This is where the mesh orientation is set
            For Each e As BasicEffect In m.Effects
                e.View = view
                e.Projection = projection
                e.World = world
            Next
            m.Draw()
        Next
    End Sub
    ''' <summary>
    ''' Despite its name, the parameter accepts any Effect and is applied to every mesh part.
    ''' </summary>
    Public Sub DrawModelWithEffect(ByVal model As Model, ByVal basicEffect As Effect)
        ' Get all basic effects for the parts of a mesh
        Dim savedEffects As List(Of Effect) = New List(Of Effect)()
        ' Each part's effect is recorded and swapped for the given one, then restored after that
        ' mesh draws, so the model keeps its own effects for other callers. savedEffects is cleared per
        ' mesh, so index i always matches part i.
        For Each m As ModelMesh In model.Meshes
            ' Records each part's own effect before the swap, indexed the same as MeshParts.
            For i As Integer = 0 To m.MeshParts.Count - 1
                savedEffects.Add(m.MeshParts(i).Effect)
                m.MeshParts(i).Effect = basicEffect
            Next
            m.Draw()
            ' Attach the effects back to the model mesh
            For i As Integer = 0 To m.MeshParts.Count - 1
                m.MeshParts(i).Effect = savedEffects(i)
            Next
            savedEffects.Clear()
        Next
    End Sub
    Public Shared Sub ConfigureAlphaBlend(ByVal g As GraphicsDevice)
        ' Applies the same alpha blend and alpha test settings as ConfigureRenderState, without
        ' touching culling, depth or samplers. It is Shared, so any device can be passed in.
        g.RenderState.AlphaBlendEnable = True
        g.RenderState.AlphaBlendOperation = BlendFunction.Add
        g.RenderState.SourceBlend = Blend.SourceAlpha
        g.RenderState.DestinationBlend = Blend.InverseSourceAlpha
        g.RenderState.SeparateAlphaBlendEnabled = False
        g.RenderState.AlphaTestEnable = True
        g.RenderState.AlphaFunction = CompareFunction.Greater
        g.RenderState.ReferenceAlpha = 0
    End Sub

    ''' <summary>
    ''' All four delegates take no arguments; handlers get timing from GetUpdateTime and GetDrawTime
    ''' and input from GetInput.
    ''' </summary>
    Public Delegate Sub ContentLoadingHandler()
    Public Delegate Sub ContentLoadedHandler()
    Public Delegate Sub UpdateHandler()
    Public Delegate Sub DrawHandler()
End Class
