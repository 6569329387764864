' Part of the stand-in for the XNA Framework 3.1 (which does not run here): GraphicsDeviceManager. It makes the
' GraphicsDevice when the game runs (back buffer = the preferred size) and serves it as IGraphicsDeviceService.
Imports Microsoft.Xna.Framework.Graphics

Namespace Microsoft.Xna.Framework

    Public Class GraphicsDeviceManager
        Implements IGraphicsDeviceService

        Private ReadOnly _game As Game
        Private _device As GraphicsDevice
        Private _isFullScreen As Boolean

        Public Sub New(game As Game)
            If game Is Nothing Then Throw New ArgumentNullException("game")
            _game = game
            game.Services.AddService(GetType(IGraphicsDeviceService), Me)
        End Sub

        Public Property PreferredBackBufferWidth As Integer = 800
        Public Property PreferredBackBufferHeight As Integer = 600

        Public ReadOnly Property GraphicsDevice As GraphicsDevice Implements IGraphicsDeviceService.GraphicsDevice
            Get
                Return _device
            End Get
        End Property

        ''' <summary>Called by Game.Run before Initialize.</summary>
        Friend Sub CreateDevice()
            _device = New GraphicsDevice(GraphicsAdapter.DefaultAdapter, PreferredBackBufferWidth, PreferredBackBufferHeight)
        End Sub

        ''' <summary>Resizes the back buffer and the window's client area to the preferred size.</summary>
        Public Sub ApplyChanges()
            If _device IsNot Nothing Then _device.ResizeBackBuffer(PreferredBackBufferWidth, PreferredBackBufferHeight)
            _game.Window.SetClientSize(PreferredBackBufferWidth, PreferredBackBufferHeight)
        End Sub

        Public ReadOnly Property IsFullScreen As Boolean
            Get
                Return _isFullScreen
            End Get
        End Property

        ''' <summary>Flips the full-screen flag; the open window then covers the screen, or is a bordered window again.</summary>
        Public Sub ToggleFullScreen()
            _isFullScreen = Not _isFullScreen
            _game.Window.SetFullScreen(_isFullScreen)
        End Sub
    End Class

End Namespace
