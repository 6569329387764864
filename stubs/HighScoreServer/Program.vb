''' <summary>
''' Starts the stand-in for the game's online high-score server (see ScoreServer):
''' HighScoreServer.exe [address [port]], by default 127.0.0.1 and 2025, the port the game's client uses. It runs until
''' it is stopped (Ctrl+C).
''' </summary>
Friend Module Program

    Friend Sub Main(ByVal args As String())
        Dim address As String = If(args.Length > 0, args(0), "127.0.0.1")
        Dim port As Integer = If(args.Length > 1, CInt(args(1)), 2025)
        Dim server As New ScoreServer()
        server.Start(address, port)
        Console.WriteLine("High-score stand-in listening on " & address & ":" & port)
        server.Serve(Function() True)
    End Sub

End Module
