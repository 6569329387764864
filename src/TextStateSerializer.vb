''' <summary>
''' Saves and restores an object as ASCII XML text through XmlConfig and DataSerializer, reading the
''' whole stream on load and writing the config's text on save.
''' </summary>
Friend NotInheritable Class TextStateSerializer

    Public Sub ReadState(Of ReadType)(ByRef data As ReadType, ByVal f As IO.Stream)
        ' Boxing into Object lets ReadFromStream replace the value. The cast then copies it back
        ' into the caller's variable, which also works for structures.
        Dim dat As Object = data
        ReadFromStream(dat, f)
        data = DirectCast(dat, ReadType)
    End Sub

    Public Sub ReadFromStream(ByRef data As Object, ByVal f As IO.Stream)
        ' The whole stream is read into one buffer. ASCII decoding turns bytes above 127 into '?'.
        Dim b(f.Length - 1) As Byte
        Dim off As Integer = 0
        ' Read may return fewer bytes than asked, so it loops. A return of 0 ends the loop early
        ' and leaves the remaining bytes zero.
        Do While off < b.Length
            Dim n As Integer = f.Read(b, off, b.Length - off)
            If n = 0 Then Exit Do
            off += n
        Loop

        Dim s As String = System.Text.Encoding.ASCII.GetString(b)

        Dim node As New XmlConfig(XmlConfig.XmlSourceMode.Memory, s)

        Dim parser As New DataSerializer()
        parser.Read(data, node)

    End Sub

    Public Sub WriteState(Of WriteType)(ByRef data As WriteType, ByVal f As IO.Stream)
        Dim dat As Object = data
        WriteToStream(dat, f)
    End Sub

    Public Sub WriteToStream(ByRef data As Object, ByVal f As IO.Stream)

        Dim cont As New XmlConfig(New ObjectHolder(data).ToString())

        Dim parser As New DataSerializer()
        parser.Write(data, cont)

        ' ASCII gives one byte per character, so the string length equals the byte count.
        f.Write(System.Text.Encoding.ASCII.GetBytes(cont.ToString()), 0, cont.ToString().Length)
    End Sub

End Class
