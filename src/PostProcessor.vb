' Owns a sprite batch, a full-size copy of the back buffer and two smaller render targets, used to
' draw textures through optional pixel shaders. A typical pass resolves the back buffer into a
' texture and draws it into a slot with DrawToTarget. A result is finally drawn back with
' DrawToBackBuffer. Both draws go through DrawTexture, which stretches the source to the target's
' size.
Imports Microsoft.Xna.Framework
Imports Microsoft.Xna.Framework.Graphics
Friend NotInheritable Class PostProcessor
    Implements System.IDisposable
    Private gameMain As DebugDrawGame
    Private sprites As SpriteBatch
    Private backbuffer As ResolveTexture2D
    Private renderTargetings As RenderTarget2D()
    Public Sub New(ByVal inGame As DebugDrawGame, ByVal downscaling As Single)
        gameMain = inGame
        If inGame Is Nothing Then
            Throw New System.ArgumentNullException("inGame")
        End If
        sprites = (New SpriteBatch(inGame.GraphicsDevice))
        Dim pres As PresentationParameters = inGame.GraphicsDevice.PresentationParameters
        Dim renderWidth As Integer = pres.BackBufferWidth
        Dim renderHeight As Integer = pres.BackBufferHeight
        Dim format As SurfaceFormat = pres.BackBufferFormat
        backbuffer = (New ResolveTexture2D(inGame.GraphicsDevice, renderWidth, renderHeight, 1, format))
        ' Fix truncates: a width of 1366 with downscaling 0.25 gives 341.5, which becomes 341.
        renderWidth = CInt(Fix(renderWidth * downscaling))
        renderHeight = CInt(Fix(renderHeight * downscaling))
        ' Two targets, one per RenderTargetSlot value (Low = 0, High = 1), which GetTarget and
        ' DrawToTarget use as the array index.
        renderTargetings = New RenderTarget2D(1) {}
        For n As Integer = 0 To renderTargetings.Length - 1
            renderTargetings(n) = (New RenderTarget2D(inGame.GraphicsDevice, renderWidth, renderHeight, 1, format))
        Next
    End Sub
    ''' <summary>
    ''' In the shown code, Dispose is the only caller of ReleaseResources.
    ''' </summary>
    Public Sub Dispose() Implements System.IDisposable.Dispose
        ReleaseResources()
        sprites.Dispose()
        System.GC.SuppressFinalize(Me)
    End Sub
    Protected Sub ReleaseResources()
        backbuffer.Dispose()
        For i As Integer = 0 To renderTargetings.Length - 1
            renderTargetings(i).Dispose()
        Next
    End Sub
    Public Function ResolveBackBuffer() As Texture2D
        ' The same texture is returned on every call, so a later call overwrites what an earlier
        ' caller holds.
        gameMain.GraphicsDevice.ResolveBackBuffer(backbuffer)
        Return backbuffer
    End Function
    Public Function GetRenderTarget() As RenderTarget
        Return gameMain.GraphicsDevice.GetRenderTarget(0)
    End Function
    Public Sub SetRenderTarget(ByVal ret As RenderTarget)
        ' A target that is not a RenderTarget2D, or is Nothing, is passed on as Nothing, which
        ' binds the back buffer again.
        gameMain.GraphicsDevice.SetRenderTarget(0, TryCast(ret, RenderTarget2D))
    End Sub
    Public Sub ResetRenderTarget()
        gameMain.GraphicsDevice.SetRenderTarget(0, Nothing)
    End Sub
    Public Function GetTarget(ByVal targeting As RenderTargetSlot) As RenderTarget2D
        Return renderTargetings(targeting)
    End Function
    Public Sub DrawToTarget(ByVal srcTexture As Texture2D, ByVal targeting As RenderTargetSlot, ByVal pixelShader As Effect)
        Dim ret As RenderTarget2D = renderTargetings(targeting)
        gameMain.GraphicsDevice.SetRenderTarget(0, ret)
        DrawTexture(srcTexture, ret.Width, ret.Height, pixelShader)
    End Sub
    Public Sub DrawToBackBuffer(ByVal srcTexture As Texture2D, ByVal pixelShader As Effect)
        ResetRenderTarget()
        DrawTexture(srcTexture, gameMain.GraphicsDevice.Viewport.Width, gameMain.GraphicsDevice.Viewport.Height, pixelShader)
    End Sub
    Public Sub DrawTexture(ByVal srcTexture As Texture2D, ByVal renderWidth As Integer, ByVal renderHeight As Integer, ByVal pixelShader As Effect)
        ' Blend mode None overwrites the destination. Deferred defers the actual draw to End, and
        ' SaveStateMode None leaves device state as the shader pass set it.
        sprites.Begin(SpriteBlendMode.None, SpriteSortMode.Deferred, SaveStateMode.None)
        ' The shader pass must begin before sprites.End, because the deferred batch reaches the
        ' device only there; ending the pass afterwards keeps it active for that draw. Only pass 0
        ' is applied.
        If pixelShader IsNot Nothing Then
            pixelShader.Begin()
            pixelShader.CurrentTechnique.Passes(0).Begin()
        End If
        sprites.Draw(srcTexture, New Rectangle(0, 0, renderWidth, renderHeight), Microsoft.Xna.Framework.Graphics.Color.White)
        sprites.[End]()
        If pixelShader IsNot Nothing Then
            pixelShader.CurrentTechnique.Passes(0).[End]()
            pixelShader.[End]()
        End If
    End Sub

    Public Enum RenderTargetSlot As Byte
        Low = 0
        High = 1
    End Enum
End Class
