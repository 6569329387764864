''' <summary>
''' Tree node carrying one integer index, returned by GetValue and appended to a score-mode label in
''' its description.
''' </summary>
Friend NotInheritable Class IndexedToken
    Inherits TreeNode

    Private _index As Integer
    Public Sub New(ByVal theIndex As Integer)
        Me._index = theIndex
    End Sub
    Public Function GetValue() As Integer
        Return Me._index
    End Function
    Public Overrides Function DescribeNode() As String
        Return "Score[Mode:" & Me._index.ToString()
    End Function
End Class
