' Part of the stand-in for the XNA Framework 3.1 (which does not run here): ModelMeshPart and ModelMeshPartCollection.
' A part keeps where its vertices and indices lie in the mesh's buffers, and its effect.
Imports System.Collections.ObjectModel

Namespace Microsoft.Xna.Framework.Graphics

    Public NotInheritable Class ModelMeshPart
        Private ReadOnly _streamOffset As Integer
        Private ReadOnly _baseVertex As Integer
        Private ReadOnly _numVertices As Integer
        Private ReadOnly _startIndex As Integer
        Private ReadOnly _primitiveCount As Integer
        Private ReadOnly _vertexStride As Integer
        Private ReadOnly _vertexDeclaration As VertexDeclaration
        Private _effect As Effect

        Friend Sub New(streamOffset As Integer, baseVertex As Integer, numVertices As Integer, startIndex As Integer, primitiveCount As Integer, vertexStride As Integer, vertexDeclaration As VertexDeclaration, effect As Effect)
            _streamOffset = streamOffset
            _baseVertex = baseVertex
            _numVertices = numVertices
            _startIndex = startIndex
            _primitiveCount = primitiveCount
            _vertexStride = vertexStride
            _vertexDeclaration = vertexDeclaration
            _effect = effect
        End Sub

        ''' <summary>The mesh the part belongs to (set by the mesh).</summary>
        Friend Property Mesh As ModelMesh

        Public Property Effect As Effect
            Get
                Return _effect
            End Get
            Set(value As Effect)
                _effect = value
                If Mesh IsNot Nothing Then Mesh.RefreshEffects()
            End Set
        End Property

        Public ReadOnly Property StreamOffset As Integer
            Get
                Return _streamOffset
            End Get
        End Property

        Public ReadOnly Property BaseVertex As Integer
            Get
                Return _baseVertex
            End Get
        End Property

        Public ReadOnly Property NumVertices As Integer
            Get
                Return _numVertices
            End Get
        End Property

        Public ReadOnly Property StartIndex As Integer
            Get
                Return _startIndex
            End Get
        End Property

        Public ReadOnly Property PrimitiveCount As Integer
            Get
                Return _primitiveCount
            End Get
        End Property

        Public ReadOnly Property VertexStride As Integer
            Get
                Return _vertexStride
            End Get
        End Property

        Public ReadOnly Property VertexDeclaration As VertexDeclaration
            Get
                Return _vertexDeclaration
            End Get
        End Property
    End Class

    Public NotInheritable Class ModelMeshPartCollection
        Inherits ReadOnlyCollection(Of ModelMeshPart)

        Friend Sub New(parts As IList(Of ModelMeshPart))
            MyBase.New(parts)
        End Sub
    End Class

End Namespace
