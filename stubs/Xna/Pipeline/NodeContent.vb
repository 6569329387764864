' Part of the stand-in for the XNA Framework 3.1 (which does not run here): NodeContent (a node of a build-time scene
' tree), its child collection, and BoneContent.
Namespace Microsoft.Xna.Framework.Content.Pipeline.Graphics

    Public Class NodeContent
        Inherits ContentItem

        Private _parent As NodeContent
        Private ReadOnly _children As NodeContentCollection
        Private ReadOnly _animations As New AnimationContentDictionary()

        Public Sub New()
            Transform = Matrix.Identity
            _children = New NodeContentCollection(Me)
        End Sub

        ''' <summary>Relative to the parent.</summary>
        Public Property Transform As Matrix

        ''' <summary>Relative to the root: own transform, then the parent's absolute one.</summary>
        Public ReadOnly Property AbsoluteTransform As Matrix
            Get
                If _parent Is Nothing Then Return Transform
                Return Transform * _parent.AbsoluteTransform
            End Get
        End Property

        ''' <summary>Set by adding the node to another node's Children.</summary>
        Public ReadOnly Property Parent As NodeContent
            Get
                Return _parent
            End Get
        End Property

        Friend Sub SetParent(parent As NodeContent)
            _parent = parent
        End Sub

        Public ReadOnly Property Children As NodeContentCollection
            Get
                Return _children
            End Get
        End Property

        Public ReadOnly Property Animations As AnimationContentDictionary
            Get
                Return _animations
            End Get
        End Property
    End Class

    ''' <summary>A node's children; adding a node makes the owner its parent, removing it clears that.</summary>
    Public Class NodeContentCollection
        Inherits ObjectModel.Collection(Of NodeContent)

        Private ReadOnly _owner As NodeContent

        Friend Sub New(owner As NodeContent)
            _owner = owner
        End Sub

        Protected Overrides Sub InsertItem(index As Integer, item As NodeContent)
            Adopt(item)
            MyBase.InsertItem(index, item)
        End Sub

        Protected Overrides Sub SetItem(index As Integer, item As NodeContent)
            Dim old As NodeContent = Me(index)
            If old Is item Then Return
            Adopt(item)
            old.SetParent(Nothing)
            MyBase.SetItem(index, item)
        End Sub

        Protected Overrides Sub RemoveItem(index As Integer)
            Me(index).SetParent(Nothing)
            MyBase.RemoveItem(index)
        End Sub

        Protected Overrides Sub ClearItems()
            For Each child As NodeContent In Me
                child.SetParent(Nothing)
            Next
            MyBase.ClearItems()
        End Sub

        Private Sub Adopt(item As NodeContent)
            If item Is Nothing Then Throw New ArgumentNullException(NameOf(item))
            If item.Parent IsNot Nothing Then Throw New InvalidOperationException("The node already has a parent.")
            item.SetParent(_owner)
        End Sub
    End Class

    ''' <summary>A bone of a skeleton.</summary>
    Public Class BoneContent
        Inherits NodeContent
    End Class

End Namespace
