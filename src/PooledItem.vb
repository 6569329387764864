''' <summary>
''' A base for pooled objects. Obtain takes an instance of T from a pool shared by all PooledItem(Of
''' T) and calls its Activated override with the given arguments. ReturnToPool calls Deactivated and
''' removes the instance from that pool.
''' </summary>
Friend Class PooledItem(Of T As New)

    'Object pool
    Private Shared _pool As New ObjectPool2(Of T)
    Private Shared _activateMethod As System.Reflection.MethodInfo = GetType(T).GetMethod(StringResolver.Lookup(1016173699))

    'Better performance
    Private Shared _invokeArgs(0) As Object
    Public Shared Function Obtain(ByVal ParamArray parameters_() As Object) As T
        ' Shared fields exist once per closed generic type, so each T has its own pool.
        Dim newlogic_ As T = _pool.Add

        _invokeArgs(0) = parameters_
        ' Calls the Activated override that T writes.
        DirectCast(CObj(newlogic_), PooledItem(Of T)).Activated(parameters_)

        Return newlogic_
    End Function

    'Activation
    Public Overridable Sub Activated(ByVal ParamArray parameters_() As Object)
    End Sub

    'Deactivation
    Public Overridable Sub Deactivated()
    End Sub
    Public Sub ReturnToPool()
        ' Searches linearly with Equals. Deactivated runs only when a match is found, and an item
        ' missing from the pool throws.
        For i As Integer = 0 To _pool.Count - 1
            If (_pool.Item(i).Equals(Me)) Then
                Deactivated()
                _pool.RemoveAt(i)
                Return
            End If
        Next

        Throw New Exception(StringResolver.Lookup(1016173788))
    End Sub
End Class
