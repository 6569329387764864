''' <summary>
''' Reassembles a byte stream into messages, each behind a 4-byte unsigned length as written by
''' CopyWithLengthPrefix. Partial messages stay buffered.
''' </summary>
Friend NotInheritable Class MessageFramer

    ''' <summary> Used to buffer the incoming stream of data. </summary>
    Dim Data As New PacketBuffer

    ''' <summary> Size of the length prefix in front of each message. </summary>
    Public Shared ReadOnly HeaderSize As Integer = 4

    ''' <summary> Resets to handle a new stream of data. </summary>
    Sub Reset()
        Data.Initialize()
    End Sub

    ''' <summary> Returns true if there is a complete packet inside. </summary>
    Function HasCompleteMessage() As Boolean
        If Data.GetLength < HeaderSize Then Return False
        ' The length is re-read from offset 0 on every call.
        Data.SetPosition(0)
        Dim Len As UInteger = Data.ReadUInt32
        If (Data.GetLength - HeaderSize >= Len) Then
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary> If there is a complete packet, returns that packet. </summary>
    Function Dequeue() As PacketBuffer
        ' Call only after HasCompleteMessage; with fewer than four bytes ReadUInt32 throws.
        Data.SetPosition(0)
        Dim Len As UInteger = Data.ReadUInt32

        ' Not all the data is in
        If (Data.GetLength - HeaderSize < Len) Then Return Nothing

        Dim bytes() As Byte = Data.ToByteArray()

        Dim newBuf As New PacketBuffer()

        ' Len 10 copies bytes 4 through 13. Len 0 yields an empty packet.
        Dim bufLen As UInteger = HeaderSize + Len - 1

        ' Retrieve serialized packet, Write to new buffer
        For i As UInteger = HeaderSize To bufLen
            newBuf.WriteByte(bytes(i))
        Next

        'Reset the returning packet
        newBuf.SetPosition(0)

        Dim Ret As New PacketBuffer

        ' New Data length
        Dim NewDataLen As UInteger = HeaderSize + Len

        ' Retrieve the remainder of the stream.
        For i As UInteger = NewDataLen To Data.GetLastIndex
            Ret.WriteByte(bytes(i))
        Next

        ' Leftover bytes become the new buffer, so the next message starts at offset 0.
        Data = Ret 'This becomes the new buffer
        Return newBuf
    End Function

    Sub AppendMessage(ByVal buf As PacketBuffer)
        Dim b() As Byte = buf.ToByteArray()
        AppendBytes(b)
    End Sub

    Sub AppendBytes(ByVal buf() As Byte)
        ' Appends go at the end, wherever HasCompleteMessage left the position.
        Data.SetPosition(Data.GetLength)

        For i As Integer = 0 To buf.GetUpperBound(0)
            Data.WriteByte(buf(i))
        Next
    End Sub

    Sub AppendRange(ByVal buf() As Byte, ByVal bufBegIndex As UInteger, ByVal bufLength As UInteger)
        Data.SetPosition(Data.GetLength)

        If bufLength = 0 Then Return

        ' Start 5 and length 3 copy buf(5) through buf(7).
        Dim indexEnd As UInteger = (bufBegIndex + bufLength) - 1

        For i As UInteger = bufBegIndex To indexEnd
            Data.WriteByte(buf(i))
        Next
    End Sub

End Class
