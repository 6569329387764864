Friend MustInherit Class TreeNode
    Friend _container As UndoStack

    Public MustOverride Function DescribeNode() As String

    ''' <summary>
    ''' Returns the node before this one in its container, or Nothing if this one is first.
    ''' </summary>
    Public Function GetPrevious() As TreeNode
        ' Only a node placed in a container has neighbours.
        If _container Is Nothing Then Throw New InvalidOperationException("This object is not currently contained.")
        For i = 0 To _container.GetCount() - 1
            If _container.GetItems()(i) Is Me Then
                ' The first item has no predecessor.
                If i = 0 Then Return Nothing
                Return _container.GetItems()(i - 1)
            End If
        Next i
        ' Reached when _container is set but its items do not include this node.
        Throw New Exception("This object is not contained in its host.")
    End Function

    Public Overrides Function ToString() As String
        Return DescribeNode()
    End Function
End Class
