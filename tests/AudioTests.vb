Imports System.Reflection
Imports Microsoft.Xna.Framework
Imports Microsoft.Xna.Framework.Audio
Imports Microsoft.Xna.Framework.Input
Imports Xunit

''' <summary>
''' The game's sounds in play, seen in the AudioManager that GameHost makes: the cue groups that play's events start,
''' the music's plain cues, and the music option turning the music off.
''' </summary>
Public Class AudioTests

    ''' <summary>What AudioManager tracks now (its Private lists of cues and of CueGroups).</summary>
    Private Shared Function Tracked(Of T)(audio As AudioManager, field As String) As List(Of T)
        Return DirectCast(GetType(AudioManager).GetField(field, BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(audio), List(Of T))
    End Function

    <Fact>
    Public Sub PlayStartsItsCuesAndTheMusicOptionStopsTheMusic()
        Dim shot As String = StringResolver.Lookup(1016153066), explosion As String = StringResolver.Lookup(1016143956)
        Dim firstTrack As String = StringResolver.Lookup(1016148020)
        Dim groups As New HashSet(Of String), music As New HashSet(Of String)
        ' Called once per update: the stand-in stops every cue on the next update, and AudioManager drops it on the one
        ' after, so each look sees the cues started in the step before.
        Dim listen = Function(g As MainGame) As Boolean
                         For Each group In Tracked(Of CueGroup)(g.Audio, "_cueGroups")
                             groups.Add(group._cues(0).Name)
                         Next
                         For Each cue In Tracked(Of Cue)(g.Audio, "_cues")
                             music.Add(cue.Name)
                         Next
                         Return True
                     End Function
        Dim quietSteps As Integer = 0
        Dim run As New GameRun()
        run.WaitFor(Function(g) g.Scene.Controllers(0).GetSceneController().GetMode() = SceneController.Mode.Root) _
           .Tap(Keys.Enter, Keys.Enter, Keys.Enter) _
           .WaitFor(Function(g) g.Scene.Controllers(0).GetShip() IsNot Nothing AndAlso
                                g.Scene.Controllers(0).GetSceneController().GetMode() = SceneController.Mode.Closed) _
           .Act(Sub(g)
                    ' A weakened enemy with a shot of the player's on its way to it.
                    Dim world As World = g.Scene.Map, player As PlayerShip = world.GetPlayer()
                    Dim enemy As SpaceObject = world.Entities.GetOpponents(world.PlayerSpawn).First(Function(unit) unit.IsAlive() AndAlso Not TypeOf unit Is Projectile)
                    enemy.ApplyDamage(enemy.GetHealth() - 1, Nothing, 0, "")
                    Dim toEnemy As Vector3 = Vector3.Normalize(enemy.GetPosition() - player.GetPosition())
                    Projectile.Create(world, player, enemy.GetPosition() - toEnemy * 30, toEnemy, 50, False, 1)
                End Sub) _
           .WaitFor(Function(g) listen(g) AndAlso groups.Contains(shot) AndAlso groups.Contains(explosion) AndAlso music.Contains(firstTrack)) _
           .Tap(Keys.Escape, Keys.Down, Keys.Down, Keys.Down, Keys.Down, Keys.Down, Keys.Down, Keys.Enter) _
           .WaitFor(Function(g) g.Scene.Controllers(0).GetSceneController().GetMode() = SceneController.Mode.Options) _
           .Tap(Keys.Down, Keys.Down, Keys.Down, Keys.Enter) _
           .Act(Sub(g) Assert.False(HighScoreManager._gameOptions.music)) _
           .Tap(Keys.Escape, Keys.Enter) _
           .WaitFor(Function(g) g.Scene.Controllers(0).GetSceneController().GetMode() = SceneController.Mode.Closed) _
           .Act(Sub(g) music.Clear()) _
           .WaitFor(Function(g)
                        listen(g)
                        quietSteps += 1
                        Return quietSteps = 20
                    End Function) _
           .Act(Sub(g)
                    Assert.Empty(music)
                    HighScoreManager._gameOptions.music = True
                    g.Exit()
                End Sub)
        run.Run()
    End Sub

End Class
