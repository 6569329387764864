' Part of the stand-in for the XNA Framework 3.1 (which does not run here): MeshContent (a node holding positions and
' geometry batches), PositionCollection, GeometryContent, its collection, and IndexCollection.
Namespace Microsoft.Xna.Framework.Content.Pipeline.Graphics

    Public Class MeshContent
        Inherits NodeContent

        Private ReadOnly _positions As New PositionCollection()
        Private ReadOnly _geometry As GeometryContentCollection

        Public Sub New()
            _geometry = New GeometryContentCollection(Me)
        End Sub

        ''' <summary>The mesh's positions, shared by its geometry batches through their position indices.</summary>
        Public ReadOnly Property Positions As PositionCollection
            Get
                Return _positions
            End Get
        End Property

        Public ReadOnly Property Geometry As GeometryContentCollection
            Get
                Return _geometry
            End Get
        End Property
    End Class

    Public NotInheritable Class PositionCollection
        Inherits ObjectModel.Collection(Of Vector3)
    End Class

    ''' <summary>One batch of triangles of a mesh with one material: vertices and a triangle list of indices.</summary>
    Public Class GeometryContent
        Inherits ContentItem

        Private ReadOnly _vertices As VertexContent
        Private ReadOnly _indices As New IndexCollection()
        Friend Parent As MeshContent

        Public Sub New()
            _vertices = New VertexContent(Me)
        End Sub

        Public ReadOnly Property Vertices As VertexContent
            Get
                Return _vertices
            End Get
        End Property

        Public ReadOnly Property Indices As IndexCollection
            Get
                Return _indices
            End Get
        End Property

        Public Property Material As MaterialContent
    End Class

    ''' <summary>A mesh's geometry batches; adding one makes the mesh its parent.</summary>
    Public NotInheritable Class GeometryContentCollection
        Inherits ObjectModel.Collection(Of GeometryContent)

        Private ReadOnly _owner As MeshContent

        Friend Sub New(owner As MeshContent)
            _owner = owner
        End Sub

        Protected Overrides Sub InsertItem(index As Integer, item As GeometryContent)
            If item Is Nothing Then Throw New ArgumentNullException(NameOf(item))
            item.Parent = _owner
            MyBase.InsertItem(index, item)
        End Sub

        Protected Overrides Sub SetItem(index As Integer, item As GeometryContent)
            If item Is Nothing Then Throw New ArgumentNullException(NameOf(item))
            Me(index).Parent = Nothing
            item.Parent = _owner
            MyBase.SetItem(index, item)
        End Sub

        Protected Overrides Sub RemoveItem(index As Integer)
            Me(index).Parent = Nothing
            MyBase.RemoveItem(index)
        End Sub

        Protected Overrides Sub ClearItems()
            For Each item As GeometryContent In Me
                item.Parent = Nothing
            Next
            MyBase.ClearItems()
        End Sub
    End Class

    ''' <summary>Vertex indices, three per triangle.</summary>
    Public NotInheritable Class IndexCollection
        Inherits ObjectModel.Collection(Of Integer)
    End Class

End Namespace
