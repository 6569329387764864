' A game class that shows a start panel first. On the first update after that panel has been
' drawn, it loads the scene with the audio manager and swaps the panel for the scene. Content
' loading applies the saved display mode, builds the scene and sets the update step. Helper
' functions map a resolution index to a screen size.
Imports Microsoft.Xna.Framework, Microsoft.Xna.Framework.Graphics

Public NotInheritable Class MainGame
    Inherits DebugDrawGame

    Private _startPanel As TexturedPanel
    Friend Scene As GameHost
    Private _started As Boolean
    Friend Audio As AudioManager
    Private Sub OnContentLoading()
        HighScoreManager._gameOptions.ApplyDisplayModeIndex()
        Scene = New GameHost(Me)

        ' A 25 ms step gives 40 updates per second when the game runs at a fixed step.
        TargetElapsedTime = New TimeSpan(0, 0, 0, 0, 25)
    End Sub
    Friend Input As SteamInitializer

    Private Sub OnUpdating()
        If (Audio IsNot Nothing AndAlso Audio.IsInitialized()) Then Audio.Update()

        ' _started makes the load happen only once.
        If (_startPanel.IsDrawn AndAlso _started = False) Then
            _started = True
            Scene.LoadGame(Audio)
            _startPanel.SetEnabled(False)
            Scene.SetEnabled(True)
        End If
    End Sub

    'ROUTINE
    Friend Function GetSupportedResolutions() As Point()
        Dim resw_ As New List(Of Point)

        Dim pres As GraphicsDeviceCreationParameters = ExceptionReporter.Game.GraphicsDevice.CreationParameters
        Dim cmodes As DisplayModeCollection = pres.Adapter.SupportedDisplayModes
        For Each mode_ As DisplayMode In cmodes
            Dim resolution_ As New Point(mode_.Width, mode_.Height)
            ' Display modes that differ only in format or refresh rate share a size, so each width
            ' and height pair is kept once, in first-seen order.
            If (resw_.Contains(resolution_) = False) Then resw_.Add(resolution_)
        Next

        Return resw_.ToArray
    End Function

    Friend Function GetResolution(ByVal index_ As Integer) As Point
        Dim current_ As Point
        Dim defaultmode As DisplayMode = GraphicsAdapter.DefaultAdapter.CurrentDisplayMode
        current_.X = defaultmode.Width
        current_.Y = GraphicsAdapter.DefaultAdapter.CurrentDisplayMode.Height

        If (index_ = -1) Then
            Return current_
        End If

        Dim resw_() As Point = GetSupportedResolutions()
        ' An index of -1, or one outside the list, falls back to the current desktop mode. For
        ' example, index 5 with four supported sizes returns the current size.
        If (index_ < -1 OrElse index_ >= resw_.Length) Then
            Return current_
        End If

        Return resw_(index_)
    End Function

    'INITIALIZATION
    Friend Sub New()
        MyBase.New()

        MyBase.AddContentLoading(New ContentLoadingHandler(AddressOf OnContentLoading))
        MyBase.AddUpdating(New UpdateHandler(AddressOf OnUpdating))

        _startPanel = New TexturedPanel(Me)
        _startPanel.SetEnabled(True)

        Input = New SteamInitializer
        Input.Initialize()
    End Sub
End Class
