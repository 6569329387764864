''' <summary>
''' Wraps a UdpClient and a fixed array of connection slots, and reports traffic through events.
''' Bind listens on a local port, and Connect sets a default remote host. Send goes to that default
''' remote, while each Connection sends to its own endpoint through the same socket. Both paths
''' prefix the packet with its length, return False if the socket throws, and add the sent size to
''' running totals; the connection path also updates the host's totals. Close releases the socket
''' and clears every slot.
''' </summary>
Friend NotInheritable Class UdpHost
	Private _client As System.Net.Sockets.UdpClient
	Private _connections() As Connection
	Private _capacity As Integer = 0
	Private _totalReceived As ULong
	Private _lastPacketSize As Integer
	Private _totalSent As ULong
	Private _lastSentSize As Integer

	Public Event ClientConnected As ConnectionHandler
	Public Event ClientDisconnected As DisconnectionHandler
	Public Event ClientReceived As MessageHandler
	Public Event BytesReceived As DataHandler
	Public Event BytesSent As DataSentHandler

	Public Sub New(ByVal capacity As Integer)
		' ReDim takes an upper bound, so capacity - 1 gives exactly capacity slots; capacity 8
		' gives indices 0 to 7.
		ReDim Me._connections(capacity - 1)
		Me._capacity = capacity
	End Sub
	Public Sub Bind(ByVal port As Integer)
		Me._client = New System.Net.Sockets.UdpClient(port)
	End Sub
	Public Sub Connect(ByVal hostName As String, ByVal port As Integer)
		Me._client = New System.Net.Sockets.UdpClient(hostName, port)
	End Sub
	Public Sub SetCapacity(ByVal capacity As Integer)
		Me._capacity = capacity
	End Sub
	Public Function CountConnections() As Integer
		Dim first As Integer = 0
		Dim count As Integer
		' Empty slots are Nothing, so only filled ones are counted; with slots 0 and 2 filled out
		' of 4, the count is 2.
		For index = first To UBound(Me._connections)
			If Me._connections(index) IsNot Nothing Then
				count += 1
			End If
		Next
		Return count
	End Function

	Private Sub OnClientReceived(ByVal sender As Object, ByVal e As EntityEventArgs)
		' Turns a sender and event-args pair into the typed event, casting the sender to
		' Connection.
		RaiseEvent ClientReceived(CType(sender, Connection), e.GetEntity())
	End Sub

	Private Sub OnBytesReceived(ByVal sender As Object, ByVal e As StepEventArgs)
		RaiseEvent BytesReceived(CType(sender, Connection), e.GetTimestamp(), e.GetFrame())
	End Sub

	Private Sub OnBytesSent(ByVal sender As Object, ByVal e As StepEventArgs)
		RaiseEvent BytesSent(CType(sender, Connection), e.GetTimestamp(), e.GetFrame())
	End Sub

	Public Function Send(ByVal packet As PacketBuffer) As Boolean
		' The bytes put on the wire are the packet with a length prefix.
		Dim data As Byte() = packet.CopyWithLengthPrefix().ToByteArray()

		Try
			Me._client.Send(data, data.Length)
		Catch ex As Exception
			' On failure, nothing is counted and no event is raised.
			Return False
		End Try

		Me._lastSentSize = data.Length
		Me._totalSent += Me._lastSentSize
		' No Connection is involved in this path, so the event passes Nothing.
		RaiseEvent BytesSent(Nothing, Me._totalSent, Me._lastSentSize)
		Return True
	End Function

	Public Function SendTo(ByRef index As Integer, ByVal packet As PacketBuffer) As Boolean
		Return Me._connections(index).Send(packet)
	End Function

	Public Function GetConnections() As Connection()
		Return Me._connections
	End Function
	' Closes network and all sockets
	Public Sub Close()
		If Me._client IsNot Nothing Then
			Me._client.Close()
			' Clearing the field lets a second Close skip the socket.
			Me._client = Nothing
		End If

		' Slots are only set to Nothing; no message is sent to the remote side.
		For index = 0 To UBound(Me._connections)
			Me.RemoveConnection(index)
		Next
	End Sub

	Public Sub RemoveConnection(ByVal index As Integer)
		Me._connections(index) = Nothing
	End Sub

	Public NotInheritable Class Connection
		Private _host As UdpHost
		Private _index As Integer
		Private _totalReceived As ULong
		Private _lastReceivedSize As Integer
		Private _totalSent As ULong
		Private _lastSentSize As Integer
		Private _framer As MessageFramer
		Private _endPoint As System.Net.IPEndPoint
		Private _connectedAt As Date
		Private _messageHandler As EventHandler(Of EntityEventArgs)
		Private _receivedHandler As EventHandler(Of StepEventArgs)
		Private _sentHandler As EventHandler(Of StepEventArgs)
		Public Tag As Object

		Public Sub Disconnect()
			' Removes itself from the host by its stored index.
			Me._host.RemoveConnection(Me._index)
		End Sub
		Public Function GetIndex() As Integer
			Return Me._index
		End Function

		Public Function GetEndPoint() As System.Net.IPEndPoint
			Return Me._endPoint
		End Function
		Public Function GetConnectedAt() As Date
			Return Me._connectedAt
		End Function
		Public Function Send(ByVal packet As PacketBuffer) As Boolean
			Dim data As Byte() = packet.CopyWithLengthPrefix().ToByteArray()

			Try
				' Uses the host's socket, addressed to this connection's endpoint.
				Me._host._client.Send(data, data.Length, Me.GetEndPoint())
			Catch ex As Exception
				Return False
			End Try

			Me._lastSentSize = data.Length
			Me._totalSent += Me._lastSentSize
			' The host totals also grow, so they cover both send paths.
			Me._host._lastSentSize = Me._lastSentSize

			Me._host._totalSent += Me._lastSentSize
			' The connection's own running total and this send's size go to the sent handler.
			Me._sentHandler.Invoke(Me, New StepEventArgs(Me._totalSent, Me._lastSentSize))

			Return True
		End Function

	End Class

	Public Delegate Sub ConnectionHandler(ByVal connection As Connection)
	Public Delegate Sub DisconnectionHandler(ByVal connection As Connection)
	Public Delegate Sub DataHandler(ByVal connection As Connection, ByVal total As ULong, ByVal size As Integer)
	Public Delegate Sub MessageHandler(ByVal connection As Connection, ByVal packet As PacketBuffer)
	Public Delegate Sub DataSentHandler(ByVal connection As Connection, ByVal total As ULong, ByVal size As Integer)

End Class
