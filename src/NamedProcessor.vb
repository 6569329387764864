''' <summary>
''' Tree node that describes itself with one fixed string looked up through StringResolver.
''' </summary>
Friend NotInheritable Class NamedProcessor
    Inherits TreeNode

    Public Overrides Function DescribeNode() As String
        Return StringResolver.Lookup(1016194397)
    End Function

End Class ' NamedProcessor
