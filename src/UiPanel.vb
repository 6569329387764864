' Ties a screen panel to a DebugDrawGame by subscribing to its update and draw events. Updates are
' passed on through the Updated event and OnUpdate. A draw paints a background texture or clear
' colour, renders the child widgets in order, draws any cursor slots, and then raises Drawn and
' calls OnDrawn. Initialization runs once: on the game's ContentLoaded event, or on the first draw
' when content had already loaded. The enabled flag gates updates, drawing and input forwarding.
Imports Microsoft.Xna.Framework
Imports Microsoft.Xna.Framework.Graphics

Public Class UiPanel
    Private _game As DebugDrawGame
    Public BackgroundTexture As Texture2D
    ''' <summary>
    ''' Starts False, so the panel neither updates, draws nor forwards input until SetEnabled(True).
    ''' </summary>
    Private _enabled As Boolean
    Public Event PointerDown As ModelCallbacks.DrawHandler
    Public Event PointerUp As ModelCallbacks.DrawHandler
    Public Event KeyPressed As ModelCallbacks.RenderStateHandler
    Public Event Updated As DebugDrawGame.UpdateHandler
    Public Event Drawing As DebugDrawGame.DrawHandler
    Public Event Drawn As DebugDrawGame.DrawHandler
    Public Event EnabledChanged As ModelCallbacks.SimpleCallback
    Public Event Initialized As InitializedHandler
    Private _initialized As Boolean
    ''' <summary>
    ''' Nothing skips clearing, so whatever is already on the back buffer stays.
    ''' </summary>
    Public ClearColor As Color? = Color.Black
    Public Children As New List(Of Widget)
    Public UpdatesEnabled As Boolean = True
    ''' <summary>
    ''' Four cursor slots, empty by default and drawn after the children.
    ''' </summary>
    Public Slots As Cursor() = New Cursor(3) {}

    Public Sub New(ByVal game As DebugDrawGame)
        _game = game
        ' Subscribes only while content is still loading. Otherwise HandleDrawing runs the
        ' initialization on the first draw.
        If Not _game.IsContentLoaded() Then
            AddHandler _game.ContentLoaded, AddressOf HandleContentLoaded
        End If
        AddHandler _game.Updating, AddressOf HandleUpdating
        AddHandler _game.Drawing, AddressOf HandleDrawing
    End Sub

    Protected Overrides Sub Finalize()
        RemoveHandler _game.Updating, AddressOf HandleUpdating
        RemoveHandler _game.Drawing, AddressOf HandleDrawing
    End Sub

    Private Sub HandleContentLoaded()
        ' Initialized is raised and OnInitialized runs before the flag is set, so both still see
        ' IsInitialized as False.
        RaiseEvent Initialized()
        OnInitialized()
        _initialized = True
    End Sub

    Protected Overridable Sub OnInitialized()
    End Sub

    Public Function IsInitialized() As Boolean
        Return _initialized
    End Function

    Private Sub HandleUpdating()
        If Not IsEnabled() OrElse Not UpdatesEnabled Then Return
        RaiseEvent Updated()
        OnUpdate()
    End Sub

    Protected Overridable Sub OnUpdate()
    End Sub

    Private Sub HandleDrawing()
        ' The flag check stops a second initialization. This step runs even while the panel is
        ' disabled.
        If Not _initialized AndAlso _game.IsContentLoaded() Then HandleContentLoaded()
        If Not IsEnabled() Then Return
        RaiseEvent Drawing()

        ' A background texture is stretched over the whole back buffer and takes precedence over
        ' ClearColor.
        If BackgroundTexture IsNot Nothing Then
            _game.ShapeBatch.Begin(SpriteBlendMode.AlphaBlend, SpriteSortMode.Immediate, SaveStateMode.SaveState)
            _game.ShapeBatch.Draw(BackgroundTexture, New Rectangle(0, 0, GetWidth(), GetHeight()), Color.White)
            _game.ShapeBatch.End()
        ElseIf ClearColor.HasValue Then
            _game.GraphicsDevice.Clear(ClearColor.Value)
        End If

        ' Children render in list order, then the cursors, then Drawn fires.
        For i As Integer = 0 To Children.Count - 1
            Children(i).Render(_game)
        Next
        For i As Integer = 0 To Slots.Length - 1
            If Slots(i) IsNot Nothing Then Slots(i).Draw(True)
        Next

        RaiseEvent Drawn()
        OnDrawn()
    End Sub

    Protected Overridable Sub OnDrawn()
    End Sub

    Public Sub SelectChild(ByVal child As Widget)
        For i As Integer = 0 To Children.Count - 1
            ' All children are deselected first, so at most one child of the list stays selected.
            ' The child passed in need not be in Children.
            Children(i)._isSelected = False
        Next
        child._isSelected = True
    End Sub

    Private Sub HandlePointerUp(ByVal game As DebugDrawGame, ByVal batch As BatchInfo, ByVal x As Integer, ByVal y As Integer)
        If Not UpdatesEnabled OrElse Not IsEnabled() Then Return
        RaiseEvent PointerUp(game, batch, x, y)
    End Sub

    Private Sub HandleKeyPressed(ByVal game As DebugDrawGame, ByVal shiftDown As Boolean, ByVal controlDown As Boolean, ByVal altDown As Boolean, ByVal keyCode As Integer, ByVal charCode As Integer)
        If Not UpdatesEnabled OrElse Not IsEnabled() Then Return
        RaiseEvent KeyPressed(game, shiftDown, controlDown, altDown, keyCode, charCode)
    End Sub

    Private Sub HandlePointerDown(ByVal game As DebugDrawGame, ByVal batch As BatchInfo, ByVal x As Integer, ByVal y As Integer)
        If Not UpdatesEnabled OrElse Not IsEnabled() Then Return
        RaiseEvent PointerDown(game, batch, x, y)
    End Sub

    Public Function GetHost() As DebugDrawGame
        Return _game
    End Function

    Public Function GetWidth() As Integer
        Return GetHost().GraphicsDevice.PresentationParameters.BackBufferWidth
    End Function

    Public Function GetHeight() As Integer
        Return GetHost().GraphicsDevice.PresentationParameters.BackBufferHeight
    End Function

    Public Function IsEnabled() As Boolean
        Return _enabled
    End Function

    Public Sub SetEnabled(ByVal value As Boolean)
        _enabled = value
        ' Raised on every call, even when the value does not change.
        RaiseEvent EnabledChanged()
    End Sub

    Public Delegate Sub InitializedHandler()
End Class
