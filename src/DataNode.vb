''' <summary>
''' A path into an XML document, kept as a stack of ArrayTypeName segments such as "Options" or
''' "Type[2]". ToString gives the segments joined by "/", an XPath relative to the document.
''' </summary>
Friend NotInheritable Class DataNode
    Private _segments As New List(Of ArrayTypeName)

    Public Sub New()
    End Sub

    ''' <summary>
    ''' Splits path at each "/"; each part is read by ArrayTypeName, so "Type[2]" keeps its index.
    ''' </summary>
    Public Sub New(ByVal path As String)
        For Each part As String In path.Split("/"c)
            If part.Length > 0 Then _segments.Add(New ArrayTypeName(part))
        Next
    End Sub

    Public Sub Add(ByVal name As String)
        _segments.Add(New ArrayTypeName(name))
    End Sub

    ''' <summary>
    ''' Adds the segment name[index]; index is 1-based, as in XPath.
    ''' </summary>
    Public Sub AddValue(ByVal name As String, ByVal index As Integer)
        _segments.Add(New ArrayTypeName(name, index))
    End Sub

    ''' <summary>
    ''' Removes the last segment.
    ''' </summary>
    Public Sub Back()
        _segments.RemoveAt(_segments.Count - 1)
    End Sub

    Public Function GetCount() As Integer
        Return _segments.Count
    End Function

    Public Function GetItem(ByVal i As Integer) As ArrayTypeName
        Return _segments(i)
    End Function

    Public Overrides Function ToString() As String
        Dim parts(_segments.Count - 1) As String
        For i As Integer = 0 To _segments.Count - 1
            parts(i) = _segments(i).ToString()
        Next
        Return String.Join("/", parts)
    End Function
End Class
