' Wraps a TCP socket for message traffic. It connects either by host name or address, or wraps a
' socket that is already connected. ReceiveData polls for readable bytes, feeds them to a
' MessageFramer, and raises PacketReceived for each complete message. SendPacket writes a
' length-prefixed copy. Any socket error goes through Disconnect, which closes the socket and
' raises Disconnected with the error text. The socket stays non-blocking between calls; blocking
' is turned on only around polls and sends.
Imports System.Net.Sockets
Imports System.Net

Friend NotInheritable Class SocketClient
    Private _socket As Socket
    Private _framer As MessageFramer
    ''' <summary>
    ''' These totals build up over the object's life and Disconnect does not reset them.
    ''' </summary>
    Private _bytesSent As ULong
    Private _bytesReceived As ULong
    Public Event Disconnected As DisconnectHandler
    Public Event PacketReceived As PacketHandler
    Public Event Connected As ConnectHandler

    Public Sub New(ByVal Connection As Socket)
        _framer = New MessageFramer
        ' The socket is assumed to be connected already. It is only switched to non-blocking.
        _socket = Connection
        ConfigureConnection()
        RaiseEvent Connected()
    End Sub

    Public Sub New()
        _framer = New MessageFramer
    End Sub

    Private Sub ConfigureConnection()
        _socket.Blocking = False
    End Sub

    Public Function CheckConnection() As Boolean
        If _socket Is Nothing Then Return False
        _socket.Blocking = True
        ' A readable poll with zero bytes available means the peer has closed. The client then
        ' disconnects with an empty reason and leaves blocking on.
        If _socket.Connected AndAlso ((_socket.Poll(1, SelectMode.SelectRead) And (_socket.Available = 0))) Then
            Disconnect(String.Empty)
            Return False
        End If
        _socket.Blocking = False
        Return True
    End Function

    Public Function ConnectToHost(ByVal Serverip As String, ByVal ServerPort As Integer) As Boolean
        Try
            ' Only the first resolved address is tried. A failed lookup returns False; a failed
            ' connect also raises Disconnected.
            Return ConnectToAddress(Dns.GetHostEntry(Serverip).AddressList(0), ServerPort)
        Catch
            Return False
        End Try
    End Function

    Public Function ConnectToAddress(ByVal Serverip As IPAddress, ByVal ServerPort As Integer) As Boolean
        _socket = New Socket(Serverip.AddressFamily, SocketType.Stream, ProtocolType.Tcp)

        Try
            _socket.Connect(New IPEndPoint(Serverip, ServerPort))
        Catch [Error] As Exception
            ' Disconnected is raised with the error message even though Connected never fired.
            Disconnect([Error].Message)
            Return False
        End Try

        ' Connected is raised while the socket is still blocking; ConfigureConnection runs after
        ' the handlers.
        RaiseEvent Connected()

        ConfigureConnection()
        Return True
    End Function

    Public Sub Disconnect(ByVal Reason As String)
        ' Once the socket is Nothing, later calls do nothing, so Disconnected is raised only once
        ' per socket.
        If _socket Is Nothing Then
            Return
        End If
        Try
            ' Shutdown errors are ignored so that the socket is still closed and released.
            _socket.Shutdown(SocketShutdown.Receive)
        Catch
        End Try
        _socket.Close()
        _socket = Nothing
        RaiseEvent Disconnected(Reason)
    End Sub

    Public Sub ReceiveData()
        If Not CheckConnection() Then
            Return
        End If
        If _socket.Available > 0 Then
            Dim ReceiveBuffer As Byte() = New Byte(_socket.Available - 1) {}
            Dim ReceivedSize As Integer

            Try
                ReceivedSize = _socket.Receive(ReceiveBuffer, ReceiveBuffer.Length, SocketFlags.None)
            Catch [error] As Exception
                Disconnect([error].Message)
                Return
            End Try

            _bytesReceived += ReceivedSize

            ' The framer keeps partial messages across calls. The loop raises one PacketReceived
            ' per complete message, in arrival order.
            _framer.AppendBytes(ReceiveBuffer)

            Do While _framer.HasCompleteMessage()
                Dim p As PacketBuffer = _framer.Dequeue()

                RaiseEvent PacketReceived(p)
            Loop
        End If
    End Sub

    Public Function SendPacket([Message] As PacketBuffer) As Boolean
        ' Sends a length-prefixed copy, leaving Message itself unchanged. Returns True only when
        ' the whole framed buffer was accepted. Blocking mode is switched on only around the sends.
        Dim Framed As PacketBuffer = [Message].CopyWithLengthPrefix()
        Dim SendCount As Integer
        Dim Data As Byte() = Framed.ToByteArray()

        Try
            _socket.Blocking = True
            Do While SendCount < Framed.GetLength()
                ' Send may accept fewer bytes than asked for. SendCount is both the running total
                ' and the offset for the next call.
                SendCount += _socket.Send(Data, SendCount, Framed.GetLength() - SendCount, SocketFlags.None)
            Loop
            _socket.Blocking = False
        Catch [Error] As Exception
            Disconnect([Error].Message)
            Return False
        End Try
        _bytesSent += SendCount

        Return SendCount = Framed.GetLength()
    End Function

    Public Function GetBytesReceived() As Integer
        Return CInt(_bytesReceived)
    End Function

    Public Function GetBytesSent() As Integer
        Return CInt(_bytesSent)
    End Function
    Public Function GetRemoteEndPoint() As IPEndPoint
        If Not CheckConnection() Then
            Return Nothing
        End If
        Return CType(_socket.RemoteEndPoint, IPEndPoint)
    End Function

    Public Delegate Sub PacketHandler(ByVal p0 As PacketBuffer)
    Public Delegate Sub DisconnectHandler(ByVal p0 As String)
    Public Delegate Sub ConnectHandler()
End Class
