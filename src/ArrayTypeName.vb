''' <summary>
''' Holds a type name with an optional length parsed from a trailing bracketed suffix. A name
''' without the suffix gets length -1, and an explicit length below 1 is rejected. ToString joins
''' the name, the length and two resolved strings only when the length is positive, and otherwise
''' returns the bare name.
''' </summary>
Friend NotInheritable Class ArrayTypeName
    Private _name As String
    Private _length As Integer

    Public Sub New(ByVal name As String, ByVal length As Integer)
        _name = name
        _length = length
        If _length < 1 Then
            Throw New ArgumentOutOfRangeException(StringResolver.Lookup(1016152901))
        End If
    End Sub

    Public Sub New(ByVal typeName As String)
        ' Scans backward from just before the closing bracket, prepending characters until "[" is
        ' found; for example "Ship[12]" yields name "Ship" and length 12.
        If typeName(typeName.Length - 1) = "]"c Then
            Dim digits As String = String.Empty
            For index As Integer = typeName.Length - 2 To 0 Step -1
                If typeName(index) <> "["c Then
                    digits = typeName(index) & digits
                Else
                    _name = typeName.Substring(0, index)
                    ' An empty suffix such as "Ship[]" or any non-digit character makes
                    ' Convert.ToInt32 throw.
                    _length = Convert.ToInt32(digits)
                    If _length <= 0 Then
                        Throw New ArgumentOutOfRangeException(StringResolver.Lookup(1016152901))
                    End If
                    Return
                End If
            Next
            ' A trailing "]" with no matching "[" keeps the whole string as the name.
            _name = typeName
            _length = -1
            Return
        End If
        _name = typeName
        _length = -1
    End Sub

    Public Function GetName() As String
        Return _name
    End Function

    Public Function GetLength() As Integer
        Return _length
    End Function

    Public Overrides Function ToString() As String
        If _length > 0 Then
            Return String.Concat(_name, StringResolver.Lookup(1016152953), _length, StringResolver.Lookup(1016152945))
        End If
        Return _name
    End Function
End Class
