' Part of the stand-in for the XNA Framework 3.1 (which does not run here): ModelMesh, ModelMeshCollection and
' ModelEffectCollection. A mesh keeps its buffers, parts and bounding sphere; its Effects are the distinct effects of its
' parts (kept up to date when a part's Effect is set); Draw does nothing.
Imports System.Collections.ObjectModel

Namespace Microsoft.Xna.Framework.Graphics

    Public NotInheritable Class ModelMesh
        Private ReadOnly _name As String
        Private ReadOnly _parentBone As ModelBone
        Private ReadOnly _boundingSphere As BoundingSphere
        Private ReadOnly _vertexBuffer As VertexBuffer
        Private ReadOnly _indexBuffer As IndexBuffer
        Private ReadOnly _meshParts As ModelMeshPartCollection
        Private ReadOnly _effects As New ModelEffectCollection()

        Friend Sub New(name As String, parentBone As ModelBone, boundingSphere As BoundingSphere, vertexBuffer As VertexBuffer, indexBuffer As IndexBuffer, parts As IList(Of ModelMeshPart))
            _name = name
            _parentBone = parentBone
            _boundingSphere = boundingSphere
            _vertexBuffer = vertexBuffer
            _indexBuffer = indexBuffer
            _meshParts = New ModelMeshPartCollection(parts)
            For Each part As ModelMeshPart In parts
                part.Mesh = Me
            Next
            RefreshEffects()
        End Sub

        Friend ReadOnly Property Name As String
            Get
                Return _name
            End Get
        End Property

        Public ReadOnly Property ParentBone As ModelBone
            Get
                Return _parentBone
            End Get
        End Property

        ''' <summary>Encloses the mesh's vertices (in the mesh's own space).</summary>
        Public ReadOnly Property BoundingSphere As BoundingSphere
            Get
                Return _boundingSphere
            End Get
        End Property

        Public ReadOnly Property VertexBuffer As VertexBuffer
            Get
                Return _vertexBuffer
            End Get
        End Property

        Public ReadOnly Property IndexBuffer As IndexBuffer
            Get
                Return _indexBuffer
            End Get
        End Property

        Public ReadOnly Property MeshParts As ModelMeshPartCollection
            Get
                Return _meshParts
            End Get
        End Property

        Public ReadOnly Property Effects As ModelEffectCollection
            Get
                Return _effects
            End Get
        End Property

        Public Sub Draw()
        End Sub

        ''' <summary>Makes Effects the distinct effects of the parts, in part order.</summary>
        Friend Sub RefreshEffects()
            _effects.SetEffects(_meshParts)
        End Sub
    End Class

    Public NotInheritable Class ModelMeshCollection
        Inherits ReadOnlyCollection(Of ModelMesh)

        Friend Sub New(meshes As IList(Of ModelMesh))
            MyBase.New(meshes)
        End Sub
    End Class

    Public NotInheritable Class ModelEffectCollection
        Inherits ReadOnlyCollection(Of Effect)

        Friend Sub New()
            MyBase.New(New List(Of Effect)())
        End Sub

        Friend Sub SetEffects(parts As IEnumerable(Of ModelMeshPart))
            Items.Clear()
            For Each part As ModelMeshPart In parts
                If part.Effect IsNot Nothing AndAlso Not Items.Contains(part.Effect) Then Items.Add(part.Effect)
            Next
        End Sub
    End Class

End Namespace
