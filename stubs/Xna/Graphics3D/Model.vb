' Part of the stand-in for the XNA Framework 3.1 (which does not run here): Model, ModelBone and ModelBoneCollection.
' Bone transforms are real (absolute = own transform times the parent's absolute transform); drawing does nothing.
Imports System.Collections.ObjectModel

Namespace Microsoft.Xna.Framework.Graphics

    Public NotInheritable Class Model
        Private ReadOnly _bones As ModelBoneCollection
        Private ReadOnly _meshes As ModelMeshCollection
        Private ReadOnly _root As ModelBone

        ''' <summary>An empty model: no bones, no meshes.</summary>
        Public Sub New()
            Me.New(New List(Of ModelBone)(), New List(Of ModelMesh)())
        End Sub

        ''' <summary>bones in index order, each parent before its children; the first bone is the root.</summary>
        Friend Sub New(bones As IList(Of ModelBone), meshes As IList(Of ModelMesh))
            _bones = New ModelBoneCollection(bones)
            _meshes = New ModelMeshCollection(meshes)
            If bones.Count > 0 Then _root = bones(0)
        End Sub

        Public ReadOnly Property Bones As ModelBoneCollection
            Get
                Return _bones
            End Get
        End Property

        Public ReadOnly Property Meshes As ModelMeshCollection
            Get
                Return _meshes
            End Get
        End Property

        Public ReadOnly Property Root As ModelBone
            Get
                Return _root
            End Get
        End Property

        Public Property Tag As Object

        Public Sub CopyAbsoluteBoneTransformsTo(destinationBoneTransforms As Matrix())
            CheckLength(destinationBoneTransforms, "destinationBoneTransforms")
            For i As Integer = 0 To _bones.Count - 1
                Dim bone As ModelBone = _bones(i)
                If bone.Parent Is Nothing Then
                    destinationBoneTransforms(i) = bone.Transform
                Else
                    destinationBoneTransforms(i) = bone.Transform * destinationBoneTransforms(bone.Parent.Index)
                End If
            Next
        End Sub

        Public Sub CopyBoneTransformsFrom(sourceBoneTransforms As Matrix())
            CheckLength(sourceBoneTransforms, "sourceBoneTransforms")
            For i As Integer = 0 To _bones.Count - 1
                _bones(i).Transform = sourceBoneTransforms(i)
            Next
        End Sub

        Public Sub CopyBoneTransformsTo(destinationBoneTransforms As Matrix())
            CheckLength(destinationBoneTransforms, "destinationBoneTransforms")
            For i As Integer = 0 To _bones.Count - 1
                destinationBoneTransforms(i) = _bones(i).Transform
            Next
        End Sub

        Private Sub CheckLength(transforms As Matrix(), name As String)
            If transforms Is Nothing Then Throw New ArgumentNullException(name)
            If transforms.Length < _bones.Count Then Throw New ArgumentOutOfRangeException(name)
        End Sub
    End Class

    Public NotInheritable Class ModelBone
        Private ReadOnly _name As String
        Private ReadOnly _index As Integer
        Private ReadOnly _parent As ModelBone

        Friend Sub New(name As String, index As Integer, transform As Matrix, parent As ModelBone)
            _name = name
            _index = index
            Me.Transform = transform
            _parent = parent
        End Sub

        Public ReadOnly Property Index As Integer
            Get
                Return _index
            End Get
        End Property

        ''' <summary>
        ''' Name, Parent and Transform are Friend here, while XNA 3.1's ModelBone makes all three
        ''' public (Transform readable and settable), so game code can reach bone names, parents and
        ''' relative transforms only through Model's copy methods.
        ''' </summary>
        Friend ReadOnly Property Name As String
            Get
                Return _name
            End Get
        End Property

        Friend ReadOnly Property Parent As ModelBone
            Get
                Return _parent
            End Get
        End Property

        ''' <summary>Relative to the parent bone.</summary>
        Friend Property Transform As Matrix
    End Class

    Public NotInheritable Class ModelBoneCollection
        Inherits ReadOnlyCollection(Of ModelBone)

        Friend Sub New(bones As IList(Of ModelBone))
            MyBase.New(bones)
        End Sub
    End Class

End Namespace
