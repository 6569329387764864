Imports Coniclysm.HighScores

''' <summary>
''' Stand-in for the game's online high-score server, which can't be had here. It answers the game's client
''' (HighScoreService) over the game's own TcpServer: every packet carries PacketBuffer's checksum and starts with a
''' RandomNames.MessageType byte. A client sends ES_HEADER with the protocol version 2 and is sent ES_CHALLENGE with a
''' seed; it must answer with RandomNames.GenerateNumbers(seed), and is told ES_CONNECTED True or False. Only then does it
''' get the table (ES_GETSCORE), its player's entry (ES_GETSCOREPLAYER) or submit an entry (ES_ADDSCORE). Scores are kept
''' in memory, in one CHighScores table of the game's size.
''' </summary>
Friend NotInheritable Class ScoreServer
    Private Const ProtocolVersion As Integer = 2
    Private Const MaxConnections As Integer = 16
    ''' <summary> Bounds the players whose last entry is kept for ES_GETSCOREPLAYER. </summary>
    Private Const MaxPlayers As Integer = 1000

    Private _listener As New TcpServer()
    Private _table As New CHighScores(CHighScores.ESort.score, 10)
    ''' <summary> The last entry each player (by address) submitted. </summary>
    Private _players As New Dictionary(Of String, CEntryData)()
    Private _random As New Random()

    Friend Sub Start(ByVal address As String, ByVal port As Integer)
        AddHandler _listener.ClientAccepted, AddressOf OnClientAccepted
        AddHandler _listener.MessageReceived, AddressOf OnMessage
        _listener.StartOn(address, port, MaxConnections)
    End Sub

    ''' <summary> Polls the listener until keepGoing answers False, then stops it. </summary>
    Friend Sub Serve(ByVal keepGoing As Func(Of Boolean))
        Do While keepGoing()
            _listener.Poll()
            Threading.Thread.Sleep(1)
        Loop
        _listener.Stop()
    End Sub

    Private Sub OnClientAccepted(ByVal client As TcpServer.ClientConnection)
        ' A client that is gone already has no address; its session is never used.
        Dim endPoint As Net.IPEndPoint = client.GetWrapper().GetRemoteEndPoint()
        client.Tag = New Session With {.Player = If(endPoint Is Nothing, "", endPoint.Address.ToString())}
    End Sub

    ''' <summary>
    ''' A packet whose checksum fails, that comes out of order or can't be read closes the connection.
    ''' </summary>
    Private Sub OnMessage(ByVal client As TcpServer.ClientConnection, ByVal packet As PacketBuffer)
        Dim session As Session = CType(client.Tag, Session)
        Try
            If Not packet.VerifyChecksum(True) Then
                Throw New InvalidOperationException("checksum")
            End If
            Dim kind As RandomNames.MessageType = CType(packet.ReadByteTraced(), RandomNames.MessageType)
            If kind = RandomNames.MessageType.ES_HEADER Then
                If packet.ReadInt32() <> ProtocolVersion Then
                    Reply(client, RandomNames.MessageType.ES_CONNECTED, Sub(p) p.WriteBoolean(False))
                    Throw New InvalidOperationException("version")
                End If
                session.Challenge = _random.Next(0, Integer.MaxValue - 2)
                session.Challenged = True
                Reply(client, RandomNames.MessageType.ES_CHALLENGE, Sub(p) p.WriteInt32(session.Challenge))
            ElseIf kind = RandomNames.MessageType.ES_CHALLENGE AndAlso session.Challenged Then
                session.Verified = AnswersChallenge(packet, session.Challenge)
                Reply(client, RandomNames.MessageType.ES_CONNECTED, Sub(p) p.WriteBoolean(session.Verified))
                If Not session.Verified Then Throw New InvalidOperationException("challenge")
            ElseIf Not session.Verified Then
                Throw New InvalidOperationException("not connected")
            ElseIf kind = RandomNames.MessageType.ES_GETSCORE Then
                Reply(client, kind, Sub(p) _table.Write(p))
            ElseIf kind = RandomNames.MessageType.ES_GETSCOREPLAYER Then
                Reply(client, kind, Sub(p) PlayerEntry(session.Player).Write(p))
            ElseIf kind = RandomNames.MessageType.ES_ADDSCORE Then
                Dim entry As New CEntryData(packet)
                Dim index As Integer = _table.Add(entry)
                If Not _players.ContainsKey(session.Player) AndAlso _players.Count >= MaxPlayers Then
                    _players.Remove(_players.Keys.First())
                End If
                _players(session.Player) = entry
                Console.WriteLine("Score " & entry.Score & " from " & session.Player & ", place " & index)
                Reply(client, kind, Sub(p)
                                        p.WriteInt32(index)
                                        _table.Write(p)
                                    End Sub)
            Else
                Throw New InvalidOperationException("message " & kind)
            End If
        Catch ex As Exception
            client.GetWrapper().Disconnect(ex.Message)
        End Try
    End Sub

    ''' <summary> The answer is every number GenerateNumbers gives for the seed, as Int32s, and nothing else. </summary>
    Private Shared Function AnswersChallenge(ByVal packet As PacketBuffer, ByVal challenge As Integer) As Boolean
        Dim expected As Integer() = RandomNames.GenerateNumbers(challenge)
        If packet.GetLength() - packet.GetPosition() <> expected.Length * 4 Then Return False
        For i As Integer = 0 To expected.Length - 1
            If packet.ReadInt32() <> expected(i) Then Return False
        Next
        Return True
    End Function

    ''' <summary>
    ''' The player's last submitted entry; a player who has submitted none gets a named placeholder, as the client
    ''' makes one.
    ''' </summary>
    Private Function PlayerEntry(ByVal player As String) As CEntryData
        If Not _players.ContainsKey(player) Then
            Return New CEntryData(RandomNames.GenerateName(), RandomNames.GenerateName(), 40)
        End If
        Return _players(player)
    End Function

    Private Shared Sub Reply(ByVal client As TcpServer.ClientConnection, ByVal kind As RandomNames.MessageType, ByVal writeBody As Action(Of PacketBuffer))
        Dim packet As New PacketBuffer()
        packet.WriteByte(CByte(kind))
        writeBody(packet)
        client.GetWrapper().SendPacket(packet.CloneWithChecksum())
    End Sub

    Private NotInheritable Class Session
        Public Player As String
        Public Challenge As Integer
        Public Challenged As Boolean
        Public Verified As Boolean
    End Class
End Class
