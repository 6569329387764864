''' <summary>
''' Tree node wrapping an arbitrary object; it describes itself by that object's runtime type name
''' and returns the object unchanged from GetWrapped.
''' </summary>
Friend NotInheritable Class ObjectHolder
    Inherits TreeNode

    Private _sourceAsset As Object

    Friend Sub New(ByVal sourceAsset As Object)
        _sourceAsset = sourceAsset
    End Sub

    Public Overrides Function DescribeNode() As String
        Return _sourceAsset.GetType().Name
    End Function

    Public Function GetWrapped() As Object
        Return _sourceAsset
    End Function

End Class
