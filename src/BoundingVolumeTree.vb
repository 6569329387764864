Imports Microsoft.Xna.Framework

''' <summary>
''' A dynamic tree of axis-aligned boxes. Every leaf holds one box; every inner node has two
''' children and the box around both. A leaf goes in beside the node whose box grows least by
''' taking it, so nearby leaves end up under the same branches, and a query only descends into
''' boxes that overlap the one asked about. A leaf belongs to at most one tree at a time.
''' </summary>
Friend NotInheritable Class BoundingVolumeTree
    Private _root As Node

    ''' <summary>
    ''' A place in the tree: a LeafNode, or an inner node joining two children.
    ''' </summary>
    Friend Class Node
        Private _bounds As BoundingBox
        Friend Parent As Node
        Friend FirstChild As Node
        Friend SecondChild As Node
        ''' <summary>
        ''' Steps down to the deepest leaf below: 0 for a leaf.
        ''' </summary>
        Friend Height As Integer

        Friend Sub New(ByVal bounds As BoundingBox)
            _bounds = bounds
        End Sub

        Friend Function GetBounds() As BoundingBox
            Return _bounds
        End Function

        Friend Sub SetBounds(ByVal bounds As BoundingBox)
            _bounds = bounds
        End Sub

        Friend Function IsLeaf() As Boolean
            Return TypeOf Me Is LeafNode
        End Function
    End Class

    ''' <summary>
    ''' What the tree holds: a box, kept in step with its owner through UpdateBounds.
    ''' </summary>
    Friend Class LeafNode
        Inherits Node
        Friend Tree As BoundingVolumeTree

        Friend Sub New(ByVal bounds As BoundingBox)
            MyBase.New(bounds)
        End Sub

        ''' <summary>
        ''' Sets the box; a leaf in a tree is taken out and put back, so the branches above it
        ''' follow the new box.
        ''' </summary>
        Friend Sub UpdateBounds(ByVal bounds As BoundingBox)
            Dim owner As BoundingVolumeTree = Tree
            If owner Is Nothing Then
                SetBounds(bounds)
            Else
                owner.Remove(Me)
                SetBounds(bounds)
                owner.Insert(Me)
            End If
        End Sub
    End Class

    ''' <summary>
    ''' center is the middle of what the tree will hold. The tree grows its boxes around whatever
    ''' is inserted, so it needs no fixed center or extent, and the value is not used.
    ''' </summary>
    Public Sub New(ByVal center As Vector3)
    End Sub

    ''' <summary>
    ''' Adds the leaf. A leaf that is already in a tree is left where it is.
    ''' </summary>
    Public Sub Insert(ByVal leaf As LeafNode)
        If leaf.Tree IsNot Nothing Then Return
        leaf.Tree = Me
        leaf.Parent = Nothing
        leaf.Height = 0
        If _root Is Nothing Then
            _root = leaf
            Return
        End If

        ' Walks down toward the child whose box grows least, and stops where joining the current
        ' node directly costs less than going further.
        Dim box As BoundingBox = leaf.GetBounds()
        Dim sibling As Node = _root
        Do While Not sibling.IsLeaf()
            Dim joined As Single = SurfaceArea(Merge(sibling.GetBounds(), box))
            Dim here As Single = 2.0F * joined
            Dim inherited As Single = 2.0F * (joined - SurfaceArea(sibling.GetBounds()))
            Dim firstCost As Single = DescendCost(sibling.FirstChild, box) + inherited
            Dim secondCost As Single = DescendCost(sibling.SecondChild, box) + inherited
            If here < firstCost AndAlso here < secondCost Then Exit Do
            sibling = If(firstCost <= secondCost, sibling.FirstChild, sibling.SecondChild)
        Loop

        ' A new inner node takes the sibling's place and holds the sibling and the leaf.
        Dim oldParent As Node = sibling.Parent
        Dim joint As New Node(Merge(sibling.GetBounds(), box))
        joint.Height = sibling.Height + 1
        joint.Parent = oldParent
        joint.FirstChild = sibling
        joint.SecondChild = leaf
        sibling.Parent = joint
        leaf.Parent = joint
        If oldParent Is Nothing Then
            _root = joint
        ElseIf oldParent.FirstChild Is sibling Then
            oldParent.FirstChild = joint
        Else
            oldParent.SecondChild = joint
        End If
        Refit(joint)
    End Sub

    ''' <summary>
    ''' Takes the leaf out; its sibling moves up into their parent's place. A leaf of another tree,
    ''' or of none, is ignored.
    ''' </summary>
    Public Sub Remove(ByVal leaf As LeafNode)
        If leaf.Tree IsNot Me Then Return
        leaf.Tree = Nothing
        Dim parent As Node = leaf.Parent
        leaf.Parent = Nothing
        If parent Is Nothing Then
            _root = Nothing
            Return
        End If

        Dim sibling As Node = If(parent.FirstChild Is leaf, parent.SecondChild, parent.FirstChild)
        Dim grandParent As Node = parent.Parent
        sibling.Parent = grandParent
        If grandParent Is Nothing Then
            _root = sibling
        Else
            If grandParent.FirstChild Is parent Then
                grandParent.FirstChild = sibling
            Else
                grandParent.SecondChild = sibling
            End If
            Refit(grandParent)
        End If
        parent.Parent = Nothing
        parent.FirstChild = Nothing
        parent.SecondChild = Nothing
    End Sub

    ''' <summary>
    ''' The other leaves whose boxes overlap this leaf's box (touching counts); the leaf itself is
    ''' not among them.
    ''' </summary>
    Public Function Query(ByVal leaf As LeafNode) As List(Of Node)
        Dim found As List(Of Node) = Query(leaf.GetBounds())
        found.Remove(leaf)
        Return found
    End Function

    ''' <summary>
    ''' The leaves whose boxes overlap bounds (touching counts).
    ''' </summary>
    Public Function Query(ByVal bounds As BoundingBox) As List(Of Node)
        Dim found As New List(Of Node)
        If _root Is Nothing Then Return found
        Dim pending As New Stack(Of Node)
        pending.Push(_root)
        Do While pending.Count > 0
            Dim current As Node = pending.Pop()
            If Not Overlaps(current.GetBounds(), bounds) Then Continue Do
            If current.IsLeaf() Then
                found.Add(current)
            Else
                pending.Push(current.FirstChild)
                pending.Push(current.SecondChild)
            End If
        Loop
        Return found
    End Function

    ''' <summary>
    ''' Every leaf at or under the given nodes, each node's leaves in tree order.
    ''' </summary>
    Public Function GetLeaves(ByVal nodes As List(Of Node)) As List(Of LeafNode)
        Dim leaves As New List(Of LeafNode)
        Dim pending As New Stack(Of Node)
        For Each start As Node In nodes
            pending.Push(start)
            Do While pending.Count > 0
                Dim current As Node = pending.Pop()
                If current.IsLeaf() Then
                    leaves.Add(DirectCast(current, LeafNode))
                Else
                    pending.Push(current.SecondChild)
                    pending.Push(current.FirstChild)
                End If
            Loop
        Next
        Return leaves
    End Function

    ''' <summary>
    ''' Cost of going down into node to place box there: what its box would grow by, or, for a
    ''' leaf, the whole box the new pair would have.
    ''' </summary>
    Private Shared Function DescendCost(ByVal node As Node, ByVal box As BoundingBox) As Single
        Dim merged As Single = SurfaceArea(Merge(node.GetBounds(), box))
        If node.IsLeaf() Then Return merged
        Return merged - SurfaceArea(node.GetBounds())
    End Function

    ''' <summary>
    ''' Rebuilds the boxes and heights from node up to the root after a child changed, rotating
    ''' each node on the way whose two sides differ in height by more than one, so that leaves
    ''' inserted in order (a mesh's triangles) do not pile up into one long branch.
    ''' </summary>
    Private Sub Refit(ByVal node As Node)
        Do While node IsNot Nothing
            node = Balance(node)
            node.Height = 1 + Math.Max(node.FirstChild.Height, node.SecondChild.Height)
            node.SetBounds(Merge(node.FirstChild.GetBounds(), node.SecondChild.GetBounds()))
            node = node.Parent
        Loop
    End Sub

    ''' <summary>
    ''' If one child of top is more than one level taller than the other, that child takes top's
    ''' place: top becomes its first child and keeps the child's shorter grandchild, the taller
    ''' grandchild stays with the risen child. Returns the node now in top's place.
    ''' </summary>
    Private Function Balance(ByVal top As Node) As Node
        If top.IsLeaf() OrElse top.Height < 2 Then Return top
        Dim lean As Integer = top.SecondChild.Height - top.FirstChild.Height
        If lean > 1 Then Return Rotate(top, top.SecondChild, top.FirstChild)
        If lean < -1 Then Return Rotate(top, top.FirstChild, top.SecondChild)
        Return top
    End Function

    Private Function Rotate(ByVal top As Node, ByVal rising As Node, ByVal staying As Node) As Node
        Dim taller As Node = rising.FirstChild
        Dim shorter As Node = rising.SecondChild
        If shorter.Height > taller.Height Then
            taller = rising.SecondChild
            shorter = rising.FirstChild
        End If

        rising.Parent = top.Parent
        If top.Parent Is Nothing Then
            _root = rising
        ElseIf top.Parent.FirstChild Is top Then
            top.Parent.FirstChild = rising
        Else
            top.Parent.SecondChild = rising
        End If
        rising.FirstChild = top
        rising.SecondChild = taller
        top.Parent = rising

        top.FirstChild = staying
        top.SecondChild = shorter
        shorter.Parent = top

        top.Height = 1 + Math.Max(staying.Height, shorter.Height)
        top.SetBounds(Merge(staying.GetBounds(), shorter.GetBounds()))
        rising.Height = 1 + Math.Max(top.Height, taller.Height)
        rising.SetBounds(Merge(top.GetBounds(), taller.GetBounds()))
        Return rising
    End Function

    Private Shared Function Merge(ByVal first As BoundingBox, ByVal second As BoundingBox) As BoundingBox
        Return New BoundingBox(New Vector3(Math.Min(first.Min.X, second.Min.X), Math.Min(first.Min.Y, second.Min.Y), Math.Min(first.Min.Z, second.Min.Z)), _
                               New Vector3(Math.Max(first.Max.X, second.Max.X), Math.Max(first.Max.Y, second.Max.Y), Math.Max(first.Max.Z, second.Max.Z)))
    End Function

    ''' <summary>
    ''' Surface area rather than volume, so flat boxes (a triangle lying in an axis plane) still
    ''' weigh something.
    ''' </summary>
    Private Shared Function SurfaceArea(ByVal box As BoundingBox) As Single
        Dim size As Vector3 = box.Max - box.Min
        Return 2.0F * (size.X * size.Y + size.Y * size.Z + size.Z * size.X)
    End Function

    Private Shared Function Overlaps(ByVal first As BoundingBox, ByVal second As BoundingBox) As Boolean
        Return first.Min.X <= second.Max.X AndAlso first.Max.X >= second.Min.X AndAlso _
               first.Min.Y <= second.Max.Y AndAlso first.Max.Y >= second.Min.Y AndAlso _
               first.Min.Z <= second.Max.Z AndAlso first.Max.Z >= second.Min.Z
    End Function
End Class
