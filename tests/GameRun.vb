Imports Microsoft.Xna.Framework.Input

''' <summary>
''' Runs the game from its start, as Sub Main does (ExceptionReporter.Game = New MainGame, then Run), and plays a script
''' against it once GameHost has loaded: each step waits for a condition and then taps keys, fed to the stand-in as the
''' window's key events feed it. The script ends the game with Exit; a step that waits too long fails the run.
''' </summary>
Friend NotInheritable Class GameRun

    Private ReadOnly _steps As New List(Of Func(Of MainGame, Boolean))
    Private _updates As Integer
    Private _timeout As Integer = 3000
    Private _failure As String

    ''' <summary>Waits until the condition holds.</summary>
    Friend Function WaitFor(condition As Func(Of MainGame, Boolean)) As GameRun
        _steps.Add(condition)
        Return Me
    End Function

    ''' <summary>Runs an action once, when the steps before it are done.</summary>
    Friend Function Act(action As Action(Of MainGame)) As GameRun
        _steps.Add(Function(game)
                       action(game)
                       Return True
                   End Function)
        Return Me
    End Function

    ''' <summary>Presses the keys one after another, each held for two updates and let go for two.</summary>
    Friend Function Tap(ParamArray keys As Keys()) As GameRun
        For Each key In keys
            Hold(key, 2)
        Next
        Return Me
    End Function

    ''' <summary>Holds a key down for a number of updates, then lets go of it for two.</summary>
    Friend Function Hold(key As Keys, updates As Integer) As GameRun
        Dim count As Integer = 0
        _steps.Add(Function(game)
                       count += 1
                       If count = 1 Then InputSource.KeyDown(key)
                       If count = updates + 1 Then InputSource.KeyUp(key)
                       Return count >= updates + 3
                   End Function)
        Return Me
    End Function

    ''' <summary>Lets the game run a number of updates.</summary>
    Friend Function Wait(updates As Integer) As GameRun
        Dim count As Integer = 0
        _steps.Add(Function(game)
                       count += 1
                       Return count >= updates
                   End Function)
        Return Me
    End Function

    ''' <summary>Starts the game and plays the script until the game ends; fails when a step waits too long.</summary>
    Friend Function Run() As MainGame
        SaveFolder.Prepare()
        InputSource.ReleaseAll()
        ExceptionReporter.Game = New MainGame()
        Dim game As MainGame = ExceptionReporter.Game
        Dim stepIndex As Integer = 0
        game.AddUpdating(Sub()
                             _updates += 1
                             If _updates > _timeout Then
                                 _failure = "step " & stepIndex & " still waiting after " & _timeout & " updates"
                                 game.Exit()
                             ElseIf stepIndex < _steps.Count AndAlso game.Scene IsNot Nothing AndAlso game.Scene.IsEnabled() Then
                                 If _steps(stepIndex)(game) Then stepIndex += 1
                             End If
                         End Sub)
        game.Run()
        InputSource.ReleaseAll()
        Xunit.Assert.True(_failure Is Nothing, _failure)
        ' The script's last step is the one that makes the game quit, so the game may end while it runs.
        Xunit.Assert.True(stepIndex >= _steps.Count - 1, "the game ended at step " & stepIndex & " of " & _steps.Count)
        Return game
    End Function

End Class

''' <summary>
''' The save folder of a machine the game has started on before. On a machine it has never started on, the game's first
''' start writes options.dat, whose XML declaration is made from two hidden strings; their placeholder tokens are no XML
''' version, so that first write fails (see the README). The tests start from the state a start leaves behind.
''' </summary>
Friend Module SaveFolder
    Friend Sub Prepare()
        Dim folder As String = Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData) & StringResolver.Lookup(1016160413)
        IO.Directory.CreateDirectory(folder)
        Dim options As String = IO.Path.Combine(folder, "options.dat")
        If Not IO.File.Exists(options) Then IO.File.WriteAllText(options, "")
    End Sub
End Module
