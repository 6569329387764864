''' <summary>
''' Reports exceptions raised by the game.
''' </summary>
Module ExceptionReporter

    Friend Game As MainGame

    ''' <summary>
    ''' Starts the game. Code run while it loads reads Game, so Game is set before Run.
    ''' </summary>
    Sub Main()
        Try
            Game = New MainGame
            Game.Run()
        Catch ex As Exception
            ' Standard error rather than a dialog: under Xvfb a dialog would wait for a click nobody can give.
            Console.Error.WriteLine(FormatException(ex))
            Environment.ExitCode = 1
        End Try
    End Sub

    Private Function FormatException(ByVal ex As Exception) As String
        ' Puts a looked-up string before the message and another before the stack trace.
        Return StringResolver.Lookup(1016144028) & ex.Message & StringResolver.Lookup(1016144046) & ex.StackTrace
    End Function

End Module
