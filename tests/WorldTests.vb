Imports Microsoft.Xna.Framework
Imports Xunit

''' <summary>
''' Play: the World that GameHost builds, a game started on it and stepped as GameHost steps it.
''' </summary>
Public Class WorldTests

    ''' <summary>Starts the program, starts a game on its World while the menu is open, and runs the check.</summary>
    Private Shared Sub OnAStartedGame(check As Action(Of World))
        ' Waits for the Root menu, starts a game straight on the World and runs the check inside
        ' that same step, so the world moves only through the check's own Advance calls. Exit then
        ' ends the run.
        Dim run As New GameRun()
        run.WaitFor(Function(g) g.Scene.Controllers(0).GetSceneController().GetMode() = SceneController.Mode.Root) _
           .Act(Sub(g)
                    g.Scene.Map.StartGame(False)
                    check(g.Scene.Map)
                    g.Exit()
                End Sub)
        run.Run()
    End Sub

    ''' <summary>
    ''' Steps the world the given number of times; each step adds one frame, as the frame-count
    ''' check after 300 steps expects.
    ''' </summary>
    Private Shared Sub Advance(world As World, steps As Integer)
        For i As Integer = 1 To steps
            world.Advance()
        Next
    End Sub

    <Fact>
    Public Sub AGameBuildsItsSystemsAndItsUnitsMove()
        OnAStartedGame(
            Sub(world)
                Dim player As PlayerShip = world.GetPlayer()
                Assert.True(player.IsAlive())
                ' The new player is assigned to the PlayerSpawn region.
                Assert.Same(world.PlayerSpawn, player.GetAssignedRegion())
                Assert.True(world.StarSystems.Count() >= 3)
                ' Units of the HostSpawn faction are copied into a list, and their positions are
                ' recorded before any steps, so movement can be checked afterwards.
                Dim hostile As New List(Of SpaceObject)(world.Entities.GetByFaction(world.HostSpawn))
                Assert.NotEmpty(hostile)
                Dim before As New Dictionary(Of SpaceObject, Vector3)
                For Each unit In hostile
                    before(unit) = unit.GetPosition()
                Next
                Dim frames As Integer = world.GetFrameCount()
                Advance(world, 300)
                Assert.Equal(frames + 300, world.GetFrameCount())
                Assert.True(world.Couriers.GetCount() > 0, "the tethers between the systems carry couriers")
                ' At least one hostile unit must still be alive and away from where it started.
                Assert.Contains(hostile, Function(unit) unit.IsAlive() AndAlso unit.GetPosition() <> before(unit))
                Assert.True(player.IsAlive())
            End Sub)
    End Sub

    <Fact>
    Public Sub AnEnemyShotDownByThePlayerScoresAsTheRecordSays()
        OnAStartedGame(
            Sub(world)
                Dim player As PlayerShip = world.GetPlayer()
                ' Takes the first living opponent that is not itself a projectile.
                Dim enemy As SpaceObject = world.Entities.GetOpponents(world.PlayerSpawn).First(Function(unit) unit.IsAlive() AndAlso Not TypeOf unit Is Projectile)
                ' Leaves the enemy with one point of health, so any hit from the shots below
                ' finishes it.
                enemy.ApplyDamage(enemy.GetHealth() - 1, Nothing, 0, "")
                ' Multiplier and score are read before the kill, so the expected gain is Floor(100
                ' × multiplier); a multiplier of 1.5 would give 150.
                Dim multiplier As Single = player.Record.Multiplier
                Dim score As Integer = player.Record.Score
                For attempt As Integer = 1 To 20
                    If Not enemy.IsAlive() Then Exit For
                    ' Each attempt aims from the player at the enemy and spawns a shot 30 units
                    ' short of it along that line, then steps three times. It stops once the enemy
                    ' is dead, or after 20 attempts.
                    Dim toEnemy As Vector3 = Vector3.Normalize(enemy.GetPosition() - player.GetPosition())
                    Projectile.Create(world, player, enemy.GetPosition() - toEnemy * 30, toEnemy, 50, False, 1)
                    Advance(world, 3)
                Next
                Assert.False(enemy.IsAlive())
                Assert.Equal(1, player.Record.EntitiesDestroyedByShooting)
                Assert.Equal(score + CInt(Math.Floor(100 * multiplier)), player.Record.Score)
            End Sub)
    End Sub

    <Fact>
    Public Sub ARivalTurretShootsFromWhereItStands()
        OnAStartedGame(
            Sub(world)
                Dim player As PlayerShip = world.GetPlayer()
                ' Places a HostSpawn turret halfway between the player and the minimum corner of
                ' the player's sector, and links it to the player.
                Dim turret As Turret2 = Turret2.Create(world, Vector3.Lerp(player.GetPosition(), player.GetSector().GetMinCorner(), 0.5F), world.HostSpawn)
                turret.SetLinkedEntity(player)
                ' One update of the turret, as World.Advance gives it, before the shot's own first update moves it.
                turret.Update()
                ' Finds the turret's shot among projectiles of SpawnKind11 by its shooter.
                Dim shot As Projectile = world.Entities.GetByKind(Of Projectile)(SpawnData.SpawnKind11).First(Function(p) p.GetShooter() Is turret)
                ' Out from the turret along its aim, by the muzzle distance and the stretched shot's own radius.
                Dim offset As Vector3 = shot.GetPosition() - turret.GetPosition()
                ' A cosine above 0.99 keeps the shot within about 8 degrees of the line from the
                ' turret to the player.
                Assert.True(Vector3.Dot(Vector3.Normalize(offset), Vector3.Normalize(player.GetPosition() - turret.GetPosition())) > 0.99F)
                Assert.InRange(offset.Length(), 1536, 1600 + shot.GetModelInstance().GetBounds().GetWorldRadius())
            End Sub)
    End Sub

    <Fact>
    Public Sub TheGameEndsWhenThePlayerDies()
        OnAStartedGame(
            Sub(world)
                Assert.False(world.Session.IsEnded())
                ' After Die, two world steps are enough for the session to report that it has
                ' ended.
                world.GetPlayer().Die()
                Advance(world, 2)
                Assert.True(world.Session.IsEnded())
            End Sub)
    End Sub

End Class
