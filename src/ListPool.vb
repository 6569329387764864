Friend Module ListPool
    '--Cached pool for lists. Low priority
    '  since there aren't that many.
    '(It is my experience that List<T> containers initialise
    ' rather quickly as they are actually array-backed in the
    ' CLR despite their appearances.)
    Dim _cache As New Dictionary(Of Type, Queue(Of Object))
    ''' <summary>
    ''' Reuses a cached list of the exact element type when one is queued, otherwise allocates.
    ''' There is no locking, so use one thread only.
    ''' </summary>
    Public Function Rent(Of T)() As List(Of T)
        Dim ty As Type = GetType(T)
        Dim cache As Queue(Of Object) = GetQueue(ty)
        If cache.Count > 0 Then
            Dim x As Object = cache.Dequeue
            Return CType(x, List(Of T))
        End If
        Return New List(Of T)
    End Function
    Private Function GetQueue(ByVal t As Type) As Queue(Of Object)
        Dim x As Queue(Of Object) = Nothing
        If _cache.TryGetValue(t, x) = False Then
            x = New Queue(Of Object)
            _cache.Add(t, x)
        End If
        Return x
    End Function
    Public Sub [Return](Of T)(ByVal l As List(Of T))
        ' Cleared here so every renter receives an empty list. The caller must not touch the list
        ' after returning it.
        l.Clear()
        Dim ty As Type = l.GetType
        ' Keyed by the element type, matching GetType(T) in Rent.
        Dim cache As Queue(Of Object) = GetQueue(ty.GetGenericArguments(0))
        cache.Enqueue(l)
    End Sub
End Module
