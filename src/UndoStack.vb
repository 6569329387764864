''' <summary>
''' Keeps an ordered stack of tree nodes and reports each Push and Pop to the handler given at
''' construction, as (added, Nothing) or (Nothing, removed). PushValue seeds an empty stack with a
''' wrapped value, Pop refuses to remove the last remaining item, and ClearSingle empties a one-item
''' stack without notifying.
''' </summary>
<System.Reflection.DefaultMember("Item")> _
Friend NotInheritable Class UndoStack
    Friend Delegate Sub ItemChangedHandler(ByVal p0 As TreeNode, ByVal p1 As TreeNode)

    Private sDelegate As ItemChangedHandler

    Private ls As New System.Collections.Generic.List(Of TreeNode)

    Friend Sub New(ByVal d As ItemChangedHandler)
        sDelegate = d
    End Sub

    Public Sub PushValue(ByVal m As Object)

        If ls.Count > 0 Then _
                    Throw New InvalidOperationException(StringResolver.Lookup(1016193950))

        Push(New ObjectHolder(m))
    End Sub

    Public Sub ClearSingle()

        If ls.Count <> 1 Then _
                   Throw New InvalidOperationException(StringResolver.Lookup(1016193956))

        ls.Clear()

    End Sub

    Public Sub Push(ByVal m As TreeNode)
        ' Marks the node as owned by this stack before the handler sees it.
        m._container = Me

        ls.Add(m)
        sDelegate.Invoke(m, Nothing)
    End Sub

    Public Sub Pop()

        If ls.Count = 1 Then _
                    Throw New InvalidOperationException(StringResolver.Lookup(1016193800))

        Dim p = ls(ls.Count - 1)
        ls.RemoveAt(ls.Count - 1)
        sDelegate.Invoke(Nothing, p)
    End Sub

    Public Function GetCount() As Integer

        Return ls.Count

    End Function

    Public Function GetItem(ByVal i As Integer) As TreeNode
        Return ls(i)
    End Function

    ''' <summary>
    ''' Throws on an empty stack.
    ''' </summary>
    Public Function Peek() As TreeNode
        Return ls(ls.Count - 1)
    End Function

    ''' <summary>
    ''' Returns the live list, so edits through it bypass the handler.
    ''' </summary>
    Friend Function GetItems() As System.Collections.Generic.List(Of TreeNode)
        Return ls
    End Function

    Public Overrides Function ToString() As String
        Dim s As String = String.Empty

        For i As Integer = 0 To ls.Count - 1
            s &= ls(i).ToString

            If i < ls.Count - 1 Then _
                s &= StringResolver.Lookup(1016173692)
        Next

        Return s

    End Function

End Class
