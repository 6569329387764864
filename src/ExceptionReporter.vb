''' <summary>
''' Reports exceptions raised by the game.
''' </summary>
Module ExceptionReporter

    Friend Game As MainGame

    Private Function FormatException(ByVal ex As Exception) As String
        ' Puts a looked-up string before the message and another before the stack trace.
        Return StringResolver.Lookup(1016144028) & ex.Message & StringResolver.Lookup(1016144046) & ex.StackTrace
    End Function

End Module
