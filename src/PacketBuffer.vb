''' <summary>
''' Growable byte buffer for building and parsing network messages. Reads and writes share one
''' stream position, so reading after writing starts where the last write stopped unless SetPosition
''' is called first.
''' </summary>
Friend NotInheritable Class PacketBuffer

    ''' <summary> Underlying buffer. </summary>
    Dim MyBuffer As System.IO.MemoryStream

    ''' <summary> Reads using the underlying buffer. </summary>
    Dim MyReader As System.IO.BinaryReader

    ''' <summary> Writes using the underlying buffer. </summary>
    Dim MyWriter As System.IO.BinaryWriter

    ' Debug
    ''' <summary> If true, writes the sent bytes to 'TraceLog'. </summary>
    Public TraceEnabled As Boolean
    ''' <summary> Debug output to be displayed. </summary>
    Public TraceLog As String

    Private ignoredebug As Boolean = False

    ''' <summary> Creates a new, empty buffer. </summary>
    Public Sub New()
        Initialize()
    End Sub

    Public Sub New(ByVal b As PacketBuffer)
        Initialize()
        Append(b)
        If TraceEnabled Then TraceLog += "New"
    End Sub

    ''' <summary> Creates a new buffer filled with the specified data. </summary>
    Public Sub New(ByVal Data() As Byte)
        ' The position ends after the written data, so call SetPosition(0) before reading.
        Initialize()
        MyBuffer.Write(Data, 0, Data.Length)
        If TraceEnabled Then TraceLog += "New"
    End Sub

    ''' <summary> Resets to a new, empty buffer. </summary>
    Public Sub Initialize()
        ' Stream, reader and writer are replaced together so all three keep pointing at the same
        ' bytes.
        MyBuffer = New System.IO.MemoryStream
        ' Capacity is only the starting allocation; the stream still grows past 256 bytes.
        MyBuffer.Capacity = 256
        MyWriter = New System.IO.BinaryWriter(MyBuffer)
        MyReader = New System.IO.BinaryReader(MyBuffer)
        SetPosition(0)
        If TraceEnabled Then TraceLog += "Initialize"
    End Sub

    ''' <summary>
    ''' Reads one byte at an absolute offset and restores the caller's position, so checksum loops
    ''' do not disturb a read in progress. Location must be below GetLength.
    ''' </summary>
    Private Function PrivateRead(ByVal Location As Long) As Byte
        Dim OldLocation As Integer = GetPosition()
        MyBuffer.Position = Location
        Dim Value As Byte = MyBuffer.ReadByte
        SetPosition(OldLocation)
        Return Value
    End Function

    ''' <summary> Current length of the buffer. </summary>
    Function GetLength() As Integer
        Return MyBuffer.Length
    End Function

    ''' <summary> Current length of the buffer in indexes. </summary>
    Function GetLastIndex() As Integer
        Return MyBuffer.Length - 1
    End Function

    ''' <summary> Current position of the buffer pointer. </summary>
    Public Function GetPosition() As Integer
        Return MyBuffer.Position
    End Function

    ''' <summary> Moves the pointer to the specified location. </summary>
    Public Sub SetPosition(ByVal Location As Integer)
        MyBuffer.Position = Location
    End Sub

    ' Buffer
    ''' <summary> Adds all of the bytes from the supplied buffer to this buffer. </summary>
    Public Sub Append(ByVal Buf As PacketBuffer)
        ' An empty source leaves this buffer and its position untouched.
        If Buf.GetLastIndex < 0 Then Exit Sub
        ' Copy all of the bytes
        MyBuffer.Position = MyBuffer.Length
        Dim b() As Byte = Buf.ToByteArray
        MyBuffer.Write(b, 0, b.Length)
        If TraceEnabled Then TraceLog += "Buf"
    End Sub

    ''' <summary> Returns all bytes in the buffer as ASCII text. </summary>
    Function ToAsciiString() As String
        Dim bu As New System.Text.ASCIIEncoding()
        Return bu.GetString(MyBuffer.ToArray)
    End Function

    ''' <summary> Returns all bytes in the buffer. </summary>
    Function ToByteArray() As Byte()
        Return MyBuffer.ToArray
    End Function

    ''' <summary>
    ''' Space-separated decimal values; bytes 1 and 200 give "1 200 ".
    ''' </summary>
    Function ToDecimalList() As String
        Dim s As String = String.Empty
        Dim b() As Byte = ToByteArray()
        Dim i As Integer = 0
        While i <= b.GetUpperBound(0)
            s &= b(i) & " "
            i += 1
        End While
        Return s
    End Function

    ''' <summary> Clones the entirety of this buffer, prefixed by its checksum. </summary>
    Function CloneWithChecksum() As PacketBuffer
        ' Result layout is a 2-byte little-endian checksum followed by this buffer's bytes
        ' unchanged. The check re-reads those two bytes and recomputes over the rest.
        Dim Dup As New PacketBuffer
        Dup.WriteUInt16(ComputeChecksum(False))
        Dup.Append(Me)
        If Not Dup.VerifyChecksum(False) Then Throw New System.Exception("Troubleshooting checksum verification")
        Return Dup
    End Function

    ''' <summary>
    ''' Generates a checksum from the buffer, skipping the first two bytes if ch is set.
    ''' </summary>
    Function ComputeChecksum(ByVal ch As Boolean) As UShort
        ' Bytes are weighted 1, 2, 3 by offset, repeating. Bytes 10, 20, 30 give 10 + 40 + 90 =
        ' 140. With ch set, offsets count from the third byte, so the result matches the checksum
        ' taken before the prefix was added. An empty range gives 0.
        Dim sum As UInteger
        Dim plus As Integer = If(ch, 2, 0)
        Dim c As Integer = GetLastIndex()
        Dim i As Integer = plus
        While i <= c
            Dim pos As Integer = i - If(ch, 2, 0)
            Dim b As Byte = PrivateRead(i)
            Select Case pos Mod 3
                Case 0
                    sum += b
                Case 1
                    sum += b * 2
                Case 2
                    sum += b * 3
            End Select

            i += 1
        End While
        ' Always below 32767, so it fits the UShort written by CloneWithChecksum.
        Return sum Mod 32767
    End Function

    ''' <summary>
    ''' Verifies data integrity by comparing a preloaded checksum value to a calculated checksum.
    ''' </summary>
    Function VerifyChecksum(ByVal ResetPos As Boolean) As Boolean
        ' Fewer than two bytes cannot hold a checksum, so this fails instead of throwing.
        If GetLength() < 2 Then Return False
        Dim o1 As Integer = GetPosition()
        SetPosition(0)
        Dim chk As UShort = ReadUInt16() 'the value to check
        ' With ResetPos True the position stays at 2, just past the checksum and ready for the
        ' payload. Otherwise the caller's position is restored.
        If Not ResetPos Then SetPosition(o1)
        Dim sum As UShort = ComputeChecksum(True) 'verify the code
        If chk <> sum Then Return False
        Return True
    End Function

    ''' <summary> Creates a new PacketBuffer based on "Me", and adds a packet length variable. </summary>
    Public Function CopyWithLengthPrefix() As PacketBuffer
        ' The prefix is a 4-byte unsigned length of the payload only, matching
        ' MessageFramer.HeaderSize. A 10-byte buffer becomes 14 bytes starting with 10.
        Dim ohb As New PacketBuffer
        ohb.WriteUInt32(GetLength)
        ohb.Append(Me)
        Return ohb
    End Function

    ' Write Commands
    ''' <summary> Writes a boolean to the buffer. </summary>
    Overloads Sub WriteBoolean(ByVal Flag As Boolean)
        If TraceEnabled Then
            TraceLog += "WriteBool(" & Flag & ")"
        End If
        MyWriter.Write(Flag)
    End Sub

    ''' <summary> Writes a byte to the buffer. </summary>
    Overloads Sub WriteByte(ByVal Data As Byte)
        If TraceEnabled And Not ignoredebug Then
            TraceLog += "WriteByte(" & Data & ")"
        End If
        MyWriter.Write(Data)
    End Sub

    ''' <summary> Writes an array of bytes to the buffer. </summary>
    Overloads Sub WriteByteArray(ByVal Stream() As Byte)
        If TraceEnabled And Not ignoredebug Then
            TraceLog += "WriteByte["
            For i As Integer = 0 To Stream.Length - 1
                TraceLog += Stream(i).ToString()
            Next
            TraceLog += "]"
        End If
        ' Layout is a 4-byte signed count followed by the raw bytes, which is what ReadByteArray
        ' expects.
        WriteInt32(Stream.Length)
        For i As Integer = 0 To Stream.Length - 1
            WriteByte(Stream(i))
        Next
    End Sub

    ''' <summary> Writes a signed byte to the buffer. </summary>
    Overloads Sub WriteSByte(ByVal Data As SByte)
        If TraceEnabled Then
            TraceLog += "WriteSByte(" & Data & ")"
        End If
        MyWriter.Write(Data)
    End Sub

    ''' <summary> Writes a signed short to the buffer. </summary>
    Overloads Sub WriteInt16(ByVal Data As Short)
        MyWriter.Write(Data)
        If TraceEnabled Then
            TraceLog += "WriteShort(" & Data & ")"
        End If
    End Sub

    ''' <summary> Writes an unsigned short to the buffer. </summary>
    Overloads Sub WriteUInt16(ByVal Data As UShort)
        If TraceEnabled And Not ignoredebug Then
            TraceLog += "WriteUShort(" & Data & ")"
        End If
        MyWriter.Write(Data)
    End Sub

    ''' <summary> Writes a signed integer to the buffer. </summary>
    Overloads Sub WriteInt32(ByVal Data As Integer)
        If TraceEnabled Then
            TraceLog += "WriteInt(" & Data & ")"
        End If
        MyWriter.Write(Data)
    End Sub

    ''' <summary> Writes an unsigned integer to the buffer. </summary>
    Overloads Sub WriteUInt32(ByVal Data As UInteger)
        If TraceEnabled Then
            TraceLog += "WriteUInt(" & Data & ")"
        End If
        MyWriter.Write(Data)
    End Sub

    ''' <summary> Writes a signed 64-bit integer to the buffer. </summary>
    Overloads Sub WriteInt64(ByVal Data As Int64)
        If TraceEnabled Then
            TraceLog += "WriteLong(" & Data & ")"
        End If
        MyWriter.Write(Data)
    End Sub

    ''' <summary> Writes an unsigned long to the buffer. </summary>
    Overloads Sub WriteUInt64(ByVal Data As UInt64)
        If TraceEnabled Then
            TraceLog += "WriteULong(" & Data & ")"
        End If
        MyWriter.Write(Data)
    End Sub


    ''' <summary>
    ''' BinaryWriter writes a length-prefixed UTF-8 string, so read it back only with ReadString or
    ''' ReadStringNamed.
    ''' </summary>
    Overloads Sub WriteString(ByVal Data As String)
        MyWriter.Write(Data)
        If TraceEnabled Then
            TraceLog += "WriteString(" & Chr(34) & Data & Chr(34) & ")"
        End If
    End Sub

    ''' <summary>
    ''' msg only labels the trace entry and does not change what is read.
    ''' </summary>
    Overloads Function ReadBooleanLogged(ByVal msg As String) As Boolean
        Dim Data As Boolean = MyReader.ReadBoolean
        If TraceEnabled Then
            TraceLog &= "ReadBool: " & Data & " {" & msg & "};"
        End If
        Return Data
    End Function

    Overloads Function ReadBoolean() As Boolean
        Dim Data As Boolean = MyReader.ReadBoolean
        Return Data
    End Function

    ''' <summary> Returns the next byte from the buffer. </summary>
    Overloads Function ReadByteNamed(ByVal RealRead As Boolean, ByVal msg As String) As Byte
        Dim Data As Byte = MyReader.ReadByte
        If Not RealRead Then SetPosition(GetPosition() - 1)
        If TraceEnabled AndAlso Not ignoredebug Then
            TraceLog &= "ReadByte: " & Data & " {" & msg & "};"
        End If
        Return Data
    End Function

    ''' <summary>
    ''' With RealRead False the position steps back one, leaving the byte unread.
    ''' </summary>
    Overloads Function ReadByte(ByVal RealRead As Boolean) As Byte
        Dim Data As Byte = MyReader.ReadByte
        If Not RealRead Then SetPosition(GetPosition() - 1)
        If TraceEnabled And Not ignoredebug Then
            TraceLog &= "ReadByte: " & Data & ";"
        End If
        Return Data
    End Function

    ''' <summary> Reads a block of bytes, prefixed by an integer. </summary>
    Overloads Function ReadByteArray() As Byte()
        Dim Length As Integer = ReadInt32()
        ' A length larger than the bytes remaining throws EndOfStreamException before any array is
        ' allocated. A zero length yields an empty array.
        If Length < 0 OrElse Length > GetLength() - GetPosition() Then Throw New System.IO.EndOfStreamException()
        Dim byt(Length - 1) As Byte
        For i As Integer = 0 To Length - 1
            byt(i) = ReadByte(True)
        Next
        Return byt
    End Function

    Overloads Function ReadByteTraced() As Byte
        Dim Data As Byte = MyReader.ReadByte
        If TraceEnabled And Not ignoredebug Then
            TraceLog &= "ReadByte: " & Data & ";"
        End If
        Return Data
    End Function

    ''' <summary> Returns the next sbyte from the buffer. </summary>
    Overloads Function ReadSByteNamed(ByVal msg As String) As SByte
        Dim Data As SByte = MyReader.ReadSByte
        If TraceEnabled Then
            TraceLog += "ReadSByte: " & Data & " {" & msg & "};"
        End If
        Return Data
    End Function

    Overloads Function ReadSByte() As SByte
        Dim Data As SByte = MyReader.ReadSByte
        If TraceEnabled Then
            TraceLog += "ReadSByte: " & Data & ";"
        End If
        Return Data
    End Function

    ''' <summary> Returns the next short from the buffer. </summary>
    Overloads Function ReadInt16Named(ByVal msg As String) As Short
        Dim Data As Short = MyReader.ReadInt16
        If TraceEnabled Then
            TraceLog += "ReadShort: " & Data & " {" & msg & "};"
        End If
        Return Data
    End Function

    Overloads Function ReadInt16() As Short
        Dim Data As Short = MyReader.ReadInt16
        If TraceEnabled Then
            TraceLog += "ReadShort: " & Data & ";"
        End If
        Return Data
    End Function

    ''' <summary> Returns the next UInt16 from the buffer. </summary>
    Overloads Function ReadUInt16Named(ByVal msg As String) As UShort
        Dim Data As UShort = MyReader.ReadUInt16
        If TraceEnabled AndAlso Not ignoredebug Then
            TraceLog += "ReadUShort: " & Data & " {" & msg & "};"
        End If
        Return Data
    End Function

    Overloads Function ReadUInt16() As UShort
        Dim Data As UShort = MyReader.ReadUInt16
        If TraceEnabled AndAlso Not ignoredebug Then
            TraceLog += "ReadUShort: " & Data & ";"
        End If
        Return Data
    End Function

    ''' <summary> Returns the next integer from the buffer. </summary>
    Overloads Function ReadInt32Named(ByVal msg As String) As Integer
        Dim Data As Integer = MyReader.ReadInt32
        If TraceEnabled Then
            TraceLog += "ReadInt: " & Data & " {" & msg & "};"
        End If
        Return Data
    End Function

    Overloads Function ReadInt32() As Integer
        Dim Data As Integer = MyReader.ReadInt32
        If TraceEnabled Then
            TraceLog += "ReadInt: " & Data & ";"
        End If
        Return Data
    End Function

    ''' <summary> Returns the next UInt32 from the buffer. </summary>
    Overloads Function ReadUInt32Named(ByVal msg As String) As UInteger
        Dim Data As UInteger = MyReader.ReadUInt32
        If TraceEnabled Then
            TraceLog += "ReadUInt: " & Data & " {" & msg & "};"
        End If
        Return Data
    End Function

    Overloads Function ReadUInt32() As UInteger
        Dim Data As UInteger = MyReader.ReadUInt32
        If TraceEnabled Then
            TraceLog += "ReadUInt: " & Data & ";"
        End If
        Return Data
    End Function

    ''' <summary> Reads a single 64-bit value from the buffer. </summary>
    Overloads Function ReadInt64Named(ByVal msg As String) As Int64
        Dim Data As Int64 = MyReader.ReadInt64
        If TraceEnabled Then
            TraceLog += "ReadLong: " & Data & " {" & msg & "};"
        End If
        Return Data
    End Function

    Overloads Function ReadInt64() As Int64
        Dim Data As Int64 = MyReader.ReadInt64
        If TraceEnabled Then
            TraceLog += "ReadLong: " & Data & ";"
        End If
        Return Data
    End Function

    ''' <summary> Reads the next UInt64 from the buffer. </summary>
    Overloads Function ReadUInt64Named(ByVal msg As String) As UInt64
        Dim Data As UInt64 = MyReader.ReadUInt64
        If TraceEnabled Then
            TraceLog += "ReadULong: " & Data & " {" & msg & "};"
        End If
        Return Data
    End Function

    Overloads Function ReadUInt64() As UInt64
        Dim Data As UInt64 = MyReader.ReadUInt64
        If TraceEnabled Then
            TraceLog += "ReadULong: " & Data & ";"
        End If
        Return Data
    End Function

    ''' <summary> Reads a string from the buffer from the current buffer location. </summary>
    Overloads Function ReadStringNamed(ByVal msg As String) As String
        Dim s As String = MyReader.ReadString
        If TraceEnabled Then
            TraceLog &= "ReadString: """ & s & """ {" & msg & "};"
        End If
        Return s
    End Function

    Overloads Function ReadString() As String
        Dim s As String = MyReader.ReadString
        If TraceEnabled Then
            TraceLog &= "ReadString: """ & s & """;"
        End If
        Return s
    End Function

End Class
