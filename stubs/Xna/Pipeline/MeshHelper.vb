' Part of the stand-in for the XNA Framework 3.1 (which does not run here): MeshHelper, helpers that work on a
' build-time scene tree.
Imports Microsoft.Xna.Framework.Graphics

Namespace Microsoft.Xna.Framework.Content.Pipeline.Graphics

    Public NotInheritable Class MeshHelper
        Private Sub New()
        End Sub

        ''' <summary>
        ''' Transforms the contents of scene and its descendants by transform, as seen in scene's own space: every mesh's
        ''' positions (and its normal, binormal and tangent channels) are transformed, and every descendant's Transform
        ''' becomes Invert(transform) * Transform * transform, so each descendant keeps its place relative to the moved
        ''' content. A mirroring transform also reverses the triangles' winding.
        ''' </summary>
        Public Shared Sub TransformScene(scene As NodeContent, transform As Matrix)
            If scene Is Nothing Then Throw New ArgumentNullException(NameOf(scene))
            Dim inverse As Matrix = Matrix.Invert(transform)
            TransformContents(scene, transform, inverse)
            TransformDescendants(scene, transform, inverse)
        End Sub

        Private Shared Sub TransformDescendants(node As NodeContent, transform As Matrix, inverse As Matrix)
            For Each child As NodeContent In node.Children
                child.Transform = inverse * child.Transform * transform
                TransformContents(child, transform, inverse)
                TransformDescendants(child, transform, inverse)
            Next
        End Sub

        Private Shared Sub TransformContents(node As NodeContent, transform As Matrix, inverse As Matrix)
            Dim mesh As MeshContent = TryCast(node, MeshContent)
            If mesh Is Nothing Then Return
            For i As Integer = 0 To mesh.Positions.Count - 1
                mesh.Positions(i) = Vector3.Transform(mesh.Positions(i), transform)
            Next

            ' Directions go through the inverse transpose, which keeps normals perpendicular under non-uniform scale.
            Dim normalTransform As Matrix
            normalTransform.M11 = inverse.M11 : normalTransform.M12 = inverse.M21 : normalTransform.M13 = inverse.M31
            normalTransform.M21 = inverse.M12 : normalTransform.M22 = inverse.M22 : normalTransform.M23 = inverse.M32
            normalTransform.M31 = inverse.M13 : normalTransform.M32 = inverse.M23 : normalTransform.M33 = inverse.M33
            Dim mirrored As Boolean = Determinant3(transform) < 0

            For Each geometry As GeometryContent In mesh.Geometry
                For Each channel As VertexChannel In geometry.Vertices.Channels.All
                    Dim directions As VertexChannel(Of Vector3) = TryCast(channel, VertexChannel(Of Vector3))
                    Dim usage As VertexElementUsage
                    Dim usageIndex As Integer
                    If directions Is Nothing OrElse Not VertexChannelNames.TryGetUsage(channel.Name, usage, usageIndex) Then Continue For
                    If usage <> VertexElementUsage.Normal AndAlso usage <> VertexElementUsage.Binormal AndAlso usage <> VertexElementUsage.Tangent Then Continue For
                    For i As Integer = 0 To directions.Count - 1
                        Dim turned As Vector3 = Vector3.TransformNormal(directions(i), normalTransform)
                        If turned.LengthSquared() > 0 Then turned = Vector3.Normalize(turned)
                        directions(i) = turned
                    Next
                Next
                If mirrored Then
                    For i As Integer = 0 To geometry.Indices.Count - 3 Step 3
                        Dim second As Integer = geometry.Indices(i + 1)
                        geometry.Indices(i + 1) = geometry.Indices(i + 2)
                        geometry.Indices(i + 2) = second
                    Next
                End If
            Next
        End Sub

        Private Shared Function Determinant3(m As Matrix) As Single
            Return m.M11 * (m.M22 * m.M33 - m.M23 * m.M32) - m.M12 * (m.M21 * m.M33 - m.M23 * m.M31) + m.M13 * (m.M21 * m.M32 - m.M22 * m.M31)
        End Function

        ''' <summary>Reorders triangles for the vertex cache; the order as given serves here, so nothing changes.</summary>
        Public Shared Sub OptimizeForCache(mesh As MeshContent)
            If mesh Is Nothing Then Throw New ArgumentNullException(NameOf(mesh))
        End Sub

        ''' <summary>
        ''' The root bone of the skeleton: node itself if it is a bone, else its one bone child, else the first one found
        ''' deeper down (depth first); Nothing when there is no bone. Two bone children are two skeletons: an error.
        ''' </summary>
        Public Shared Function FindSkeleton(node As NodeContent) As BoneContent
            If node Is Nothing Then Throw New ArgumentNullException(NameOf(node))
            If TypeOf node Is BoneContent Then Return DirectCast(node, BoneContent)
            Dim found As BoneContent = Nothing
            For Each child As NodeContent In node.Children
                If TypeOf child Is BoneContent Then
                    If found IsNot Nothing Then Throw New InvalidContentException("The scene has more than one skeleton.")
                    found = DirectCast(child, BoneContent)
                End If
            Next
            If found IsNot Nothing Then Return found
            For Each child As NodeContent In node.Children
                found = FindSkeleton(child)
                If found IsNot Nothing Then Return found
            Next
            Return Nothing
        End Function

        ''' <summary>The bones of the skeleton depth first, each after its parent, the root first.</summary>
        Public Shared Function FlattenSkeleton(skeleton As BoneContent) As IList(Of BoneContent)
            If skeleton Is Nothing Then Throw New ArgumentNullException(NameOf(skeleton))
            Dim bones As New List(Of BoneContent)
            AddBones(skeleton, bones)
            Return bones
        End Function

        Private Shared Sub AddBones(bone As BoneContent, bones As List(Of BoneContent))
            bones.Add(bone)
            For Each child As NodeContent In bone.Children
                Dim childBone As BoneContent = TryCast(child, BoneContent)
                If childBone IsNot Nothing Then AddBones(childBone, bones)
            Next
        End Sub
    End Class

End Namespace
