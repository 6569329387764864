Imports System.IO
Imports System.Reflection
Imports System.Runtime.CompilerServices
Imports System.Text

Friend Module StringResolver

    Private resourceReader As BinaryReader
    Private constantPool As Byte()
    Private fixedLength As Short
    Private jumbleOutput As Boolean
    Private tokenChecksum As Byte()

    ' Initialize a string cache
    Private ReadOnly cache As Dictionary(Of Integer, String) = New Dictionary(Of Integer, String)(1028)

    ''' <summary>
    ''' NoInlining keeps Assembly.GetCallingAssembly below reporting the real caller.
    ''' </summary>
    <MethodImpl(MethodImplOptions.NoInlining)>
    Public Function Lookup(ByVal id As Integer) As String

        ' All reads, cache updates and stream seeks happen under one lock, because the shared
        ' reader's position changes on every lookup.
        SyncLock cache

            Dim value As String = Nothing

            ' Check for a cached string.
            If cache.TryGetValue(id, value) Then
                ' Cached ids return without touching the stream, so they still work after the
                ' reader is closed.
                Return value
            End If

            ' Initialize the binary reader.
            If resourceReader Is Nothing Then

                Dim current As Assembly = Assembly.GetExecutingAssembly()
                Dim calling As Assembly = Assembly.GetCallingAssembly()

                jumbleOutput = False

                resourceReader = New BinaryReader(current.GetManifestResourceStream(ChrW(&H2002) & ChrW(&H2005) & ChrW(&H2004) & ChrW(&H2003) & ChrW(&H2006) & ChrW(&H200B) & ChrW(&H2003) & ChrW(&H2004) & ChrW(&H2007) & ChrW(&H200B) & ChrW(&H2009)))

                ' Get the constant pool size.
                Dim size As Short = CShort(resourceReader.ReadInt16() Xor 5367)

                ' A zero pool size means records carry or share a length; otherwise one shared
                ' pool is read and used for every string.
                If size = 0 Then

                    ' We use a fixed length!
                    fixedLength = CShort(resourceReader.ReadInt16() Xor -14970)

                Else

                    ' We use the data pool!
                    constantPool = resourceReader.ReadBytes(size)

                End If

                ' :::: CHECKSUM INITIALIZATION :::

                ' The checksum is the public key token of this assembly.
                ' If it is empty, it is treated as missing.
                calling = current
                Dim name As AssemblyName = calling.GetName()
                tokenChecksum = name.GetPublicKeyToken()
                ' An unsigned assembly gives an empty token, and Nothing makes the XOR step below
                ' skip.
                If tokenChecksum IsNot Nothing AndAlso tokenChecksum.Length = 0 Then
                    tokenChecksum = Nothing
                End If

            End If

            ' ::: EXTRACT THE CIPHER TEXT :::

            ' Calculate the cipher's position in the constant pool.
            Dim pos As Integer = id Xor 1016145614

            ' Seek to the appropriate string.
            resourceReader.BaseStream.Position = pos

            ' Read the length of the string
            Dim l As Short

            ' Get the raw string data and length.
            Dim cipher As Byte()

            ' Read cipher from binary.
            If constantPool IsNot Nothing Then

                cipher = constantPool

            Else

                ' Read the length (either from the data or the binary).
                If fixedLength = -1 Then

                    ' A fixed length of -1 means each record starts with its own length.
                    l = CShort(resourceReader.ReadInt16() Xor 5482 Xor pos)

                Else

                    l = fixedLength

                End If

                ' Read the string data.
                If l = 0 Then

                    ' Special cases.
                    cipher = Nothing

                Else
                    cipher = resourceReader.ReadBytes(l)
                End If

            End If

            ' Read the total length.
            Dim total As Integer = resourceReader.ReadInt32() Xor pos Xor 877745787

            ' Is it encoded?
            Dim encoded As Boolean = (total And Integer.MinValue) <> 0

            ' Unset the flag.
            If encoded Then
                ' The top bit marks one byte per character and is cleared to leave the byte count.
                total = total And Integer.MaxValue
            End If

            Dim plainData As Byte() = ByteCipher.Transform(cipher, resourceReader.ReadBytes(total))

            ' ___ CHECKSUMS ___

            If (tokenChecksum IsNot Nothing) <> jumbleOutput Then

                For i As Integer = 0 To total - 1

                    ' The key byte cycles through 8 token bytes and is rotated left by 3 bits
                    ' within a byte: 0x81 becomes 0x0C.
                    Dim a As Byte = tokenChecksum(i And 7)
                    a = CByte(a << 3 Or a >> 5)
                    plainData(i) = plainData(i) Xor a

                Next

            End If

            ' Read as string...
            If encoded AndAlso Not jumbleOutput Then

                ' Decode.
                Dim result As Char() = New Char(total - 1) {}
                For i As Integer = 0 To total - 1
                    result(i) = ChrW(plainData(i))
                Next

                value = New String(result)

            Else
                ' Otherwise the bytes are read as UTF-16 little-endian, two bytes per character.
                value = Encoding.Unicode.GetString(plainData, 0, plainData.Length)
            End If

            ' Jumble the output...
            If jumbleOutput Then
                value = (id + total Xor 936568).ToString("X")
            End If

            ' Add the string to the string cache.
            value = String.Intern(value)
            ' Add cannot collide, because this id was checked as missing under the same lock.
            cache.Add(id, value)

            ' Dispose of cryptographic material.
            If cache.Count = 1028 Then

                ' After 1028 distinct ids the stream is closed. A later uncached id reopens it
                ' through the setup block above.
                resourceReader.Close()
                resourceReader = Nothing
                tokenChecksum = Nothing
                constantPool = Nothing

            End If

            Return value

        End SyncLock

    End Function

End Module
