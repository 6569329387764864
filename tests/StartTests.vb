Imports Microsoft.Xna.Framework
Imports Microsoft.Xna.Framework.Input
Imports Xunit

''' <summary>
''' The program from its start: the loading panel, the main menu, a new game with a typed name, play, the menu during
''' play, and Quit.
''' </summary>
Public Class StartTests

    ''' <summary>
    ''' Reads the menu mode from the first controller; every WaitFor below polls this until the menu
    ''' reaches the wanted screen.
    ''' </summary>
    Private Shared Function ModeOf(game As MainGame) As SceneController.Mode
        Return game.Scene.Controllers(0).GetSceneController().GetMode()
    End Function

    ''' <summary>
    ''' The first controller stands for the player, whose ship and score entry the checks read.
    ''' </summary>
    Private Shared Function Player(game As MainGame) As DrawContext
        Return game.Scene.Controllers(0)
    End Function

    <Fact>
    Public Sub NewGameFromTheMenuPlaysUntilTheMenuQuits()
        Dim framesAtStart As Integer
        Dim startPosition, forward As Vector3
        Dim startSystem As StarSystem = Nothing
        Dim run As New GameRun()
        ' Before any game starts, the Root menu shows with the session already ended, and Enter
        ' there leads to name entry.
        run.WaitFor(Function(g) ModeOf(g) = SceneController.Mode.Root) _
           .Act(Sub(g) Assert.True(g.Scene.Map.Session.IsEnded())) _
           .Tap(Keys.Enter) _
           .WaitFor(Function(g) ModeOf(g) = SceneController.Mode.EnterName) _
           .Tap(Keys.A, Keys.B, Keys.D1, Keys.Enter) _
           .WaitFor(Function(g) ModeOf(g) = SceneController.Mode.NewGame) _
           .Tap(Keys.Down, Keys.Enter) _
           .WaitFor(Function(g) ModeOf(g) = SceneController.Mode.Closed AndAlso Player(g).GetShip() IsNot Nothing) _
           .Act(Sub(g)
                    ' The keys A, B and D1 typed on the name screen come out as the name "ab1".
                    Assert.Equal("ab1", Player(g).GetEntry().Name)
                    Assert.False(g.Scene.Map.Session.IsEnded())
                    ' Frame count, position, facing and star system are taken before W is held, so
                    ' the next step can measure what holding W changed.
                    framesAtStart = g.Scene.Map.GetFrameCount()
                    startPosition = Player(g).GetShip().GetPosition()
                    forward = Player(g).GetShip().GetForwardVector()
                    startSystem = Player(g).GetShip().GetSector()
                    Assert.NotNull(startSystem)
                End Sub) _
           .Hold(Keys.W, 40) _
           .Act(Sub(g)
                    ' Holding W for 40 frames must advance the world by more than those 40 frames
                    ' since the snapshot.
                    Assert.True(g.Scene.Map.GetFrameCount() > framesAtStart + 40)
                    Assert.True(Player(g).GetShip().GetSpeed() > 0)
                    Dim moved As Vector3 = Player(g).GetShip().GetPosition() - startPosition
                    ' A positive dot product means the ship moved partly along the direction it
                    ' faced at the start.
                    Assert.True(Vector3.Dot(moved, forward) > 0, "W moves the ship forward")
                    ' The ship is still in the system it started in after this short flight.
                    Assert.Same(startSystem, Player(g).GetShip().GetSector())
                End Sub) _
           .Tap(Keys.Escape) _
           .WaitFor(Function(g) ModeOf(g) = SceneController.Mode.Root) _
           .Act(Sub(g) framesAtStart = g.Scene.Map.GetFrameCount()) _
           .Wait(10) _
           .Act(Sub(g) Assert.Equal(framesAtStart, g.Scene.Map.GetFrameCount())) _
           .Tap(Keys.Enter) _
           .WaitFor(Function(g) ModeOf(g) = SceneController.Mode.Closed) _
           .Wait(10) _
           .Act(Sub(g) Assert.True(g.Scene.Map.GetFrameCount() > framesAtStart)) _
           .Tap(Keys.Escape) _
           .WaitFor(Function(g) ModeOf(g) = SceneController.Mode.Root) _
           .Tap(Keys.Up, Keys.Enter)
        ' Runs the queued steps in order. After this check the run opens the menu: the frame count
        ' must stay the same over 10 waited frames at Root, and it must grow again once Enter
        ' closes the menu. Up then Enter at Root is the quit the test's name refers to.
        run.Run()
    End Sub

End Class
