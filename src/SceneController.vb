' Drives the in-game menu as a state machine: the host calls Update to read input and act on the
' current Mode, and Draw to render that mode's screen. Update first moves the shared submenu
' cursor within the bounds FirstSubmenu and LastSubmenu give for the mode, then hands off to a
' per-mode handler. Handlers change screens only through SetMode, which resets the cursor and
' pauses or resumes game audio when leaving or entering Closed. The typed player name, the
' save-score flag and the current results page are kept here between screens. The start and
' high-score screens are delegated to their own objects.
Imports Coniclysm.HighScores
Imports Microsoft.Xna.Framework
Imports Microsoft.Xna.Framework.Input
Imports Microsoft.Xna.Framework.Graphics

Friend NotInheritable Class SceneController

#Region "Construction and Properties"

    ''' <summary>
    ''' Both helper screens are built here with the same host and player context, so they exist
    ''' before any mode hands Update or Draw to them.
    ''' </summary>
    Friend Sub New(game As GameHost, player As DrawContext)
        m_game = game
        m_player = player
        _startScreen = New TargetTracker(game, player)
        _highScoreScreen = New InfoPanel(game, player)
    End Sub

    Private m_game As GameHost
    Private m_player As DrawContext

#End Region
#Region "State Machine"

    ''' <summary>
    ''' Index of the highlighted entry on the current screen; SetMode sets it to 0 and MoveCursor
    ''' keeps it from FirstSubmenu up to LastSubmenu minus one.
    ''' </summary>
    Private m_submenuCursor As Integer
    ''' <summary>
    ''' Which of the two Results pages is shown; UpdateStateResults puts it back to Summary when the
    ''' results are left, so the next visit starts there.
    ''' </summary>
    Private m_resultPage As ResultPage

    ''' <summary>
    ''' When False, leaving the summary page neither adds nor submits the entry; choosing results
    ''' from the root menu clears it.
    ''' </summary>
    Friend _saveScore As Boolean
    Friend ReadOnly _startScreen As TargetTracker
    Friend ReadOnly _highScoreScreen As InfoPanel

    ''' <summary>
    ''' The menu opens on the root screen; Closed is the only mode in which Draw paints nothing.
    ''' </summary>
    Private State As Mode = Mode.Root
    ''' <summary>
    ''' Name typed on the EnterName screen; it survives leaving that screen and is also matched
    ''' against high-score rows to highlight the player's entry.
    ''' </summary>
    Private m_playersName As String = String.Empty

    ''' <summary>
    ''' Lowest selectable index: 1 on the root screen once the session has ended, because
    ''' DrawRootMenu then leaves out entry 0.
    ''' </summary>
    Private Function FirstSubmenu() As Integer
        If State = Mode.Root AndAlso m_game.Map.Session.IsEnded() Then
            Return 1
        End If
        Return 0
    End Function

    ''' <summary>
    ''' Exclusive upper bound of the cursor, equal to the number of selectable entries each screen
    ''' draws (Root 10, Options 6, NewGame 3). Modes returning 0 have no cursor, so Update skips
    ''' MoveCursor for them and vertical input cannot change the index while a name is typed.
    ''' </summary>
    Private Function LastSubmenu() As Integer
        Select Case State
            Case Mode.Root
                Return 10
            Case Mode.Options
                Return 6
            Case Mode.TargetChoice
                Return 2
            Case Mode.Website
                Return 2
            Case Mode.NewGame
                Return 3
            Case Mode.EnterName
                Return 0
            Case Mode.PostGame
                Return 2
            Case Else
                Return 0
        End Select
    End Function

    Friend Sub Update()
        If LastSubmenu() > 0 Then
            MoveCursor()
        End If
        ' Closed, Instructions and Controls fall to the Else branch, so in any of them a primary
        ' or back press returns to the root menu.
        Select Case State
            Case Mode.Root
                UpdateStateRoot()
            Case Mode.Results
                UpdateStateResults()
            Case Mode.TargetChoice
                UpdateStateTargetChoice()
            Case Mode.Options
                UpdateStateOptions()
            Case Mode.Website
                UpdateStateWebsite()
            Case Mode.NewGame
                UpdateStateNewGame()
            Case Mode.EnterName
                UpdateStateEnterName()
            Case Mode.StartScreen
                UpdateStateStartScreen()
            Case Mode.HighScoreScreen
                UpdateStateHighScoreScreen()
            Case Mode.PostGame
                UpdateStatePostGame()
            Case Else
                UpdateStateOther()
        End Select
    End Sub

    ''' <summary>
    ''' Up and down wrap around. On the root screen after the session ended: from 1, up gives 0,
    ''' which is below FirstSubmenu 1, so the cursor wraps to 9; from 9, down gives 10, which
    ''' reaches LastSubmenu 10, so it wraps to 1.
    ''' </summary>
    Private Sub MoveCursor()
        If m_player.GetVerticalInput() < 0F Then
            m_submenuCursor -= 1
            If m_submenuCursor < FirstSubmenu() Then
                m_submenuCursor = LastSubmenu() - 1
            End If
        ElseIf m_player.GetVerticalInput() > 0F Then
            m_submenuCursor += 1
            If m_submenuCursor >= LastSubmenu() Then
                m_submenuCursor = FirstSubmenu()
            End If
        End If
    End Sub

    ''' <summary>
    ''' A primary press on the summary records the entry only when saving is on, the score is
    ''' positive and the entry has a name, then shows the high-score page; the local add comes
    ''' before the submit.
    ''' </summary>
    Private Sub UpdateStateResults()
        Select Case m_resultPage
            Case ResultPage.Summary
                If m_player.IsPrimaryPressed(False) Then
                    If _saveScore AndAlso m_player.GetEntry().Score > 0 AndAlso m_player.GetEntry().Name.Length > 0 Then
                        HighScoreManager.AddScore(m_player.GetEntry())
                        HighScoreManager.SubmitScore(m_player.GetEntry())
                    End If
                    m_resultPage = ResultPage.HighScores
                End If
            Case ResultPage.HighScores
                ' The entry's name picks the next screen: a named entry leads to the post-game
                ' screen, an unnamed one goes straight to the root menu.
                If m_player.IsPrimaryPressed(False) OrElse m_player.IsBackPressed() Then
                    m_resultPage = ResultPage.Summary
                    If m_player.GetEntry().Name.Length > 0 Then
                        SetMode(Mode.PostGame)
                    Else
                        SetMode(Mode.Root)
                    End If
                End If
        End Select
    End Sub

    ''' <summary>
    ''' SetMode resets the cursor to 0, so the bump below is needed whenever the root screen opens
    ''' after the session ended; otherwise the cursor would rest on an entry that is not drawn.
    ''' </summary>
    Private Sub UpdateStateRoot()
        ' Skip the first entry while it is hidden
        If m_game.Map.Session.IsEnded() AndAlso m_submenuCursor = 0 Then
            m_submenuCursor = 1
        End If
        If m_player.IsPrimaryPressed(False) Then
            ' Case numbers follow the drawing order in DrawRootMenu, so adding or moving an entry
            ' means changing both lists and LastSubmenu together.
            Select Case m_submenuCursor
                Case 0
                    SetMode(Mode.Closed)
                Case 1
                    SetMode(Mode.EnterName)
                Case 2
                    SetMode(Mode.Instructions)
                Case 3
                    ' Target names are filled in before the start screen is shown, so its first
                    ' Update and Draw already see them.
                    _startScreen.PopulateTargetNames()
                    SetMode(Mode.StartScreen)
                Case 4
                    ' Results opened from here only display scores; clearing the flag keeps the
                    ' summary page from recording the entry.
                    _saveScore = False
                    SetMode(Mode.Results)
                Case 5
                    SetMode(Mode.HighScoreScreen)
                Case 6
                    SetMode(Mode.Options)
                Case 7
                    SetMode(Mode.Website)
                Case 8
                    SetMode(Mode.Controls)
                Case 9 ' Quit
                    ' Exit is called on the game object directly; the mode is left unchanged.
                    m_game.GetGame().Exit()
            End Select
        End If
    End Sub

    ''' <summary>
    ''' Both choices act on every entity of SpawnKind29: entry 0 targets the closest one, entry 1
    ''' sets each one's health to zero, and either way the menu closes.
    ''' </summary>
    Private Sub UpdateStateTargetChoice()
        If m_player.IsPrimaryPressed(False) Then
            Dim targets As IList(Of SpaceObject) = m_game.Map.Entities.GetOfKind(SpawnData.SpawnKind29)
            If m_submenuCursor = 0 Then
                ' Squared distances keep the same order as real distances without taking square
                ' roots. With no such entities the loop never runs and SetTarget receives Nothing.
                Dim nearestDistance As Single = Single.MaxValue
                Dim nearest As SpaceObject = Nothing
                For i As Integer = 0 To targets.Count - 1
                    Dim distance As Single = Vector3.DistanceSquared(m_player.GetShip().GetPosition(), targets(i).GetPosition())
                    If distance < nearestDistance Then
                        nearest = targets(i)
                        nearestDistance = distance
                    End If
                Next
                ' The cast needs the closest object, when there is one, to be a MarkerEntity, or
                ' it throws.
                m_player.SetTarget(DirectCast(nearest, MarkerEntity))
                SetMode(Mode.Closed)
                Return
            End If
            For i As Integer = 0 To targets.Count - 1
                targets(i).SetHealth(0, StringResolver.Lookup(1016165227))
            Next
            SetMode(Mode.Closed)
        End If
    End Sub

    ''' <summary>
    ''' Entry 0 passes a looked-up string to Process.Start. The two one-second sleeps run on the
    ''' thread calling Update, so the game stops for about two seconds. Any other entry just returns
    ''' to the root menu.
    ''' </summary>
    Private Sub UpdateStateWebsite()
        If m_player.IsPrimaryPressed(False) Then
            If m_submenuCursor = 0 Then
                Threading.Thread.Sleep(1000)
                Process.Start(StringResolver.Lookup(1016165127))
                Threading.Thread.Sleep(1000)
                SetMode(Mode.Root)
                Return
            End If
            SetMode(Mode.Root)
        End If
    End Sub

    ''' <summary>
    ''' Same flow as the website screen, with a different looked-up string passed to Process.Start.
    ''' </summary>
    Private Sub UpdateStatePostGame()
        If m_player.IsPrimaryPressed(False) Then
            If m_submenuCursor = 0 Then
                Threading.Thread.Sleep(1000)
                Process.Start(StringResolver.Lookup(1016165180))
                Threading.Thread.Sleep(1000)
                SetMode(Mode.Root)
                Return
            End If
            SetMode(Mode.Root)
        End If
    End Sub

    ''' <summary>
    ''' Entries 0 and 1 reset every controller and start a game, differing only in the flag passed
    ''' to StartGame; entry 2 returns to the root menu without resetting anything.
    ''' </summary>
    Private Sub UpdateStateNewGame()
        If m_player.IsPrimaryPressed(False) Then
            If m_submenuCursor < 2 Then
                For i As Integer = 0 To m_game.Controllers.Count - 1
                    m_game.Controllers(i).Reset()
                Next
            End If
            Select Case m_submenuCursor
                Case 0
                    m_game.Map.StartGame(False)
                    SetMode(Mode.Closed)
                    ' The typed name is assigned after StartGame, so it goes to whichever ship
                    ' GetShip returns once the game has started.
                    m_player.GetShip().Record.Name = m_playersName
                Case 1
                    m_game.Map.StartGame(True)
                    SetMode(Mode.Closed)
                    m_player.GetShip().Record.Name = m_playersName
                Case 2
                    SetMode(Mode.Root)
            End Select
        End If
    End Sub

    ''' <summary>
    ''' Horizontal input past half deflection changes the selected value on every Update in which it
    ''' is reported, separately from the primary press handled below.
    ''' </summary>
    Private Sub UpdateStateOptions()
        Select Case m_submenuCursor
            Case 1 ' Field of view
                ' Field of view cycles through 1 to 10: from 1 a left step gives 0, which wraps to
                ' 10; from 10 a right step gives 11, which wraps to 1.
                If m_player.GetHorizontalInput() < -0.5 Then
                    m_player.SetFieldOfView(m_player.GetFieldOfView() - 1.0F)
                    If m_player.GetFieldOfView() <= 0F Then
                        m_player.SetFieldOfView(10.0F)
                    End If
                ElseIf m_player.GetHorizontalInput() > 0.5 Then
                    m_player.SetFieldOfView(m_player.GetFieldOfView() + 1.0F)
                    If m_player.GetFieldOfView() > 10.0F Then
                        m_player.SetFieldOfView(1.0F)
                    End If
                End If
            Case 4 ' Display mode
                If m_player.GetHorizontalInput() < -0.5 Then
                    ' The display mode index moves one step either way; this method applies no
                    ' bound to it.
                    HighScoreManager._gameOptions.DisplayModeIndex -= 1
                ElseIf m_player.GetHorizontalInput() > 0.5 Then
                    HighScoreManager._gameOptions.DisplayModeIndex += 1
                End If
        End Select

        ' A primary press toggles or steps the selected option. Only the Go back entry (index 5,
        ' the last) calls Save, and leaving with the back button below does not save.
        If m_player.IsPrimaryPressed(False) Then
            Select Case m_submenuCursor
                Case 0 ' Tutorials
                    HighScoreManager._gameOptions.tutorials = Not HighScoreManager._gameOptions.tutorials
                Case 1 ' Field of view
                    ' A primary press on field of view steps it up, with the same wrap from 10
                    ' back to 1 as right input.
                    m_player.SetFieldOfView(m_player.GetFieldOfView() + 1.0F)
                    If m_player.GetFieldOfView() > 10.0F Then
                        m_player.SetFieldOfView(1.0F)
                    End If
                Case 2 ' Autosave
                    m_player.SetAutosave(Not m_player.GetAutosave())
                Case 3 ' Music
                    HighScoreManager._gameOptions.music = Not HighScoreManager._gameOptions.music
                    ' Takes effect at once: off stops the current track, on starts the next one.
                    m_game.Map.Music.Update()
                Case 4 ' Display mode
                    HighScoreManager._gameOptions.DisplayModeIndex += 1
                Case Else ' Go back
                    SetMode(Mode.Root)
                    HighScoreManager._gameOptions.Save()
            End Select
        End If
        If m_player.IsBackPressed() Then
            SetMode(Mode.Root)
        End If
    End Sub

    ''' <summary>
    ''' Backspace trims one character. While the name is shorter than 20, at most one letter and one
    ''' digit can be appended per Update, because each loop stops at its first pressed key.
    ''' </summary>
    Private Sub UpdateStateEnterName()

        If m_player.IsBackPressed() Then
            SetMode(Mode.Root)
            Return
        End If

        If m_player.IsKeyPressed(Keys.Back) AndAlso m_playersName.Length > 0 Then
            m_playersName = m_playersName.Substring(0, m_playersName.Length - 1)
        End If

        If m_playersName.Length < 20 Then
            For keyValue As Keys = Keys.A To Keys.Z
                If m_player.IsKeyPressed(keyValue) Then
                    ' Either shift key held in the keyboard's current state makes the letter
                    ' uppercase; Keys.ToString gives the key's name, such as A.
                    m_playersName &= If(m_game.GetGame().GetInput().GetKeyboard()._currentState.IsKeyDown(Keys.LeftShift) OrElse m_game.GetGame().GetInput().GetKeyboard()._currentState.IsKeyDown(Keys.RightShift), keyValue.ToString().ToUpper(), keyValue.ToString().ToLower())
                    Exit For
                End If
            Next
            For keyValue As Keys = Keys.D0 To Keys.D9
                If m_player.IsKeyPressed(keyValue) Then
                    ' Digit keys have values 48 to 57, so subtracting 48 gives the digit: Keys.D7
                    ' is 55, which becomes 7.
                    m_playersName &= (CInt(keyValue) - 48).ToString()
                    Exit For
                End If
            Next
            ' After appending for the space key the method returns early, so a primary press in
            ' that same Update is not acted on.
            If m_player.IsKeyPressed(Keys.Space) Then
                m_playersName &= StringResolver.Lookup(1016144650)
                Return
            End If
        End If

        ' Confirming moves on to the new-game screen even when the name is empty.
        If m_player.IsPrimaryPressed(False) Then
            SetMode(Mode.NewGame)
        End If

    End Sub

    Private Sub UpdateStateStartScreen()
        _startScreen.Update()
    End Sub

    Private Sub UpdateStateHighScoreScreen()
        _highScoreScreen.Update()
    End Sub

    Private Sub UpdateStateOther()
        If m_player.IsPrimaryPressed(False) OrElse m_player.IsBackPressed() Then
            SetMode(Mode.Root)
        End If
    End Sub

    ''' <summary>
    ''' Any open menu first covers the whole viewport with the background image; no Select case
    ''' matches Closed, so nothing is drawn then.
    ''' </summary>
    Friend Sub Draw()
        ' Tint the background
        If State <> Mode.Closed Then
            m_game.GetGame().ShapeBatch.Begin()
            m_game.GetGame().ShapeBatch.Draw(m_game.BackgroundImage, New Rectangle(0, 0, m_game.GetWidth(), m_game.GetHeight()), Color.White)
            m_game.GetGame().ShapeBatch.End()
        End If
        ' Draw the appropriate screen
        Select Case State
            Case Mode.Root
                DrawRootMenu()
            Case Mode.Instructions
                DrawInstructionsMenu()
            Case Mode.Options
                DrawOptionsMenu()
            Case Mode.Controls
                DrawControlsMenu()
            Case Mode.Website
                DrawWebsiteMenu()
            Case Mode.Results
                DrawResultsMenu()
            Case Mode.TargetChoice
                DrawTargetChoiceMenu()
            Case Mode.NewGame
                DrawNewGameMenu()
            Case Mode.EnterName
                DrawNameMenu()
            Case Mode.StartScreen
                DrawStartScreen()
            Case Mode.HighScoreScreen
                DrawHighScoreScreen()
            Case Mode.PostGame
                DrawPostGameMenu()
        End Select
    End Sub

    Friend Function GetMode() As Mode
        Return State
    End Function

    ''' <summary>
    ''' A call with the current mode returns at once, so the cursor keeps its place.
    ''' </summary>
    Friend Sub SetMode(newMode As Mode)
        If State = newMode Then Return

        ' The game's sounds pause while a menu is open and resume when play does.
        If State = Mode.Closed Then m_game.GetGame().Audio.PauseAll()
        ' The pause test above must read the old State, so it has to stay before this assignment.
        State = newMode

        ' Every new screen starts with its cursor on entry 0; UpdateStateRoot moves it on when
        ' that entry is hidden.
        m_submenuCursor = 0

        Select Case State
            Case Mode.Closed
                ' Entering Closed puts the pointer at the centre of the window's client area,
                ' using integer halves of its size, and resumes the sounds paused when the menu
                ' opened.
                Mouse.SetPosition(m_game.GetGame().Window.ClientBounds.Width \ 2, m_game.GetGame().Window.ClientBounds.Height \ 2)
                m_game.GetGame().Audio.ResumeAll()
            Case Mode.Results
                ' Scores are refreshed on each entry to Results, before its pages draw them.
                HighScoreManager.RefreshScores()
        End Select
    End Sub

#End Region
#Region "Drawing"

    ''' <summary>
    ''' Entries are stacked downward from the title-safe corner. Hiding entry 0 moves the rest up
    ''' while their cursor numbers stay the same.
    ''' </summary>
    Private Sub DrawRootMenu()
        Dim point As Vector2 = m_game.GetGame().GetTitleSafeTopLeft()
        m_game.DrawMenuBackground()

        Dim stringPoint As Vector2 = point
        If Not m_game.Map.Session.IsEnded() Then
            DrawMenuText(StringResolver.Lookup(1016164545), stringPoint, m_submenuCursor = 0)
        End If

        DrawMenuText(StringResolver.Lookup(1016164560), stringPoint, m_submenuCursor = 1)
        DrawMenuText(StringResolver.Lookup(1016164579), stringPoint, m_submenuCursor = 2)
        DrawMenuText(StringResolver.Lookup(1016147446), stringPoint, m_submenuCursor = 3)
        DrawMenuText(StringResolver.Lookup(1016164494), stringPoint, m_submenuCursor = 4)
        DrawMenuText(StringResolver.Lookup(1016161013), stringPoint, m_submenuCursor = 5)
        DrawMenuText(StringResolver.Lookup(1016164508), stringPoint, m_submenuCursor = 6)
        DrawMenuText(StringResolver.Lookup(1016164526), stringPoint, m_submenuCursor = 7)
        DrawMenuText(StringResolver.Lookup(1016164427), stringPoint, m_submenuCursor = 8)
        DrawMenuText(StringResolver.Lookup(1016164445), stringPoint, m_submenuCursor = 9)
    End Sub

    ''' <summary>
    ''' Six lines, one per cursor index, each a label followed by the option's current value.
    ''' </summary>
    Private Sub DrawOptionsMenu()
        Dim topLeftOfTitleSafeArea As Vector2 = m_game.GetGame().GetTitleSafeTopLeft()
        m_game.DrawMenuBackground()

        Dim stringPoint As Vector2 = topLeftOfTitleSafeArea
        DrawMenuText(StringResolver.Lookup(1016164432) & If(HighScoreManager._gameOptions.tutorials, StringResolver.Lookup(1016164468), StringResolver.Lookup(1016164478)), stringPoint, m_submenuCursor = 0)
        DrawMenuText(StringResolver.Lookup(1016164365) & m_player.GetFieldOfView().ToString() & StringResolver.Lookup(1016164368), stringPoint, m_submenuCursor = 1)
        DrawMenuText(StringResolver.Lookup(1016164390) & If(m_player.GetAutosave(), StringResolver.Lookup(1016161203), StringResolver.Lookup(1016161210)), stringPoint, m_submenuCursor = 2)
        DrawMenuText(StringResolver.Lookup(1016164400) & If(HighScoreManager._gameOptions.music, StringResolver.Lookup(1016164468), StringResolver.Lookup(1016164478)), stringPoint, m_submenuCursor = 3)
        DrawMenuText(StringResolver.Lookup(1016164802) & HighScoreManager._gameOptions.ScreenResolutionAsString & StringResolver.Lookup(1016164840), stringPoint, m_submenuCursor = 4)
        DrawMenuText(StringResolver.Lookup(1016147993), stringPoint, m_submenuCursor = 5)
    End Sub

    ''' <summary>
    ''' The score line, and a line shown only when the score would enter the high-score table, are
    ''' not selectable; only the last two lines match cursor 0 and 1.
    ''' </summary>
    Private Sub DrawTargetChoiceMenu()
        m_game.GetGame().GetViewportBounds()
        Dim point As Vector2 = m_game.GetGame().GetTitleSafeTopLeft()
        DrawHeaderText(StringResolver.Lookup(1016164744))

        Dim stringPoint As New Vector2(point.X, point.Y)
        DrawMenuText(StringResolver.Lookup(1016164778) & m_player.GetShip().Record.Score.ToString() & StringResolver.Lookup(1016164792), stringPoint, False)
        If HighScoreManager.GetHighScores().ScoreWorthAdding(m_player.GetEntry().Score) Then
            DrawMenuText(StringResolver.Lookup(1016164683), stringPoint, False)
        End If
        DrawMenuText(StringResolver.Lookup(1016164709), stringPoint, False)
        DrawMenuText(StringResolver.Lookup(1016164641), stringPoint, m_submenuCursor = 0)
        DrawMenuText(StringResolver.Lookup(1016168172), stringPoint, m_submenuCursor = 1)
    End Sub

    ''' <summary>
    ''' Lines alternate between selectable and unselectable ones, so cursor 0, 1 and 2 highlight the
    ''' first, third and fifth lines.
    ''' </summary>
    Private Sub DrawNewGameMenu()
        Dim point As Vector2 = m_game.GetGame().GetTitleSafeTopLeft()

        Dim stringPoint As New Vector2(point.X, point.Y)
        DrawMenuText(StringResolver.Lookup(1016168179), stringPoint, m_submenuCursor = 0)
        DrawMenuText(StringResolver.Lookup(1016168070), stringPoint, False)
        DrawMenuText(StringResolver.Lookup(1016168122), stringPoint, m_submenuCursor = 1)
        DrawMenuText(StringResolver.Lookup(1016168113), stringPoint, False)
        DrawMenuText(StringResolver.Lookup(1016147993), stringPoint, m_submenuCursor = 2)
    End Sub

    Private Sub DrawMenuText(text As String, ByRef point As Vector2, selected As Boolean)
        If selected Then
            m_game.GetGame().DrawAlignedOutlinedText(text, point, m_game.MenuFont, m_game.MenuFontSize, Color.White, Color.Fuchsia, HorizontalAlign.Center)
        Else
            m_game.GetGame().DrawAlignedOutlinedText(text, point, m_game.MenuFont, m_game.MenuFontSize, Color.White, Color.Black, HorizontalAlign.Center)
        End If

        ' Move down to the next line of text
        point.Y = point.Y + m_game.MenuFont.MeasureString(text).Y * 1.1F
    End Sub

    ''' <summary>
    ''' Draws ranks with names in a column at a quarter of the viewport width and scores in a column
    ''' at three quarters, both starting at the same Y. Only the first row whose name, score and won
    ''' flag equal the typed name and the player's entry is highlighted, in both columns. The
    ''' caller's point ends below the score column.
    ''' </summary>
    Private Sub DrawHighScoresList(collection As CHighScores, ByRef point As Vector2)
        Dim titleSafeArea As Rectangle = m_game.GetGame().GetViewportBounds()
        Dim top As Single = point.Y

        Dim foundMatchingIndex As Integer = -1 ' The index of the player's entry in the list
        ' Draw the left side: Numbers with highscore names
        point.X = titleSafeArea.Left + titleSafeArea.Width * 0.25F

        For i As Integer = 0 To collection.Count - 1
            If foundMatchingIndex = -1 AndAlso collection(i).Name = m_playersName AndAlso collection(i).Score = m_player.GetEntry().Score AndAlso collection(i).Won = m_player.GetEntry().Won Then
                foundMatchingIndex = i
            End If
            ' Ranks are i plus 1, so the list starts at 1.
            DrawMenuText((i + 1).ToString() & StringResolver.Lookup(1016168036) & collection(i).Name, point, foundMatchingIndex = i)
        Next
        ' Draw the right side: Scores
        point.X = titleSafeArea.Left + titleSafeArea.Width * 0.75F
        ' Y goes back to the top so each score lines up with its name.
        point.Y = top

        For i As Integer = 0 To collection.Count - 1
            DrawMenuText(collection(i).Score.ToString(), point, foundMatchingIndex = i)
        Next
    End Sub

    ''' <summary>
    ''' The help image is fitted to three quarters of the window width, placed 80 pixels below the
    ''' viewport top and centred: with a window 1280 wide and an image 960 wide, X is 640 minus 480,
    ''' which is 160.
    ''' </summary>
    Private Sub DrawInstructionsMenu()
        Dim titleSafeArea As Rectangle = m_game.GetGame().GetViewportBounds()
        m_game.GetGame().GetTitleSafeTopLeft()
        DrawHeaderText(StringResolver.Lookup(1016164579))

        m_game.GetGame().ShapeBatch.Begin()
        Dim size As Dimensions = DimensionScaler.FitWidthTexture(m_game.HelpImage, m_game.GetWidth() * 0.75F)
        Dim destination As Rectangle = size.CreateRectangleAt(0, titleSafeArea.Top + 80)
        destination.X = m_game.GetWidth() \ 2 - destination.Width \ 2
        m_game.GetGame().ShapeBatch.Draw(m_game.HelpImage, destination, Color.White)
        m_game.GetGame().ShapeBatch.End()
    End Sub

    ''' <summary>
    ''' Only a header and one message in fixed 14-point text, 40 pixels below the viewport top.
    ''' </summary>
    Private Sub DrawControlsMenu()
        Dim titleSafeArea As Rectangle = m_game.GetGame().GetViewportBounds()
        Dim topLeftOfTitleSafeArea As Vector2 = m_game.GetGame().GetTitleSafeTopLeft()

        DrawHeaderText(StringResolver.Lookup(1016164427))

        Dim exitMessage As String = StringResolver.Lookup(1016168058)
        m_game.GetGame().DrawAlignedOutlinedText(exitMessage, New Vector2(topLeftOfTitleSafeArea.X, titleSafeArea.Top + 40), m_game.MenuFont, 14.0F, Color.White, Color.Black, HorizontalAlign.Center)
    End Sub

    ''' <summary>
    ''' Two unselectable lines, a 24-pixel gap, then the two entries matching cursor 0 and 1.
    ''' </summary>
    Private Sub DrawWebsiteMenu()
        m_game.GetGame().GetViewportBounds()
        Dim point As Vector2 = m_game.GetGame().GetTitleSafeTopLeft()

        Dim stringPoint As Vector2 = point
        DrawMenuText(StringResolver.Lookup(1016167832), stringPoint, False)
        DrawMenuText(StringResolver.Lookup(1016167790), stringPoint, False)
        stringPoint.Y = stringPoint.Y + 24.0F
        DrawMenuText(StringResolver.Lookup(1016167698), stringPoint, m_submenuCursor = 0)
        DrawMenuText(StringResolver.Lookup(1016147993), stringPoint, m_submenuCursor = 1)
    End Sub

    ''' <summary>
    ''' A header, three unselectable lines, a 24-pixel gap, then the entries for cursor 0 and 1.
    ''' </summary>
    Private Sub DrawPostGameMenu()
        DrawHeaderText(StringResolver.Lookup(1016167134))
        m_game.GetGame().GetViewportBounds()
        Dim point As Vector2 = m_game.GetGame().GetTitleSafeTopLeft()

        Dim stringPoint As Vector2 = point
        DrawMenuText(StringResolver.Lookup(1016167137), stringPoint, False)
        DrawMenuText(StringResolver.Lookup(1016167074), stringPoint, False)
        DrawMenuText(StringResolver.Lookup(1016166920), stringPoint, False)
        stringPoint.Y = stringPoint.Y + 24.0F
        DrawMenuText(StringResolver.Lookup(1016167368), stringPoint, m_submenuCursor = 0)
        DrawMenuText(StringResolver.Lookup(1016147993), stringPoint, m_submenuCursor = 1)
    End Sub

    ''' <summary>
    ''' The summary page puts the entry from this play at a quarter of the width and the entry from
    ''' HighScoreManager.GetPlayerEntry at three quarters. The high-score page stacks the table from
    ''' GetHighScores and then _currentHighScores, or a fallback message when that is Nothing.
    ''' </summary>
    Private Sub DrawResultsMenu()
        Dim screenSize As Rectangle = m_game.GetGame().GetViewportBounds()
        m_game.GetGame().GetTitleSafeTopLeft()
        Dim center As Vector2

        Select Case m_resultPage
            Case ResultPage.Summary
                center = New Vector2(screenSize.Left + screenSize.Width \ 4, screenSize.Top)
                m_game.GetGame().DrawAlignedOutlinedText(StringResolver.Lookup(1016160913), center, m_game.HeadingFont, 26.0F, Color.White, Color.Black, HorizontalAlign.Center)
                center.Y = center.Y + 50.0F
                Dim resultsText As String = m_player.GetEntry().ToString()
                m_game.GetGame().DrawAlignedOutlinedText(resultsText, center, m_game.MenuFont, 18.0F, Color.White, Color.Black, HorizontalAlign.Center)
                center = New Vector2(screenSize.Left + screenSize.Width * 0.75F, screenSize.Top)
                m_game.GetGame().DrawAlignedOutlinedText(StringResolver.Lookup(1016167392), center, m_game.HeadingFont, 26.0F, Color.White, Color.Black, HorizontalAlign.Center)
                center.Y = center.Y + 50.0F
                resultsText = HighScoreManager.GetPlayerEntry().ToString()
                m_game.GetGame().DrawAlignedOutlinedText(resultsText, center, m_game.MenuFont, 18.0F, Color.White, Color.Black, HorizontalAlign.Center)
            Case ResultPage.HighScores
                center = New Vector2(screenSize.Left + screenSize.Width \ 2, screenSize.Top)
                m_game.GetGame().DrawAlignedOutlinedText(StringResolver.Lookup(1016167413), center, m_game.HeadingFont, 26.0F, Color.White, Color.Black, HorizontalAlign.Center)
                center.Y = center.Y + 50.0F
                DrawHighScoresList(HighScoreManager.GetHighScores(), center)
                ' DrawHighScoresList leaves center.Y below its last row, so the second heading
                ' sits 60 pixels under the first list; X is rebuilt because the list moved it to
                ' its right column.
                center = New Vector2(screenSize.Left + screenSize.Width \ 2, center.Y + 60.0F)
                m_game.GetGame().DrawAlignedOutlinedText(StringResolver.Lookup(1016167322), center, m_game.HeadingFont, 26.0F, Color.White, Color.Black, HorizontalAlign.Center)
                center.Y = center.Y + 50.0F
                If HighScoreManager._currentHighScores IsNot Nothing Then
                    DrawHighScoresList(HighScoreManager._currentHighScores, center)
                Else
                    m_game.GetGame().DrawAlignedOutlinedText(StringResolver.Lookup(1016167328), center, m_game.MenuFont, m_game.MenuFontSize, Color.White, Color.Black, HorizontalAlign.Center)
                End If
        End Select
    End Sub

    ''' <summary>
    ''' The typed name is drawn between two looked-up strings at the title-safe corner, so each
    ''' keystroke shows on the next Draw.
    ''' </summary>
    Private Sub DrawNameMenu()
        DrawHeaderText(StringResolver.Lookup(1016167233))

        Dim point As Vector2 = m_game.GetGame().GetTitleSafeTopLeft()

        m_game.GetGame().DrawAlignedOutlinedText(StringResolver.Lookup(1016167268) & m_playersName & StringResolver.Lookup(1016160985), point, m_game.MenuFont, m_game.MenuFontSize, Color.White, Color.Black, HorizontalAlign.Center)
    End Sub

    Private Sub DrawStartScreen()
        _startScreen.Draw()
    End Sub

    Private Sub DrawHighScoreScreen()
        _highScoreScreen.Draw()
    End Sub

    ''' <summary>
    ''' Draws the heading centred at the viewport top in 26-point type and returns a point 50 pixels
    ''' lower, where following text can start.
    ''' </summary>
    Private Function DrawHeaderText(title As String) As Vector2
        Dim titleSafeArea As Rectangle = m_game.GetGame().GetViewportBounds()
        Dim topCenterOfTitle As New Vector2(titleSafeArea.Left + titleSafeArea.Width \ 2, titleSafeArea.Top) ' The beginning point of the title

        ' Draw the title at the top
        m_game.GetGame().DrawAlignedOutlinedText(title, topCenterOfTitle, m_game.HeadingFont, 26.0F, Color.White, Color.Black, HorizontalAlign.Center)

        ' Move one line down and return the next point
        topCenterOfTitle.Y = topCenterOfTitle.Y + 50.0F
        Return topCenterOfTitle
    End Function

#End Region

    ''' <summary>
    ''' Byte-backed; Closed is the mode with no menu on screen.
    ''' </summary>
    Friend Enum Mode As Byte
        Closed = 0
        Root = 1
        Instructions = 2
        Options = 3
        Website = 4
        Controls = 5
        Results = 6
        TargetChoice = 7
        NewGame = 8
        EnterName = 9
        StartScreen = 10
        HighScoreScreen = 11
        PostGame = 12
    End Enum

    ''' <summary>
    ''' The two pages of the Results screen, shown in this order.
    ''' </summary>
    Friend Enum ResultPage
        Summary = 0
        HighScores = 1
    End Enum

End Class
