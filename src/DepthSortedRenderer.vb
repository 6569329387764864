' Collects instanced draw requests for one frame, drops those outside the camera frustum, and
' passes the rest to an InstanceQueue in ascending order of a depth key. Begin must come first,
' because Queue throws when no camera is set. Flush sorts, enqueues, returns each pooled item and
' clears the camera, so every frame needs a fresh Begin.
Imports Microsoft.Xna.Framework
Imports Microsoft.Xna.Framework.Graphics

Friend NotInheritable Class DepthSortedRenderer
    Private _camera As Camera2
    Private _frustum As BoundingFrustum
    Private _items As New List(Of QueuedItem)

    Public Sub New()
    End Sub

    Friend Sub Begin(ByVal camera As Camera2)
        _camera = camera
        _frustum = _camera.GetFrustum()
    End Sub

    Friend Sub Queue(ByVal batch As InstancingBatch, ByVal world As Matrix, ByVal tint As Color, ByVal bounds As BoundingSphere)
        If _camera Is Nothing Then
            Throw New InvalidOperationException(StringResolver.Lookup(1016161140))
        End If
        ' An item is culled only when both the sphere and its center point are disjoint from the
        ' frustum.
        If _frustum.Contains(bounds) = ContainmentType.Disjoint AndAlso _frustum.Contains(bounds.Center) = ContainmentType.Disjoint Then
            Return
        End If
        Dim item As QueuedItem = PoolableObject.Create(Of QueuedItem)(New Object() {})
        item._model = batch
        item._world = world
        item._tint = tint
        ' The sort key is Vector3.DistanceSquared of the camera's Forward value and the sphere
        ' center; smaller keys are enqueued first.
        item._depth = Vector3.DistanceSquared(_camera.Forward, bounds.Center)
        _items.Add(item)
    End Sub

    Friend Sub Flush(ByVal instanceQueue As InstanceQueue)
        _items.Sort()
        For index As Integer = 0 To _items.Count - 1
            instanceQueue.Enqueue(_items(index)._model, _items(index)._world, New Nullable(Of Color)(_items(index)._tint))
            ' Each item goes back to the pool right after its data is enqueued, and the list is
            ' then cleared so no released item stays referenced.
            _items(index).Release()
        Next
        _items.Clear()
        _camera = Nothing
    End Sub

    Private NotInheritable Class QueuedItem
        Inherits PoolableObject
        Implements IComparable(Of QueuedItem)

        Friend _model As InstancingBatch
        Friend _world As Matrix
        Friend _tint As Color
        Friend _depth As Single

        Public Sub New()
        End Sub

        Private Function CompareTo(ByVal other As QueuedItem) As Integer Implements IComparable(Of QueuedItem).CompareTo
            Return _depth.CompareTo(other._depth)
        End Function
    End Class
End Class
