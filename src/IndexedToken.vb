''' <summary>
''' Holds a mode index fixed at construction. GetValue returns it unchanged.
''' </summary>
Friend NotInheritable Class IndexedToken
    Inherits TreeNode

    Private modeidnex As Integer
    Public Sub New(ByVal theIndex As Integer)
        Me.modeidnex = theIndex
    End Sub
    Public Function GetValue() As Integer
        Return Me.modeidnex
    End Function
    Public Overrides Function DescribeNode() As String
        Return "Score[Mode:" & Me.modeidnex.ToString()
    End Function
End Class
