' Part of the stand-in for the XNA Framework 3.1 (which does not run here): Game. Run opens the window, makes the
' graphics device, calls Initialize (which calls LoadContent) and then runs fixed steps of TargetElapsedTime
' (Update, then Draw, then the frame is shown), pumping window events and sleeping until the next step is due,
' until Exit is called or the window is closed.
Imports Microsoft.Xna.Framework.Graphics

Namespace Microsoft.Xna.Framework

    Public Class Game
        Private ReadOnly _services As GameServiceContainer
        Private ReadOnly _content As Global.Microsoft.Xna.Framework.Content.ContentManager
        Private ReadOnly _window As GameWindow
        Private _exitRequested As Boolean

        Public Sub New()
            _services = New GameServiceContainer()
            _content = New Global.Microsoft.Xna.Framework.Content.ContentManager(_services)
            _window = New GameWindow()
        End Sub

        Public ReadOnly Property Services As GameServiceContainer
            Get
                Return _services
            End Get
        End Property

        Public ReadOnly Property Content As Global.Microsoft.Xna.Framework.Content.ContentManager
            Get
                Return _content
            End Get
        End Property

        Public ReadOnly Property Window As GameWindow
            Get
                Return _window
            End Get
        End Property

        ''' <summary>The device of the registered IGraphicsDeviceService (Nothing before Run).</summary>
        Public ReadOnly Property GraphicsDevice As GraphicsDevice
            Get
                Dim service As IGraphicsDeviceService = TryCast(_services.GetService(GetType(IGraphicsDeviceService)), IGraphicsDeviceService)
                If service Is Nothing Then Return Nothing
                Return service.GraphicsDevice
            End Get
        End Property

        ''' <summary>The fixed step (1/60 s unless set).</summary>
        Public Property TargetElapsedTime As TimeSpan = TimeSpan.FromTicks(166667)

        Public Sub Run()
            Dim manager As GraphicsDeviceManager = TryCast(_services.GetService(GetType(IGraphicsDeviceService)), GraphicsDeviceManager)
            If manager Is Nothing Then Throw New InvalidOperationException("No GraphicsDeviceManager was made for this game.")
            _exitRequested = False
            _window.Open(manager.PreferredBackBufferWidth, manager.PreferredBackBufferHeight)
            Try
                manager.CreateDevice()
                Initialize()
                RunSteps()
            Finally
                _window.Close()
            End Try
        End Sub

        ''' <summary>Ends Run after the current step.</summary>
        Public Sub [Exit]()
            _exitRequested = True
        End Sub

        Private Function KeepRunning() As Boolean
            Return Not _exitRequested AndAlso _window.IsOpen
        End Function

        Private Sub RunSteps()
            Dim clock As Stopwatch = Stopwatch.StartNew()
            Dim totalGameTime As TimeSpan = TimeSpan.Zero
            Dim lastRealTime As TimeSpan = TimeSpan.Zero
            Dim nextStep As TimeSpan = clock.Elapsed
            Do While KeepRunning()
                System.Windows.Forms.Application.DoEvents()
                If Not KeepRunning() Then Exit Do
                Dim now As TimeSpan = clock.Elapsed
                If now < nextStep Then
                    Dim waitMs As Integer = CInt(Math.Ceiling((nextStep - now).TotalMilliseconds))
                    System.Threading.Thread.Sleep(Math.Max(1, Math.Min(waitMs, 10)))
                    Continue Do
                End If
                Dim stepTime As TimeSpan = TargetElapsedTime
                If stepTime <= TimeSpan.Zero Then stepTime = TimeSpan.FromTicks(166667)
                totalGameTime += stepTime
                Dim time As New GameTime(now, now - lastRealTime, totalGameTime, stepTime)
                lastRealTime = now
                Update(time)
                If Not KeepRunning() Then Exit Do
                Draw(time)
                Dim device As GraphicsDevice = GraphicsDevice
                If device IsNot Nothing Then _window.ShowFrame(device.BackBuffer)
                nextStep += stepTime
                ' After a long stall, start counting again from now instead of running many steps at once.
                If clock.Elapsed - nextStep > TimeSpan.FromTicks(stepTime.Ticks * 5) Then nextStep = clock.Elapsed
            Loop
        End Sub

        Protected Overridable Sub Initialize()
            LoadContent()
        End Sub

        Protected Overridable Sub LoadContent()
        End Sub

        Protected Overridable Sub Update(gameTime As GameTime)
        End Sub

        Protected Overridable Sub Draw(gameTime As GameTime)
        End Sub
    End Class

End Namespace
