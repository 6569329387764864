''' <summary>
''' Blocking client for a remote high-score server. Each public query first ensures a connection,
''' whose handshake is answered inside the packet handler. It then writes a message-type byte and
''' payload and pumps the socket for up to 10 seconds until the PacketReceived handler stores the
''' reply in the matching PendingResult and sets its flag. The flag is cleared before each wait and
''' set only by the handler, so set means a reply arrived. A disconnect or failed checksum ends the
''' wait early, and the caller gets a cached or default value.
''' </summary>
Friend NotInheritable Class HighScoreService
	Private m_Query As SocketClient = New SocketClient()
	''' <summary>
	''' The app's config may point the client at another server, such as the stand-in under
	''' stubs/HighScoreServer: appSettings HighScoreHost (and HighScorePort). Without them the
	''' game's own host and port 2025 are used.
	''' </summary>
	Private m_HostSetting As String = System.Configuration.ConfigurationManager.AppSettings("HighScoreHost")
	Private m_PortSetting As String = System.Configuration.ConfigurationManager.AppSettings("HighScorePort")
	Private m_Connected As PendingResult(Of Boolean) = New PendingResult(Of Boolean)(False)
	Private m_HighScores As PendingResult(Of Coniclysm.HighScores.CHighScores) = New PendingResult(Of Coniclysm.HighScores.CHighScores)(Nothing)
	Private m_PlayerHS As PendingResult(Of Coniclysm.HighScores.CEntryData) = New PendingResult(Of Coniclysm.HighScores.CEntryData)(Nothing)
	Private m_AddedIndex As PendingResult(Of Integer) = New PendingResult(Of Integer)(-1)

	Public Sub New()
		' Drops any open connection before the handlers are attached.
		Disconnect()

		AddHandler m_Query.Disconnected, AddressOf m_Query_NetError
		AddHandler m_Query.PacketReceived, AddressOf m_Query_FinishedParsingIncoming

		AchievementData.Initialize()
	End Sub

	Private Sub m_Query_FinishedParsingIncoming(answer As PacketBuffer)
		' A packet failing its checksum is dropped and the connection closed.
		If Not answer.VerifyChecksum(True) Then
			Disconnect()
			Return
		End If

		Dim procType As RandomNames.MessageType = CType(answer.ReadByteTraced(), RandomNames.MessageType)

		Select Case procType
			Case RandomNames.MessageType.ES_CHALLENGE
				' Answers the handshake challenge with numbers derived from it.
				SendChallengeResponse(answer.ReadInt32())
				Exit Select
			Case RandomNames.MessageType.ES_CONNECTED
				m_Connected.SetBusy(True)
				' A false reply closes the connection, so EstablishConnection returns False.
				m_Connected.Value = answer.ReadBoolean()

				If Not m_Connected.Value Then
					Disconnect()
				End If

				Exit Select
			Case RandomNames.MessageType.ES_GETSCOREPLAYER
				m_PlayerHS.SetBusy(True)
				m_PlayerHS.Value = New Coniclysm.HighScores.CEntryData(answer)
				Exit Select
			Case RandomNames.MessageType.ES_GETSCORE
				m_HighScores.SetBusy(True)
				m_HighScores.Value = New Coniclysm.HighScores.CHighScores(answer)
				Exit Select
			Case RandomNames.MessageType.ES_ADDSCORE
				' The reply to AddToScores: the entry's index in the server's table (-1 when the
				' table did not keep it), then the table after the add.
				m_AddedIndex.SetBusy(True)
				m_AddedIndex.Value = answer.ReadInt32()
				' Updates the cached table without setting its flag; AddToScores reads it after
				' its own wait.
				m_HighScores.Value = New Coniclysm.HighScores.CHighScores(answer)
				Exit Select
		End Select
	End Sub

	Private Sub m_Query_NetError(message As String)
		Disconnect()
	End Sub

	''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
	' CONNECTION BLOCK
	Private Function EstablishConnection() As Boolean

		' An open connection skips the handshake.
		If m_Query.CheckConnection() Then
			Return True
		End If

		' Without settings, the host comes from the string table and the port is 2025; the port
		' setting goes through CInt, so a non-numeric value throws.
		If Not m_Query.ConnectToHost(If(m_HostSetting, StringResolver.Lookup(1016182789)), If(m_PortSetting Is Nothing, 2025, CInt(m_PortSetting))) Then
			Return False
		End If

		If Not SendAreYouThereQuery() Then
			Return False
		End If

		' Cleared after the greeting and set by the handler on ES_CONNECTED; the wait ends on that
		' reply, on disconnect, or after 10 s.
		m_Connected.SetBusy(False)
		m_Connected.Value = False

		Dim sched As Integer = System.Environment.TickCount

		Do While (System.Environment.TickCount - sched < 10000) AndAlso IsConnected() AndAlso Not m_Connected.IsBusy()
			PumpNetwork()
		Loop

		If Not m_Connected.Value Then
			Disconnect()
		End If

		Return m_Connected.Value AndAlso IsConnected()
	End Function

	Private Function SendAreYouThereQuery() As Boolean
		Dim query As PacketBuffer = New PacketBuffer()
		query.WriteByte(CByte(RandomNames.MessageType.ES_HEADER))
		query.WriteInt32(2)
		Return SendQuery(query)
	End Function

	Private Function SendChallengeResponse(challenge As Integer) As Boolean
		Dim query As PacketBuffer = New PacketBuffer()
		query.WriteByte(CByte(RandomNames.MessageType.ES_CHALLENGE))
		Dim realParams As Integer() = RandomNames.GenerateNumbers(challenge)
		Dim i As Integer = 0

		Do While i < realParams.Length
			query.WriteInt32(realParams(i))
			i += 1
		Loop

		Return SendQuery(query)
	End Function

	Private Function SendQuery(queryToSend As PacketBuffer) As Boolean
		If Not m_Query.SendPacket(queryToSend.CloneWithChecksum()) Then
			Disconnect()
			Return False
		End If
		Return True
	End Function

	Public Function IsConnected() As Boolean
		Return m_Query.CheckConnection()
	End Function

	Public Sub PumpNetwork()
		If m_Query Is Nothing Then
			Return
		End If
		m_Query.ReceiveData()
	End Sub

	Public Sub Disconnect()
		If m_Query.CheckConnection() Then
			m_Query.Disconnect(StringResolver.Lookup(1016182825))
		End If
	End Sub

	''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
	' GET QUERIES

	Public Function GetEntryData() As Coniclysm.HighScores.CEntryData
		If m_PlayerHS.Value Is Nothing Then
			' Placeholder with generated names, returned whenever the server cannot answer.
			m_PlayerHS.Value = New Coniclysm.HighScores.CEntryData(RandomNames.GenerateName(), RandomNames.GenerateName(), 40)
		End If

		' A reply under 10 s old is served from cache with no request; the stamp starts at
		' DateTime.MinValue, so the first call always asks.
		If (System.DateTime.Now - m_PlayerHS.GetStartedAt()).TotalMilliseconds < 10000 Then
			Return m_PlayerHS.Value
		End If

		If Not EstablishConnection() Then
			' Temporary, from cache
			Return m_PlayerHS.Value
		End If

		Dim query As PacketBuffer = New PacketBuffer()
		query.WriteByte(CByte(RandomNames.MessageType.ES_GETSCOREPLAYER))

		If Not SendQuery(query) Then
			Return m_PlayerHS.Value
		End If

		m_PlayerHS.SetBusy(False)
		Dim sched As Integer = System.Environment.TickCount

		Do While System.Environment.TickCount - sched < 10000 AndAlso IsConnected() AndAlso Not m_PlayerHS.IsBusy()
			PumpNetwork()
		Loop
		Return m_PlayerHS.Value
	End Function

	Public Function GetHighScores() As Coniclysm.HighScores.CHighScores
		If Not EstablishConnection() Then
			Return Nothing
		End If

		Dim query As PacketBuffer = New PacketBuffer()
		query.WriteByte(CByte(RandomNames.MessageType.ES_GETSCORE))

		If Not SendQuery(query) Then
			Return Nothing
		End If

		m_HighScores.SetBusy(False)
		Dim sched As Integer = System.Environment.TickCount

		' On timeout the previous table, or Nothing, comes back.
		Do While System.Environment.TickCount - sched < 10000 AndAlso Not m_HighScores.IsBusy() AndAlso IsConnected()
			PumpNetwork()
		Loop
		Dim hi As Coniclysm.HighScores.CHighScores = m_HighScores.Value
		Return hi
	End Function

	''' <summary>
	''' Sends the entry to the server's table. entryIndex is its place there and newScores the
	''' table after the add; they stay -1 and Nothing when the entry was not kept, when no
	''' connection can be made, or when no reply comes within 10 s.
	''' </summary>
	Public Sub AddToScores(ByVal entry As Coniclysm.HighScores.CEntryData, ByRef entryIndex As Integer, ByRef newScores As Coniclysm.HighScores.CHighScores)
		entryIndex = -1
		newScores = Nothing

		If Not EstablishConnection() Then
			Return
		End If

		Dim query As PacketBuffer = New PacketBuffer()
		query.WriteByte(CByte(RandomNames.MessageType.ES_ADDSCORE))
		entry.Write(query)

		If Not SendQuery(query) Then
			Return
		End If

		m_AddedIndex.SetBusy(False)
		' Cleared so an index from an earlier add is never reported for this one.
		m_AddedIndex.Value = -1
		Dim sched As Integer = System.Environment.TickCount

		Do While System.Environment.TickCount - sched < 10000 AndAlso Not m_AddedIndex.IsBusy() AndAlso IsConnected()
			PumpNetwork()
		Loop

		If m_AddedIndex.IsBusy() AndAlso m_AddedIndex.Value >= 0 Then
			entryIndex = m_AddedIndex.Value
			newScores = m_HighScores.Value
		End If
	End Sub

	''' <summary>
	''' One awaited reply: Value, a flag cleared by waits and set by the handler, and the time the
	''' flag was last set.
	''' </summary>
	Private NotInheritable Class PendingResult(Of T)
		Private m_IsBusy As Boolean
		Public Value As T
		Private m_StartedAt As System.DateTime = System.DateTime.MinValue

		Public Sub New(initialValue As T)
			Me.Value = initialValue
		End Sub

		Public Function IsBusy() As Boolean
			Return m_IsBusy
		End Function

		Public Sub SetBusy(flag As Boolean)
			m_IsBusy = flag
			If m_IsBusy Then
				' The stamp moves only when the flag is set, that is, when a reply arrives.
				m_StartedAt = System.DateTime.Now
			End If
		End Sub

		Public Function GetStartedAt() As System.DateTime
			Return m_StartedAt
		End Function
	End Class
End Class
