' Content-pipeline processor that turns an imported node tree into a MeshPartCollector for
' instanced drawing. Process stores the root node, the build context and a new collector in
' fields, then ProcessNode walks the tree depth-first; it flattens and cache-optimizes each mesh
' and sends each of its geometry parts on. ProcessGeometry validates each part, builds its vertex
' buffer and hands the buffer, with a converted material, to the collector. ConvertMaterial swaps
' the source material for one that uses TintableInstanced.fx with only the diffuse texture, and
' compiles each distinct source material once.
Imports Microsoft.Xna.Framework
Imports Microsoft.Xna.Framework.Graphics
Imports Microsoft.Xna.Framework.Content.Pipeline
Imports Microsoft.Xna.Framework.Content.Pipeline.Graphics
Imports Microsoft.Xna.Framework.Content.Pipeline.Processors

''' <summary>
''' DisplayName is the name the content pipeline shows when a processor is chosen for an asset.
''' </summary>
<ContentProcessor(DisplayName:="Alneren.XNA.ContentPipeline.CTintableInstancedModelProcessor")> _
Friend NotInheritable Class TintableInstancedModelProcessor
    Inherits ContentProcessor(Of NodeContent, MeshPartCollector)

    ' This is the easiest way to access this stuff.
    Dim RootNode As NodeContent
    Dim Context As ContentProcessorContext
    Dim Model As MeshPartCollector

    ''' <summary>
    ''' Keyed by the source material reference. It is never cleared, so entries persist across
    ''' Process calls on the same processor instance.
    ''' </summary>
    Dim mesh_dictionary As New Dictionary(Of MaterialContent, MaterialContent)

    ''' <summary>
    ''' The fields are set before the walk because ProcessGeometry and ConvertMaterial read Context,
    ''' RootNode and Model instead of taking them as arguments.
    ''' </summary>
    Public Overrides Function Process(ByVal input As NodeContent, ByVal build_context As ContentProcessorContext) As MeshPartCollector
        RootNode = input
        Me.Context = build_context
        Model = New MeshPartCollector()

        ProcessNode(input)

        Return Model
    End Function

    Private Sub ProcessNode(ByVal node As NodeContent)

        MeshHelper.TransformScene(node, node.Transform)
        ' The transform has just been baked into the geometry, so resetting it to identity keeps
        ' it from being applied a second time.
        node.Transform = Matrix.Identity

        ' Each of the child nodes has meshes.
        Dim mesh As MeshContent = TryCast(node, MeshContent)
        If Not mesh Is Nothing Then

            ' Optimizes for CPU cache.
            MeshHelper.OptimizeForCache(mesh)

            For Each geom As GeometryContent In mesh.Geometry
                ProcessGeometry(geom)
            Next
        End If

        ' Get child nodes.
        For Each subnode As NodeContent In node.Children
            ' Parents are processed before their children, so each child is handled after its
            ' parent's transform work.
            ProcessNode(subnode)
        Next
    End Sub

    Private Sub ProcessGeometry(ByVal geometry As GeometryContent)

        Dim numIndices As Integer = geometry.Indices.Count
        Dim numVertices As Integer = geometry.Vertices.VertexCount

        ' Make sure we can support this size of a mesh.
        If numVertices > 65535 Then
            ' A part with more than 65535 vertices fails the build for the whole asset.
            Throw New InvalidContentException(String.Format("An instanced mesh has {0} vertices (limit is 65535).", numVertices))
        End If

        If numVertices > 8191 Then
            ' The second argument is 65535 \ numVertices in integer division; 10000 vertices gives
            ' 6.
            Context.Logger.LogWarning(Nothing, RootNode.Identity, "A mesh has a lot of vertices. Instancing works best on simple objects like trees and crates. Complex objects like characters and machines should be rendered without instancing. If book needs more than {0} vertices, then instancing will not be effective.", numVertices, 65535 \ numVertices)
        End If

        Dim vertex_channels As VertexChannelCollection = geometry.Vertices.Channels

        Dim channel_number As Integer
        ' Only channel 0 may carry texture coordinates. Channels 1 through 4 fail the build, and
        ' higher channels are not checked.
        For channel_number = 1 To 4
            If vertex_channels.Contains(VertexChannelNames.TextureCoordinate(channel_number)) Then
                Throw New InvalidContentException(String.Format("An instanced mesh has a texture coordinate channel {0}. Channels cannot go higher than 0.", channel_number))
            End If
        Next

        'Get the vertex buffer, the shared declaration and pass information aout the vertex's declaration.
        Dim vertexBuffer As VertexBufferContent
        Dim vertex_elements As VertexElement()
        ' CreateVertexBuffer fills both vertexBuffer and vertex_elements through its ByRef
        ' parameters, for the build's target platform.
        geometry.Vertices.CreateVertexBuffer(vertexBuffer, vertex_elements, Context.TargetPlatform)

        ' The stride is computed from the same element list, for stream 0, so the stride the
        ' collector receives matches the buffer layout.
        Dim vertex_stride_size As Integer = VertexDeclaration.GetVertexStrideSize(vertex_elements, 0)

        ' Convert the material.
        Dim compiled_material As MaterialContent = ConvertMaterial(geometry.Material)

        ' Actually submit the information.
        Model.AddPart(numIndices, numVertices, vertex_stride_size, vertex_elements, vertexBuffer, geometry.Indices, compiled_material)
    End Sub

    Private Function ConvertMaterial(ByVal original_material As MaterialContent) As MaterialContent

        ' If this material is not logged, try to log it.
        If Not mesh_dictionary.ContainsKey(original_material) Then

            Dim newmat As New EffectMaterialContent()

            newmat.Effect = New ExternalReference(Of EffectContent)("TintableInstanced.fx")

            ' A material without a DIFFUSE texture fails the build instead of falling back to
            ' another texture.
            If Not original_material.Textures.ContainsKey("DIFFUSE") Then
                Throw New InvalidContentException("You have not selected a texture to be used as the diffuse texture.")
            End If

            newmat.Textures.Add("DIFFUSE", original_material.Textures("DIFFUSE"))

            ' The built-in MaterialProcessor compiles the new material. Textures and settings of
            ' the source material other than DIFFUSE are not carried over.
            mesh_dictionary(original_material) = Context.Convert(Of MaterialContent, MaterialContent)(newmat, "MaterialProcessor")
        End If

        Return mesh_dictionary(original_material)
    End Function

End Class ' TintableInstancedModelProcessor
