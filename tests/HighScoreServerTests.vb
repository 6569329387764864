Imports Coniclysm.HighScores
Imports Xunit

''' <summary>
''' The online high scores through HighScoreManager, as the Results screen calls them (RefreshScores on entering,
''' SubmitScore on leaving the summary, GetStoredEntry), against the stand-in server (stubs/HighScoreServer) on loopback
''' and with no server. The client runs in an AppDomain of its own, whose config holds the setting that points it at
''' 127.0.0.1 (appSettings HighScoreHost, HighScorePort).
''' </summary>
Public Class HighScoreServerTests

    <Fact>
    Public Sub ScoreSubmittedToTheStandInShowsInTheOnlineListAndAsTheStoredEntry()
        Dim port As Integer = FreePort()
        Dim server As New ScoreServer()
        server.Start("127.0.0.1", port)
        Dim stopped As New Threading.ManualResetEventSlim()
        Dim serving As New Threading.Thread(Sub() server.Serve(Function() Not stopped.IsSet))
        serving.Start()
        Try
            Assert.Equal({"0", "1 Ann 1000", "Ann 1000"}, RunClient(port))
        Finally
            stopped.Set()
            serving.Join(5000)
        End Try
    End Sub

    <Fact>
    Public Sub WithNoServerTheResultsScreenHasNoOnlineListAndTheGameGoesOn()
        Dim watch As Diagnostics.Stopwatch = Diagnostics.Stopwatch.StartNew()
        Dim outcome As String() = RunClient(FreePort())
        ' No place, no list (the Results screen shows its message instead), and the client's placeholder entry.
        Assert.Equal("-1", outcome(0))
        Assert.Equal("no list", outcome(1))
        Assert.NotEqual("Ann 1000", outcome(2))
        Assert.True(watch.Elapsed.TotalSeconds < 5)
    End Sub

    Private Shared Function FreePort() As Integer
        Dim probe As New Net.Sockets.TcpListener(Net.IPAddress.Loopback, 0)
        probe.Start()
        Dim port As Integer = CType(probe.LocalEndpoint, Net.IPEndPoint).Port
        probe.Stop()
        Return port
    End Function

    Private Shared Function RunClient(port As Integer) As String()
        SaveFolder.Prepare()
        Dim config As String = IO.Path.GetTempFileName()
        IO.File.WriteAllText(config, "<configuration><appSettings><add key=""HighScoreHost"" value=""127.0.0.1"" />" &
                                     "<add key=""HighScorePort"" value=""" & port & """ /></appSettings></configuration>")
        Dim setup As New AppDomainSetup With {.ConfigurationFile = config,
                                              .ApplicationBase = IO.Path.GetDirectoryName(GetType(OnlineScoresClient).Assembly.Location)}
        Dim domain As AppDomain = AppDomain.CreateDomain("HighScoreClient", Nothing, setup)
        Try
            Dim client As Object = domain.CreateInstanceAndUnwrap(GetType(OnlineScoresClient).Assembly.FullName, GetType(OnlineScoresClient).FullName)
            Return CType(client, OnlineScoresClient).Run()
        Finally
            AppDomain.Unload(domain)
            IO.File.Delete(config)
        End Try
    End Function

End Class

''' <summary>
''' Runs in the client's AppDomain: the Results screen's calls with a score of 1000 for "Ann"; answers the submit's
''' place, the online list after it ("no list" when there is none) and the stored entry.
''' </summary>
Public NotInheritable Class OnlineScoresClient
    Inherits MarshalByRefObject

    Public Function Run() As String()
        Dim entry As New CEntryData("Ann", "Boss", 40)
        entry.AddGatesDestroyed()
        HighScoreManager.RefreshScores()
        Dim place As Integer = HighScoreManager.SubmitScore(entry)
        Dim online As CHighScores = HighScoreManager._currentHighScores
        Dim stored As CEntryData = HighScoreManager.GetStoredEntry()
        HighScoreManager._highScoreStore.Disconnect()
        Return {CStr(place), If(online Is Nothing, "no list", online.Count & " " & online(0).Name & " " & online(0).Score),
                stored.Name & " " & stored.Score}
    End Function

End Class
