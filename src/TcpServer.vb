' Runs a non-blocking TCP listener and keeps accepted connections in numbered slots of a
' SparseList, passing their messages and disconnections on as server events. After StartLocal,
' StartOn or StartListening, the caller must call Poll regularly. Each Poll accepts at most one
' pending connection and then has every live connection read its data. Each ClientConnection
' remembers its slot number, which OnClientDisconnected uses to empty that slot before raising
' ClientClosed. Stop disconnects every client, empties the slots and closes the listener.
Imports System.Net
Imports System.Net.Sockets


Friend NotInheritable Class TcpServer
    Private myTCPSocket As Socket
    Private clients As SparseList(Of ClientConnection)
    Public Event MessageReceived As ClientMessageHandler
    Public Event ClientAccepted As ClientAcceptHandler
    Public Event ClientClosed As ClientCloseHandler

    Public Sub New()
        clients = New SparseList(Of ClientConnection)(0)
    End Sub
    Public Shared Function GetLocalAddress() As IPAddress
        ' Returns the first IPv4 address of the host; if there is none, it returns the last
        ' address listed, or Nothing when the list is empty.
        Dim strHostName As String = Dns.GetHostName()
        Dim ip As IPAddress = Nothing
        Dim i As Integer
        For i = 0 To Dns.GetHostEntry(strHostName).AddressList.Length - 1
            ip = Dns.GetHostEntry(strHostName).AddressList(i)
            If ip.AddressFamily = AddressFamily.InterNetwork Then
                Return ip
            End If
        Next
        Return ip
    End Function
    Public Sub StartLocal(ByVal localPORT As Integer, ByVal maxConnections As Integer)
        StartListening(GetLocalAddress(), localPORT, maxConnections)
    End Sub
    Public Sub StartOn(ByVal ipAddressSTR As String, ByVal localPORT As Integer, ByVal maxConnections As Integer)
        Dim myIpAddress As IPAddress = IPAddress.Parse(ipAddressSTR)
        StartListening(myIpAddress, localPORT, maxConnections)
    End Sub
    Public Sub StartListening(ByVal address As IPAddress, ByVal localPORT As Integer, ByVal maxConnections As Integer)
        ' The slot list is sized by maxConnections, which also becomes the listen backlog.
        clients = New SparseList(Of ClientConnection)(maxConnections)
        Dim endPoint As IPEndPoint = New IPEndPoint(address, localPORT)
        myTCPSocket = New Socket(AddressFamily.InterNetwork, SocketType.Stream, ProtocolType.Tcp)
        myTCPSocket.Bind(endPoint)
        myTCPSocket.Listen(maxConnections)
        ' Non-blocking mode lets AcceptPending poll without stalling the caller.
        myTCPSocket.Blocking = False
    End Sub
    Public Sub [Stop]()
        Dim n As Integer
        ' Each live connection is told to disconnect, with a fixed reason string, before the slots
        ' are replaced by an empty list.
        For n = clients.MinIndex() To clients.MaxIndex() Step 1
            If clients.GetItem(n) IsNot Nothing Then
                clients.GetItem(n).GetWrapper().Disconnect("BySERVERSHUTDOWN")
            End If
        Next
        clients = New SparseList(Of ClientConnection)(0)
        If myTCPSocket IsNot Nothing Then
            myTCPSocket.Close()
            myTCPSocket = Nothing
        End If
    End Sub
    Public Function IsListening() As Boolean
        Return myTCPSocket IsNot Nothing
    End Function
    Public Sub Poll()
        AcceptPending()
        Dim n As Integer
        For n = clients.MinIndex() To clients.MaxIndex() Step 1
            If clients.GetItem(n) IsNot Nothing Then
                clients.GetItem(n).GetWrapper().ReceiveData()
            End If
        Next
    End Sub
    Public Sub AcceptPending()
        Dim s As Socket = Nothing
        Try
            ' Waits one microsecond; the listener reads as readable when a connection is waiting.
            If myTCPSocket.Poll(1, SelectMode.SelectRead) Then
                s = myTCPSocket.Accept()
            End If
        Catch ex As System.Net.Sockets.SocketException
            s = Nothing
            Return
        Catch ex As System.Exception
            Me.Stop()
            Return
        End Try
        If s Is Nothing Then
            Return
        End If
        Dim nextInt As Integer = clients.FirstFree()
        ' When FirstFree gives a negative result, the accepted socket is closed at once and the
        ' peer is dropped.
        If nextInt >= 0 Then
            clients.SetItem(nextInt, New ClientConnection(nextInt, s))
            ' Handlers are attached before ClientAccepted is raised, so the connection's events
            ' are already routed when subscribers first see it.
            AddHandler clients.GetItem(nextInt).Disconnected, AddressOf OnClientDisconnected
            AddHandler clients.GetItem(nextInt).MessageReceived, AddressOf OnClientMessage
            RaiseEvent ClientAccepted(clients.GetItem(nextInt))
        Else
            s.Close()
        End If
    End Sub
    Private Sub OnClientDisconnected(ByVal sender As ClientConnection)
        ' Relies on the connection's index matching its slot, as set in AcceptPending.
        clients.SetItem(sender.GetIndex(), Nothing)
        RaiseEvent ClientClosed(sender)
    End Sub
    Private Sub OnClientMessage(ByVal sender As ClientConnection, ByVal receivedObject As PacketBuffer)
        RaiseEvent MessageReceived(sender, receivedObject)
    End Sub
    Public Function GetClients() As SparseList(Of ClientConnection)
        Return clients
    End Function
    Public Function TotalBytesIn() As Integer
        Dim total As Integer
        Dim n As Integer
        ' Sums only connections still in a slot, so bytes from closed connections no longer count.
        For n = clients.MinIndex() To clients.MaxIndex() Step 1
            If clients.GetItem(n) IsNot Nothing Then
                total += clients.GetItem(n).GetWrapper().GetBytesReceived()
            End If
        Next
        Return total
    End Function
    Public Function TotalBytesOut() As Integer
        Dim total As Integer
        Dim n As Integer
        For n = clients.MinIndex() To clients.MaxIndex() Step 1
            If clients.GetItem(n) IsNot Nothing Then
                total += clients.GetItem(n).GetWrapper().GetBytesSent()
            End If
        Next
        Return total
    End Function

    ''' <summary>
    ''' Pairs a slot number and caller data in Tag with a SocketClient, re-raising its packet and
    ''' disconnect events with itself as sender.
    ''' </summary>
    Public NotInheritable Class ClientConnection
        Private index As Integer
        Private WithEvents myTCPClient As SocketClient
        Public Tag As Object
        Public Event MessageReceived As MessageHandler
        Public Event Disconnected As DisconnectHandler

        Public Sub New(ByVal _index As Integer, ByVal soc As Socket)
            index = _index
            myTCPClient = New SocketClient(soc)
        End Sub
        Public Function GetIndex() As Integer
            Return index
        End Function
        Public Function GetWrapper() As SocketClient
            Return myTCPClient
        End Function
        Private Sub OnSocketDisconnected(ByVal reason As String) Handles myTCPClient.Disconnected
            RaiseEvent Disconnected(Me)
        End Sub
        Private Sub OnPacketReceived(ByVal packet As PacketBuffer) Handles myTCPClient.PacketReceived
            RaiseEvent MessageReceived(Me, packet)
        End Sub

        Public Delegate Sub DisconnectHandler(ByVal sender As ClientConnection)
        Public Delegate Sub MessageHandler(ByVal sender As ClientConnection, ByVal transmitted As PacketBuffer)
    End Class

    Public Delegate Sub ClientMessageHandler(ByVal sender As ClientConnection, ByVal transmitted As PacketBuffer)
    Public Delegate Sub ClientAcceptHandler(ByVal sender As ClientConnection)
    Public Delegate Sub ClientCloseHandler(ByVal sender As ClientConnection)
End Class
