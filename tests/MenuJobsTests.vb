Imports System.ComponentModel
Imports Coniclysm.IO
Imports Microsoft.Xna.Framework
Imports Microsoft.Xna.Framework.Input
Imports Xunit

''' <summary>
''' The jobs of the main menu and of the end of a game, from the program's start: the pages, the options, the
''' achievements, the target view, Results and the local high-score file, and the website entry.
''' </summary>
Public Class MenuJobsTests

    Private Shared Function Player(game As MainGame) As DrawContext
        Return game.Scene.Controllers(0)
    End Function

    Private Shared Function ModeOf(game As MainGame) As SceneController.Mode
        Return Player(game).GetSceneController().GetMode()
    End Function

    Private Shared Function AtRoot(game As MainGame) As Boolean
        Return ModeOf(game) = SceneController.Mode.Root
    End Function

    Private Shared Function OptionsFile() As String
        Return IO.Path.Combine(HighScoreManager.GetSaveFolder(), "options.dat")
    End Function

    Private Shared Function ScoreFile() As String
        Return IO.Path.Combine(HighScoreManager.GetSaveFolder(), StringResolver.Lookup(1016160496))
    End Function

    ''' <summary>Types a one-letter name and starts the first variant of a new game from the root menu.</summary>
    Private Shared Function StartNamedGame(run As GameRun) As GameRun
        Return run.WaitFor(AddressOf AtRoot).Tap(Keys.Enter) _
                  .WaitFor(Function(g) ModeOf(g) = SceneController.Mode.EnterName).Tap(Keys.Z, Keys.Enter) _
                  .WaitFor(Function(g) ModeOf(g) = SceneController.Mode.NewGame).Tap(Keys.Enter) _
                  .WaitFor(Function(g) ModeOf(g) = SceneController.Mode.Closed AndAlso Player(g).GetShip() IsNot Nothing)
    End Function

    <Fact>
    Public Sub InstructionsAndControlsPagesOpenFromTheMenuAndLeaveToItAndQuitEnds()
        Dim run As New GameRun()
        run.WaitFor(AddressOf AtRoot).Tap(Keys.Down, Keys.Enter) _
           .WaitFor(Function(g) ModeOf(g) = SceneController.Mode.Instructions).Tap(Keys.Escape) _
           .WaitFor(AddressOf AtRoot).Tap(Keys.Up, Keys.Up, Keys.Enter) _
           .WaitFor(Function(g) ModeOf(g) = SceneController.Mode.Controls).Tap(Keys.Enter) _
           .WaitFor(AddressOf AtRoot).Tap(Keys.Up, Keys.Enter)
        run.Run()
    End Sub

    ''' <summary>
    ''' COptions.Save makes the file's XML declaration from two hidden strings, and their placeholder tokens are no XML
    ''' version: the back row's Save throws, which ends the game, after opening options.dat with FileMode.Create has
    ''' emptied it (see the README).
    ''' </summary>
    <Fact>
    Public Sub OptionsChangedInTheMenuAndLeftByTheBackRowFailToSaveOnThePlaceholderDeclaration()
        Dim before As COptions = HighScoreManager._gameOptions
        SaveFolder.Prepare()
        IO.File.WriteAllText(OptionsFile(), "")
        HighScoreManager._gameOptions = New COptions()
        Try
            Dim run As New GameRun()
            run.WaitFor(AddressOf AtRoot).Tap(Keys.Down, Keys.Down, Keys.Down, Keys.Down, Keys.Down, Keys.Enter) _
               .WaitFor(Function(g) ModeOf(g) = SceneController.Mode.Options) _
               .Tap(Keys.Enter, Keys.Down, Keys.Right, Keys.Down, Keys.Enter, Keys.Down, Keys.Enter, Keys.Down, Keys.Right) _
               .Act(Sub(g)
                        Assert.False(HighScoreManager._gameOptions.tutorials)
                        Assert.Equal(6.0F, Player(g).GetFieldOfView())
                        Assert.True(Player(g).GetAutosave())
                        Assert.False(HighScoreManager._gameOptions.music)
                        Assert.Equal(0, HighScoreManager._gameOptions.DisplayModeIndex)
                    End Sub) _
               .Tap(Keys.Down, Keys.Enter)
            Assert.Throws(Of ArgumentException)(Sub() run.Run())
            Assert.Equal(0L, New IO.FileInfo(OptionsFile()).Length)
        Finally
            ' The stream that Save opened is never closed; its finalizer closes it.
            GC.Collect()
            GC.WaitForPendingFinalizers()
            IO.File.WriteAllText(OptionsFile(), "")
            HighScoreManager._gameOptions = before
        End Try
    End Sub

    ''' <summary>
    ''' An options file as COptions.Save would write it (its text made by the same DataSerializer, in a document made in
    ''' memory) is read back by the COptions of the next start, and the start applies it.
    ''' </summary>
    <Fact>
    Public Sub OptionsInTheFileAreReadBackAtTheNextStartAndApplied()
        Try
            Dim run As New GameRun()
            run.WaitFor(AddressOf AtRoot).Act(
                Sub(g)
                    Dim chosen As New COptions()
                    chosen.tutorials = False
                    chosen.fieldOfView = 8.0F
                    chosen.autosave = True
                    chosen.music = False
                    chosen.DisplayModeIndex = 0
                    Dim config As New XmlConfig(XmlConfig.XmlSourceMode.Memory, "<" & New ObjectHolder(chosen).ToString() & "/>")
                    Call New DataSerializer().Write(chosen, config)
                    IO.File.WriteAllText(OptionsFile(), config.ToString())
                    g.Exit()
                End Sub)
            run.Run()

            ' What HighScoreManager does when the next start first reaches it.
            HighScoreManager._gameOptions = New COptions()
            Dim again As New GameRun()
            again.WaitFor(AddressOf AtRoot).Act(
                Sub(g)
                    Assert.False(HighScoreManager._gameOptions.music)
                    Assert.Equal(g.GetResolution(0), New Point(g.Graphics.PreferredBackBufferWidth, g.Graphics.PreferredBackBufferHeight))
                    Assert.Equal(8.0F, Player(g).GetFieldOfView())
                    Assert.True(Player(g).GetAutosave())
                    Assert.False(g.Graphics.IsFullScreen)
                    HighScoreManager._gameOptions.DisplayModeIndex = -1
                    HighScoreManager._gameOptions.ApplyDisplayModeIndex()
                    HighScoreManager._gameOptions.ApplyDisplayModeIndex()
                    Assert.True(g.Graphics.IsFullScreen)
                    g.Scene.Map.StartGame(True)
                    Assert.False(SpawnData.Catalog.HasUnitCommand(SpawnData.SpawnKind05), "no hint with tutorials off")
                    g.Exit()
                End Sub)
            again.Run()
        Finally
            IO.File.WriteAllText(OptionsFile(), "")
            HighScoreManager._gameOptions = New COptions()
        End Try
    End Sub

    ''' <summary>
    ''' Dying at once meets an achievement's rules (the game over within its first seconds); the step's end shows its
    ''' name in the combat text. The list page offers every achievement and its last row goes back.
    ''' </summary>
    <Fact>
    Public Sub AnAchievementEarnedInPlayIsShownAndTheListPageLeadsBack()
        Dim run As New GameRun()
        run.WaitFor(AddressOf AtRoot).Tap(Keys.Down, Keys.Down, Keys.Down, Keys.Down, Keys.Enter) _
           .WaitFor(Function(g) ModeOf(g) = SceneController.Mode.HighScoreScreen).Tap(Keys.Up, Keys.Enter)
        StartNamedGame(run) _
           .Act(Sub(g) Player(g).GetShip().Die()) _
           .WaitFor(Function(g) ModeOf(g) = SceneController.Mode.Results) _
           .Act(Sub(g)
                    Dim entry As Coniclysm.HighScores.CEntryData = Player(g).GetEntry()
                    Assert.NotEmpty(entry.Achievements)
                    Assert.Empty(entry.RecentAchievements)
                    Dim shown As New List(Of String)
                    For i As Integer = 0 To g.Scene.Map.CombatText.GetCount() - 1
                        shown.Add(g.Scene.Map.CombatText(i).Text)
                    Next
                    For Each earned As LevelRef In entry.Achievements
                        Assert.Contains(earned.GetLevel().GetName(), shown)
                    Next
                    g.Exit()
                End Sub)
        run.Run()
    End Sub

    ''' <summary>
    ''' The target view's camera circles the chosen target (here the first star system) at the distance FindTarget
    ''' sets for it, and goes on circling.
    ''' </summary>
    <Fact>
    Public Sub TheTargetViewCameraOrbitsTheChosenTarget()
        Dim first As Vector3
        Dim system As StarSystem = Nothing
        Dim run As New GameRun()
        run.WaitFor(AddressOf AtRoot).Tap(Keys.Down, Keys.Down, Keys.Enter) _
           .WaitFor(Function(g) ModeOf(g) = SceneController.Mode.StartScreen).Tap(Keys.Down, Keys.Down, Keys.Down) _
           .Act(Sub(g)
                    Dim systems = g.Scene.Map.StarSystems
                    For area As Integer = systems.GetFirstIndex() To systems.GetLastIndex()
                        If system Is Nothing Then system = systems.GetAt(area)
                    Next
                    first = Player(g).UpdateCamera().Position2
                    Assert.Equal(system.GetAverageSize() * 2.5, Vector3.Distance(first, system.GetPosition()), system.GetAverageSize() * 0.001)
                End Sub) _
           .Wait(20) _
           .Act(Sub(g)
                    Dim later As Vector3 = Player(g).UpdateCamera().Position2
                    Assert.NotEqual(first, later)
                    Assert.Equal(system.GetAverageSize() * 2.5, Vector3.Distance(later, system.GetPosition()), system.GetAverageSize() * 0.001)
                End Sub) _
           .Tap(Keys.Escape).WaitFor(AddressOf AtRoot).Act(Sub(g) g.Exit())
        run.Run()
    End Sub

    ''' <summary>
    ''' Game over opens Results with the score to save; confirming its summary adds the score to the local table and
    ''' writes the file, which the next start's LoadScores reads back with the personal best and its achievements.
    ''' </summary>
    <Fact>
    Public Sub AScoreSavedFromResultsIsInTheTableAfterLoadScores()
        SaveFolder.Prepare()
        IO.File.Delete(ScoreFile())
        HighScoreManager.LoadScores()
        Dim score As Integer
        Dim earned As New List(Of HighScoreCategory)
        Dim run As New GameRun()
        StartNamedGame(run) _
           .Act(Sub(g)
                    Player(g).GetShip().Record.AddEntitiesDestroyedByShooting(0)
                    score = Player(g).GetShip().Record.Score
                    Player(g).GetShip().Die()
                End Sub) _
           .WaitFor(Function(g) ModeOf(g) = SceneController.Mode.Results) _
           .Act(Sub(g)
                    Assert.True(Player(g).GetSceneController()._saveScore)
                    earned.AddRange(Player(g).GetEntry().Achievements.Select(Function(a) a.GetLevel()))
                End Sub) _
           .Tap(Keys.Enter) _
           .Act(Sub(g) g.Exit())
        run.Run()

        HighScoreManager.LoadScores()
        Assert.Equal(1, HighScoreManager.GetHighScores().Count)
        Assert.Equal("z", HighScoreManager.GetHighScores()(0).Name)
        Assert.True(score > 0)
        Assert.Equal(score, HighScoreManager.GetHighScores()(0).Score)
        Assert.Equal(score, HighScoreManager.GetPlayerEntry().Score)
        Assert.True(earned.Distinct().Count() >= 2)
        Assert.Equal(earned, HighScoreManager.GetPlayerEntry().Achievements.Select(Function(a) a.GetLevel()))
        Assert.Equal(earned.Sum(Function(a) a.GetThreshold()), HighScoreManager.GetPlayerEntry().AchievementPoints)
    End Sub

    <Fact>
    Public Sub ACorruptScoreFileIsReplacedByDefaults()
        SaveFolder.Prepare()
        IO.File.WriteAllBytes(ScoreFile(), New Byte() {1, 2, 3})
        HighScoreManager.LoadScores()
        Assert.False(IO.File.Exists(ScoreFile()))
        Assert.Equal(0, HighScoreManager.GetHighScores().Count)
        Assert.Equal(0, HighScoreManager.GetPlayerEntry().Score)
    End Sub

    ''' <summary>
    ''' Confirming the website row waits a second and hands the address (a hidden string) to Process.Start. Mono finds
    ''' no file of that name and no program here that opens addresses (no xdg-open), so Process.Start throws and the
    ''' game ends with it; where Mono finds xdg-open it hands the address to it, and the menu goes back to the root.
    ''' </summary>
    <Fact>
    Public Sub TheWebsiteRowHandsTheAddressToProcessStart()
        Dim run As New GameRun()
        run.WaitFor(AddressOf AtRoot).Tap(Keys.Down, Keys.Down, Keys.Down, Keys.Down, Keys.Down, Keys.Down, Keys.Enter) _
           .WaitFor(Function(g) ModeOf(g) = SceneController.Mode.Website).Tap(Keys.Enter) _
           .WaitFor(AddressOf AtRoot).Act(Sub(g) g.Exit())
        Dim clock As Stopwatch = Stopwatch.StartNew()
        Dim ended As Exception = Record.Exception(Sub() run.Run())
        Assert.True(clock.Elapsed.TotalSeconds >= 1)
        If ended IsNot Nothing Then Assert.IsType(Of Win32Exception)(ended)
    End Sub

End Class
