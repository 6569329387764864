Imports Microsoft.Xna.Framework
Imports Microsoft.Xna.Framework.Input
Imports Xunit

''' <summary>
''' Drawing a game: each frame GameHost draws the World from the player's camera, and World.Draw hands the entities'
''' models to its FrustumCuller, whose answer (queued or culled) an entity keeps in IsVisible.
''' </summary>
Public Class DrawingTests

    Private Shared Function ModeOf(game As MainGame) As SceneController.Mode
        Return game.Scene.Controllers(0).GetSceneController().GetMode()
    End Function

    ''' <summary>Turns the ship, and with it the camera that follows it, toward the point.</summary>
    Private Shared Sub Face(ship As PlayerShip, point As Vector3)
        ship.SetOrientation(Quaternion.CreateFromRotationMatrix(Matrix.Invert(Matrix.CreateLookAt(ship.GetPosition(), point, Vector3.Up))))
    End Sub

    ''' <summary>A new game from the menu; the ship faces a rival ship, then turns its back on it. On the frame drawn after
    ''' each turn, no entity outside the view was queued, and the rival was queued only while in view.</summary>
    <Fact>
    Public Sub EntitiesInViewAreQueuedAndTheOthersCulled()
        Dim inView As New Dictionary(Of SpaceObject, Boolean)
        Dim drawn As Boolean
        Dim ship As PlayerShip = Nothing
        Dim rival As SpaceObject = Nothing
        Dim checkFrame = Sub()
                             For Each entry In inView
                                 If Not entry.Value Then Assert.False(entry.Key.IsVisible, entry.Key.GetType().Name & " outside the view was queued")
                             Next
                             Assert.Equal(inView(ship), ship.IsVisible)
                         End Sub
        Dim run As New GameRun()
        run.WaitFor(Function(g) ModeOf(g) = SceneController.Mode.Root) _
           .Tap(Keys.Enter) _
           .WaitFor(Function(g) ModeOf(g) = SceneController.Mode.EnterName) _
           .Tap(Keys.A, Keys.Enter) _
           .WaitFor(Function(g) ModeOf(g) = SceneController.Mode.NewGame) _
           .Tap(Keys.Enter) _
           .WaitFor(Function(g) ModeOf(g) = SceneController.Mode.Closed AndAlso g.Scene.Controllers(0).GetShip() IsNot Nothing) _
           .Act(Sub(g)
                    ' Runs after GameHost's draw of each frame: whose bounds reach into the player's view.
                    g.AddDrawing(Sub()
                                     Dim view As BoundingFrustum = g.Scene.Controllers(0).UpdateCamera().GetFrustum()
                                     inView.Clear()
                                     For Each entity In g.Scene.Map.Entities.GetAll()
                                         inView(entity) = view.Intersects(entity.GetModelInstance().GetBounds().ToBoundingSphere())
                                     Next
                                     drawn = True
                                 End Sub)
                    ship = g.Scene.Controllers(0).GetShip()
                    rival = g.Scene.Map.Entities.GetAll().OfType(Of HostileShip)().First()
                    Face(ship, rival.GetPosition())
                    drawn = False
                End Sub) _
           .WaitFor(Function(g) drawn) _
           .Act(Sub(g)
                    checkFrame()
                    Assert.True(inView(rival) AndAlso rival.IsVisible)
                    Face(ship, ship.GetPosition() * 2 - rival.GetPosition())
                    drawn = False
                End Sub) _
           .WaitFor(Function(g) drawn) _
           .Act(Sub(g)
                    checkFrame()
                    Assert.False(inView(rival) OrElse rival.IsVisible)
                    g.Exit()
                End Sub)
        run.Run()
    End Sub

End Class
