Imports Microsoft.Xna.Framework
Imports Microsoft.Xna.Framework.Graphics

''' <summary>
''' The in-game screen: it owns the World, the menu and HUD art, one DrawContext per player, the
''' hint callout and the post-processing. Nothing is loaded until LoadGame, which MainGame calls
''' once the loading panel has drawn, and the panel is enabled only after that, so OnUpdate and
''' OnDrawn always find it loaded.
''' </summary>
Friend NotInheritable Class GameHost
    Inherits UiPanel

    ' The XACT project files. The XACT stand-in needs none of them.
    Private Const AudioSettingsFile As String = "Content\Audio\Audio.xgs"
    Private Const WaveBankFile As String = "Content\Audio\Wave Bank.xwb"
    Private Const SoundBankFile As String = "Content\Audio\Sound Bank.xsb"

    Friend DestroyMarker As Texture2D
    Friend GoToMarker As Texture2D
    Friend CloseRangeMarker As Texture2D
    Friend StealEnergyMarker As Texture2D
    Friend MenuFont As SpriteFont
    ''' <summary>
    ''' The character height, in pixels, of menu entries: 0.6 of the menu font's 16-pixel line height, the height at
    ''' which DebugDrawGame draws the font at its own size, so that an entry fits the row SceneController moves down by
    ''' (the font's line height and a tenth).
    ''' </summary>
    Friend MenuFontSize As Single = 9.6F
    Friend HeadingFont As SpriteFont
    Friend BackgroundImage As Texture2D
    Friend HelpImage As Texture2D
    Friend Map As World
    Friend Controllers As New List(Of DrawContext)
    Private _callout As Callout
    Private _postProcessor As PostProcessor
    Private _bloom As BlurRenderer

    Friend Sub New(ByVal game As MainGame)
        MyBase.New(game)
    End Sub

    Friend Function GetGame() As MainGame
        Return DirectCast(GetHost(), MainGame)
    End Function

    ''' <summary>
    ''' The heavy loading, run once. The audio comes first because entities play sounds as they are
    ''' created, the fonts before the DrawContexts because each one's menu pages read them when they
    ''' are built, and the entity kinds before the hints, which register with their kinds. audio is
    ''' MainGame.Audio, which nothing else assigns.
    ''' </summary>
    Friend Sub LoadGame(ByRef audio As AudioManager)
        audio = New AudioManager()
        audio.Initialize(AudioSettingsFile, WaveBankFile, SoundBankFile)

        Dim assets As Microsoft.Xna.Framework.Content.ContentManager = GetGame().Content
        MenuFont = assets.Load(Of SpriteFont)("Fonts\Menu")
        HeadingFont = assets.Load(Of SpriteFont)("Fonts\Heading")
        BackgroundImage = assets.Load(Of Texture2D)("Textures\MenuBackground")
        HelpImage = assets.Load(Of Texture2D)("Textures\Instructions")
        DestroyMarker = assets.Load(Of Texture2D)("Textures\Markers\Destroy")
        GoToMarker = assets.Load(Of Texture2D)("Textures\Markers\GoTo")
        CloseRangeMarker = assets.Load(Of Texture2D)("Textures\Markers\CloseRange")
        StealEnergyMarker = assets.Load(Of Texture2D)("Textures\Markers\StealEnergy")
        _callout = New Callout(assets.Load(Of Texture2D)("Textures\Callout\Background"), assets.Load(Of Texture2D)("Textures\Callout\Edge"), assets.Load(Of Texture2D)("Textures\Callout\Corner"), MenuFont)

        ' The World loads the entity kinds first: its opening scene already builds star systems.
        Map = New World(GetGame())
        ' The post-processing targets are half the back buffer, as the World's distortion target is.
        _postProcessor = New PostProcessor(GetGame(), 0.5F)
        _bloom = New BlurRenderer(GetGame(), _postProcessor)
        SpawnData.Catalog = New AbilityController(Me, _callout)
        SpawnData.Catalog.LoadAbilities()

        ' One player, on the keyboard and mouse (and the first game pad).
        Controllers.Add(New DrawContext(Me, 0))
    End Sub

    ''' <summary>
    ''' While a player's menu is open only that menu runs, and the World stands still. Otherwise each
    ''' player's controls run and then the World advances one step. The back key leaves play for the
    ''' menu; the end of the session opens the results, with the score to be saved.
    ''' </summary>
    Protected Overrides Sub OnUpdate()
        For Each context As DrawContext In Controllers
            If context.GetSceneController().GetMode() <> SceneController.Mode.Closed Then
                context.GetSceneController().Update()
                Return
            End If
        Next

        For Each context As DrawContext In Controllers
            If context.IsBackPressed() Then
                context.GetSceneController().SetMode(SceneController.Mode.Root)
                Return
            End If
            context.UpdateControls()
        Next
        Map.Advance()
        AnnounceAchievements()

        If Map.Session.IsEnded() Then
            For Each context As DrawContext In Controllers
                ' The game's figures go into the personal best (the file's best entry) before
                ' Results shows the game against it.
                HighScoreManager.StorePlayerBest(context.GetEntry())
                context.GetSceneController()._saveScore = True
                context.GetSceneController().SetMode(SceneController.Mode.Results)
            Next
        End If
    End Sub

    ''' <summary>
    ''' Each achievement that a player's record earned in this step is shown once, by its name, in
    ''' the combat text; the record's list of recent achievements is then emptied.
    ''' </summary>
    Private Sub AnnounceAchievements()
        For Each context As DrawContext In Controllers
            For Each earned As LevelRef In context.GetEntry().RecentAchievements
                Map.Session.ShowText(earned.GetLevel().GetName(), Color.White)
            Next
            context.GetEntry().RecentAchievements.Clear()
        Next
    End Sub

    ''' <summary>
    ''' Each player's view: the World seen from that player's camera and post-processed, the
    ''' session's overlay, the HUD while in play, and the menu on top.
    ''' </summary>
    Protected Overrides Sub OnDrawn()
        For Each context As DrawContext In Controllers
            Dim camera As FreeCamera = context.UpdateCamera()
            camera.ApplyViewport()
            ' Sounds are heard from the camera, as the attract camera (Pursuer2) places the listener.
            Map.Listener.Position = camera.Position2
            Map.Draw(camera)
            DrawPostProcessing(camera)
            Map.Session.LoadContent(context)
            DrawCombatText()
            If context.GetSceneController().GetMode() = SceneController.Mode.Closed Then DrawHud(camera)
            context.GetSceneController().Draw()
        Next
    End Sub

    ''' <summary>
    ''' The 3D scene just drawn, before anything 2D goes over it: the back buffer is resolved as the
    ''' source of the World's distortion, which draws it again bent by this frame's vortex ripples,
    ''' and then the bloom resolves that and adds its blurred bright parts. Both passes end on the
    ''' whole back buffer, so the view's viewport is set again for the overlay.
    ''' </summary>
    Private Sub DrawPostProcessing(ByVal camera As Camera2)
        Map.Distortion.SetSourceTexture(_postProcessor.ResolveBackBuffer())
        Map.Distortion.Draw(GetGame().GetDrawTime())
        _bloom.ApplyBlur()
        camera.ApplyViewport()
    End Sub

    ''' <summary>
    ''' The hint callout and the unit-command markers. The markers are screen positions of this
    ''' frame, so they are cleared and offered again for every object on each draw; the callout
    ''' follows its target the same way.
    ''' </summary>
    Private Sub DrawHud(ByVal camera As Camera2)
        Dim area As Rectangle = camera.ViewportRectangle()
        SpawnData.Catalog.ClearPointCommands()
        For Each target As SpaceObject In Map.Entities.GetAll()
            SpawnData.Catalog.TryCastOnTarget(Map.GetFrameCount(), area, camera, target)
        Next
        SpawnData.Catalog.DrawPointCommands()

        GetGame().ShapeBatch.Begin()
        SpawnData.Catalog.DrawCastCursor(area, camera, GetGame().ShapeBatch)
        GetGame().ShapeBatch.End()
    End Sub

    ''' <summary>
    ''' The message at the head of the World's combat text (the scene's ShowText), in its colour,
    ''' centred a third of the way down the view, over the scene's overlay.
    ''' </summary>
    Private Sub DrawCombatText()
        If Map.CombatText.GetCount() = 0 Then Return
        Dim entry As TextQueue.TextEntry = Map.CombatText(0)
        Dim area As Rectangle = GetGame().GetViewportBounds()
        GetGame().DrawAlignedOutlinedText(entry.Text, New Vector2(area.Left + area.Width \ 2, area.Top + area.Height \ 3), MenuFont, MenuFontSize, entry.Color, Color.Black, HorizontalAlign.Center)
    End Sub

    ''' <summary>
    ''' Darkens a column down the middle of the title-safe area, behind the centred menu entries.
    ''' </summary>
    Friend Sub DrawMenuBackground()
        Dim area As Rectangle = GetGame().GetViewportBounds()
        GetGame().FillRectangle(New Rectangle(area.Left + area.Width \ 4, area.Top, area.Width \ 2, area.Height), New Color(CByte(0), CByte(0), CByte(0), CByte(128)))
    End Sub
End Class
