''' <summary>
''' Read-only view of a list.
''' </summary>
Friend NotInheritable Class ReadOnlyList(Of T)
    Implements IEnumerable(Of T)

    ''' <summary>
    ''' Holds the same list passed to the constructor, so later changes to that list show through
    ''' this view.
    ''' </summary>
    Friend _items As List(Of T)

    Public Sub New(ByVal items As List(Of T))
        _items = items
    End Sub

    ''' <summary>
    ''' Index must lie in 0 to GetCount minus 1.
    ''' </summary>
    Public Function GetItem(ByVal index As Integer) As T
        Return _items(index)
    End Function

    Public Function GetCount() As Integer
        Return _items.Count
    End Function

    Private Function GetEnumerator() As IEnumerator(Of T) Implements IEnumerable(Of T).GetEnumerator
        Return _items.GetEnumerator()
    End Function

    Private Function GetEnumeratorNonGeneric() As IEnumerator Implements IEnumerable.GetEnumerator
        Return _items.GetEnumerator()
    End Function

End Class
