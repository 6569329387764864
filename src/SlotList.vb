''' <summary>
''' List in which each item keeps a fixed index for as long as it is present; removed indices go
''' into a FIFO queue and are reused by later Adds. A sorted list of active indices drives Count,
''' iteration and searches. Slot objects stay in place, and their values are set to Nothing on
''' removal. Iteration works from a snapshot, so items can be removed while enumerating, as Clear
''' does.
''' </summary>
Friend NotInheritable Class SlotList(Of T0)
    Private list As List(Of Slot)
    Private indexes As New List(Of Integer)
    ''' <summary>
    ''' Freed indices are reused oldest first. For example, after adding a, b and c (indices 0, 1
    ''' and 2) and removing 1, the next Add returns 1.
    ''' </summary>
    Private recyclingIndexes As New Queue(Of Integer)

    Public NotInheritable Class Slot
        Private _index As Integer
        Friend _value As T0

        Friend Sub New(ByVal index As Integer)
            _index = index
            _value = Nothing
        End Sub

        Public Function Index() As Integer
            Return _index
        End Function

        Public Function Value() As T0
            Return _value
        End Function
    End Class

    Public Sub New()
        list = New List(Of Slot)()
    End Sub

    Public Function Add(ByVal item As T0) As Integer
        Dim index As Integer
        If recyclingIndexes.Count = 0 Then
            index = list.Count
            list.Add(New Slot(index))
        Else
            index = recyclingIndexes.Dequeue
        End If
        list(index)._value = item
        indexes.Add(index)
        ' Re-sorting keeps indexes ascending, which the BinarySearch in GetActiveIndices relies
        ' on.
        indexes.Sort()
        Return index
    End Function

    Public Function Count() As Integer
        Return indexes.Count
    End Function

    Public Function [Get](ByVal index As Integer) As T0
        Return list(index)._value
    End Function

    Public Iterator Function GetActiveIndices() As IEnumerable(Of Integer)
        ' The snapshot lets callers remove items during enumeration without disturbing this loop.
        Dim indices() As Integer = Enumerable.ToArray(indexes)
        Dim position As Integer = 0
        Do While position < indices.Length
            ' While nothing has changed, the snapshot matches the live list and the index is
            ' yielded directly; otherwise it is yielded only if a binary search finds it still
            ' active.
            If indices.Length = indexes.Count AndAlso indices(position) = indexes(position) Then
                Yield indices(position)
            ElseIf indexes.BinarySearch(indices(position)) >= 0 Then
                Yield indices(position)
            End If
            position += 1
        Loop
    End Function

    Public Iterator Function GetSlots() As IEnumerable(Of Slot)
        For Each index In GetActiveIndices()
            Yield list(index)
        Next
    End Function

    Public Iterator Function GetValues() As IEnumerable(Of T0)
        For Each index In GetActiveIndices()
            Yield list(index)._value
        Next
    End Function

    Public Sub RemoveAt(ByVal index As Integer)
        ' Removing an index that is not active throws, and this includes removing the same index a
        ' second time.
        If Not indexes.Remove(index) Then Throw New ArgumentOutOfRangeException(StringResolver.Lookup(1016173684))
        recyclingIndexes.Enqueue(index)
        list(index)._value = Nothing
    End Sub

    Public Sub Remove(ByVal slot As Slot)
        RemoveAt(slot.Index())
    End Sub

    Public Sub Remove(ByVal item As T0)
        ' Matches with Object.Equals in ascending index order and removes only the first match;
        ' finding no match throws.
        For i = 0 To indexes.Count - 1
            If Object.Equals(list(indexes(i))._value, item) Then
                RemoveAt(indexes(i))
                Return
            End If
        Next
        Throw New ArgumentException(StringResolver.Lookup(1016173595))
    End Sub

    Public Sub Clear()
        For Each index In GetActiveIndices()
            RemoveAt(index)
        Next
    End Sub

    Friend Function IndexOf(ByVal item As T0) As Integer
        For i = 0 To indexes.Count - 1
            ' Returns the position among the active indices, not the slot index; for example, with
            ' active slots 0 and 2, an item in slot 2 gives 1.
            If Object.Equals(list(indexes(i))._value, item) Then Return i
        Next
        Return -1
    End Function
End Class
