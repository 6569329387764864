''' <summary>
''' Fixed size list of slots. Items keep their slot index until removed, and the
''' first and last used slots are tracked for quick iteration.
''' </summary>
Friend NotInheritable Class RingBuffer(Of T)
    Implements IEnumerable(Of T)

    ''' <summary>
    ''' A slot holding Nothing counts as free; every method tells used slots from empty ones this
    ''' way.
    ''' </summary>
    Private _items As T()
    Private _count As Integer
    Private _upperBound As Integer
    ''' <summary>
    ''' Starts at 0 with _lastIndex at -1, so the loops from first to last index run no passes on an
    ''' empty buffer.
    ''' </summary>
    Private _firstIndex As Integer

    Public Sub New()
        Me.New(256)
    End Sub

    ''' <summary>
    ''' Search start for FindNextFreeSlot; -1 makes the first search begin at slot 0.
    ''' </summary>
    Private _lastAdded As Integer = -1
    Private _lastIndex As Integer = -1

    Public Sub New(ByVal size As Integer)
        _upperBound = size - 1
        _items = New T(size - 1) {}
    End Sub

    ''' <summary>
    ''' Returns the next free slot after the last added one, or -1 when full.
    ''' </summary>
    Public Function FindNextFreeSlot() As Integer
        ' With capacity 4 and slot 3 added last, the search wraps to 0 and returns the first empty
        ' slot from there.
        If Count() >= Capacity() Then
            Return -1
        End If
        Dim index As Integer = _lastAdded
        Do
            index += 1
            If index > _upperBound Then
                index = 0
            End If
            If _items(index) IsNot Nothing Then
                ' Coming back to the starting slot means a whole lap found no free slot.
                If index = _lastAdded Then
                    Return -1
                End If
            Else
                Exit Do
            End If
        Loop
        Return index
    End Function

    Public Function Add(ByVal item As T) As Integer
        If Count() >= Capacity() Then
            Return -1
        End If
        ' Add fills the lowest free slot, which need not be the one FindNextFreeSlot reports.
        For index As Integer = 0 To _upperBound
            If _items(index) Is Nothing Then
                _items(index) = item
                _lastAdded = index
                _count += 1
                ' Only widens the tracked range; once everything is removed _firstIndex sits at
                ' Length, so the next add pulls it back.
                If index < _firstIndex Then
                    _firstIndex = index
                End If
                If index > _lastIndex Then
                    _lastIndex = index
                End If
                Return index
            End If
        Next
        Return -1
    End Function

    Public Sub RemoveAt(ByVal index As Integer)
        _items(index) = Nothing
        ' The slot is expected to be occupied, since the count drops on every call.
        _count -= 1
        ' Both ends move inward past empty slots; removing the only item leaves _firstIndex at
        ' Length and _lastIndex at -1.
        Do While _firstIndex < _items.Length AndAlso _items(_firstIndex) Is Nothing
            _firstIndex += 1
        Loop
        Do While _lastIndex >= 0 AndAlso _items(_lastIndex) Is Nothing
            _lastIndex -= 1
        Loop
    End Sub

    Public Function RemoveAllMatching(ByVal item As T, ByVal maxRemovals As Integer) As Integer
        Dim removed As Integer = 0
        Dim index As Integer = GetFirstIndex()
        ' The last index is reread on every pass because RemoveAt can pull it in.
        While removed < maxRemovals AndAlso index <= GetLastIndex()
            ' Matches by reference, so an equal but distinct instance is not removed.
            If Object.ReferenceEquals(_items(index), item) Then
                RemoveAt(index)
                removed += 1
            End If
            index += 1
        End While
        Return removed
    End Function

    Public Function GetAt(ByVal index As Integer) As T
        Return _items(index)
    End Function

    Public Function IndexOf(ByVal item As T) As Integer
        For index As Integer = GetFirstIndex() To GetLastIndex()
            If Object.ReferenceEquals(_items(index), item) Then
                Return index
            End If
        Next
        Return -1
    End Function

    Public Sub Clear()
        For index As Integer = 0 To _items.Length - 1
            _items(index) = Nothing
        Next
        _count = 0
        ' Resetting _lastAdded makes the next FindNextFreeSlot search start at slot 0.
        _lastAdded = -1
    End Sub

    Public Function Count() As Integer
        Return _count
    End Function

    Public Function Length() As Integer
        Return _items.Length
    End Function

    Public Function IsFull() As Boolean
        Return Count() >= Capacity()
    End Function

    Public Function IsOccupied(ByVal index As Integer) As Boolean
        Return Not (_items(index) Is Nothing)
    End Function

    Public Function Capacity() As Integer
        Return _upperBound + 1
    End Function

    Public Function GetFirstIndex() As Integer
        Return _firstIndex
    End Function

    Public Function GetFirst() As T
        ' After the last item is removed _firstIndex equals Length, so this check returns Nothing
        ' instead of reading past the array.
        If _firstIndex < 0 OrElse _firstIndex >= _items.Length Then
            Return Nothing
        End If
        Return _items(_firstIndex)
    End Function

    Public Function GetLastIndex() As Integer
        Return _lastIndex
    End Function

    Public Iterator Function GetEnumerator() As IEnumerator(Of T) Implements IEnumerable(Of T).GetEnumerator
        Dim index As Integer = _firstIndex
        ' The range is read as the loop goes, so removals made during enumeration change which
        ' slots are visited.
        While index <= _lastIndex
            If _items(index) IsNot Nothing Then
                Yield _items(index)
            End If
            index += 1
        End While
    End Function

    Private Function GetEnumeratorNonGeneric() As IEnumerator Implements IEnumerable.GetEnumerator
        Return GetEnumerator()
    End Function

End Class
