Imports Microsoft.Xna.Framework
Imports Xunit

''' <summary>
''' The collision tree that World.CollisionTree and TriangleMesh query, and the pool that entity lists draw from.
''' </summary>
Public Class PoolAndTreeTests

    ''' <summary>
    ''' Builds an axis-aligned cube whose corners repeat one value on every axis, so Cube(0, 1)
    ''' spans (0,0,0) to (1,1,1).
    ''' </summary>
    Private Shared Function Cube(min As Single, max As Single) As BoundingBox
        Return New BoundingBox(New Vector3(min, min, min), New Vector3(max, max, max))
    End Function

    Private Shared Function Leaf(min As Single, max As Single) As BoundingVolumeTree.LeafNode
        Return New BoundingVolumeTree.LeafNode(Cube(min, max))
    End Function

    <Fact>
    Public Sub TreeFindsWhatOverlapsAndNotWhatDoesNot()
        Dim tree As New BoundingVolumeTree(Vector3.Zero)
        ' a and c share the span 0.5 to 1 on every axis, while b, d and a lie apart from one
        ' another.
        Dim a = Leaf(0, 1), b = Leaf(5, 6), c = Leaf(0.5F, 1.5F), d = Leaf(20, 21)
        For Each l In {a, b, c, d}
            tree.Insert(l)
        Next
        ' Querying with a leaf returns the other nodes whose boxes meet it; the asserts below show
        ' the leaf itself is not among them.
        Dim hits As List(Of BoundingVolumeTree.Node) = tree.Query(a)
        Assert.Contains(c, hits)
        Assert.DoesNotContain(b, hits)
        Assert.DoesNotContain(a, hits)
        ' The box from 10 to 11 falls in the gap between b (5 to 6) and d (20 to 21), so nothing
        ' is found.
        Assert.Empty(tree.Query(Cube(10, 11)))

        ' Moving a leaf re-files it; a removed leaf is no longer found.
        b.UpdateBounds(Cube(0.9F, 2))
        ' b now spans 0.9 to 2, which meets a on 0.9 to 1.
        Assert.Contains(b, tree.Query(a))
        tree.Remove(c)
        Assert.DoesNotContain(c, tree.Query(a))
        ' The box from -100 to 100 encloses every leaf, and after c is removed a, b and d remain,
        ' which gives three.
        Assert.Equal(3, tree.GetLeaves(tree.Query(Cube(-100, 100))).Count)
    End Sub

    <Fact>
    Public Sub PoolReusesWhatWasRemovedAndKeepsOrder()
        Dim pool As New ObjectPool2(Of List(Of Integer))()
        Dim first = pool.Add(), second = pool.Add(), third = pool.Add()
        Assert.Equal(3, pool.Count())
        pool.Remove(second)
        Assert.Equal(2, pool.Count())
        ' Removing second closes the gap, so third moves down from index 2 to index 1.
        Assert.Same(third, pool.Item(1))
        ' Add hands back the removed instance instead of a new list.
        Assert.Same(second, pool.Add())
        pool.RemoveAt(0)
        Assert.Same(third, pool.Item(0))
        Assert.Same(first, pool.Add())
        pool.Clear()
        Assert.Equal(0, pool.Count())
    End Sub

End Class
