Imports System.IO
Imports System.Text
Imports System.Text.RegularExpressions

''' <summary>
''' Writes the placeholder for the string table that StringResolver.Lookup (src/Reflection.string.vb) reads: every id
''' that src/ passes to Lookup reads as a token of its own, "#" and three letters. No hidden string is decoded or guessed:
''' the tokens come from the ids alone. Usage: StringTable.exe &lt;source folder&gt; &lt;output file&gt;
''' </summary>
''' <remarks>
''' The layout Lookup reads: an Int16 pool size (Xor 5367), then the pool, whose first three bytes key ByteCipher for
''' every string. A string's record starts at (id Xor 1016145614): an Int32 byte count (Xor that position Xor 877745787;
''' the top bit marks one byte per character), then the bytes, enciphered so that ByteCipher.Transform gives them back.
''' Records sit at fixed positions, so each token must fit before the next id's record.
''' </remarks>
Module StringTable

    Private ReadOnly Pool As Byte() = {&H5A, &H17, &H3C}
    Private Const TokenLength As Integer = 4
    Private Const RecordLength As Integer = 4 + TokenLength

    Function Main(args As String()) As Integer
        If args.Length <> 2 Then
            Console.Error.WriteLine("usage: StringTable <source folder> <output file>")
            Return 2
        End If

        Dim ids = New SortedDictionary(Of Integer, Integer)() ' position -> id
        For Each id In FindIds(args(0))
            ids(id Xor 1016145614) = id
        Next

        Dim table = New MemoryStream()
        Dim writer = New BinaryWriter(table)
        writer.Write(CShort(Pool.Length Xor 5367))
        writer.Write(Pool)

        For Each entry In ids
            ' Positions come in ascending order, so the table's length is where the last record ended.
            Dim pos As Integer = entry.Key
            If pos < table.Length Then
                Console.Error.WriteLine("StringTable : error HS1: no room for the record of id " & entry.Value & " at " & pos)
                Return 1
            End If
            table.Position = pos
            writer.Write((TokenLength Or Integer.MinValue) Xor pos Xor 877745787)
            writer.Write(Encipher(Encoding.ASCII.GetBytes(MakeToken(pos))))
        Next
        writer.Flush()

        ' Rewrite the file only when it changes, so that the compile after it stays incremental.
        Dim bytes = table.ToArray()
        Dim output = args(1)
        If Not File.Exists(output) OrElse Not File.ReadAllBytes(output).SequenceEqual(bytes) Then
            Directory.CreateDirectory(Path.GetDirectoryName(Path.GetFullPath(output)))
            File.WriteAllBytes(output, bytes)
        End If
        Console.WriteLine("StringTable: " & ids.Count & " ids -> " & output)
        Return 0
    End Function

    ''' <summary>The literal ids of every StringResolver.Lookup call, also across a line break.</summary>
    Private Function FindIds(folder As String) As HashSet(Of Integer)
        Dim calls = New Regex("\bStringResolver\s*\.\s*Lookup\s*\([\s_]*(-?[0-9]+)?")
        Dim ids = New HashSet(Of Integer)()
        Dim root = Path.GetFullPath(folder).TrimEnd("/"c, "\"c)
        For Each source In Directory.GetFiles(root, "*.vb", SearchOption.AllDirectories)
            Dim relative = source.Substring(root.Length).Replace("\"c, "/"c)
            If relative.Contains("/obj/") OrElse relative.Contains("/bin/") Then Continue For
            For Each found As Match In calls.Matches(File.ReadAllText(source))
                If found.Groups(1).Success Then
                    ids.Add(Integer.Parse(found.Groups(1).Value))
                Else
                    Console.WriteLine(source & " : warning HS2: a StringResolver.Lookup call without a literal id gets no record")
                End If
            Next
        Next
        Return ids
    End Function

    ''' <summary>"#" and three letters from the record's position: records lie at least 8 bytes apart, so tokens differ.</summary>
    Private Function MakeToken(pos As Integer) As String
        Dim n As Integer = pos \ RecordLength
        Dim letters = New Char(2) {}
        For i As Integer = 2 To 0 Step -1
            letters(i) = ChrW(AscW("a"c) + n Mod 26)
            n \= 26
        Next
        Return "#" & New String(letters)
    End Function

    ''' <summary>The inverse of ByteCipher.Transform with the pool as its key: the same key stream, with the salt taken
    ''' from each enciphered byte.</summary>
    Private Function Encipher(plain As Byte()) As Byte()
        Dim seed As Integer = Pool(1)
        Dim salt As Integer = ((plain.Length + 11) Xor (seed + 7)) And &HFF
        Dim v As Long = (CLng(Pool(0)) Or (CLng(Pool(2)) << 8)) + (CLng(salt) << 3)
        Dim n As Integer = 0
        Dim result = New Byte(plain.Length - 1) {}
        For i As Integer = 0 To plain.Length - 1
            If (i And 1) = 0 Then
                v = (v * 214013L + 2531011L) And &HFFFFFFFFL
                n = CInt(v >> 16)
            End If
            Dim h As Integer = n And &HFF
            n >>= 8
            result(i) = CByte((plain(i) Xor seed Xor ((salt + 3) And &HFF) Xor h) And &HFF)
            salt = result(i)
        Next
        Return result
    End Function

End Module
