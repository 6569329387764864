' Content-pipeline processor that walks the node tree depth-first and bakes each node's transform
' into its geometry. Every geometry block becomes a part on a MeshPartCollector, with its vertex
' buffer, element layout, stride, indices and a converted material. Each block is first checked
' against vertex-count and texture-channel limits. ConvertMaterial builds one effect material per
' source material and caches it, so parts that share a source material get the same converted
' instance.
Imports Microsoft.Xna.Framework.Content.Pipeline
Imports Microsoft.Xna.Framework.Content.Pipeline.Processors
Imports Microsoft.Xna.Framework.Content.Pipeline.Graphics
Imports Microsoft.Xna.Framework.Graphics
Imports Microsoft.Xna.Framework

<ContentProcessor(DisplayName:="Alneren.XNA.ContentPipeline.CBasicInstancedModel")> _
Friend NotInheritable Class InstancedModelProcessor
    Inherits ContentProcessor(Of NodeContent, MeshPartCollector)

    ''' <summary>
    ''' RootNode, ProcessorContext and Model are set at the start of each Process call and read by
    ''' the helpers, so the helpers work only inside a Process call.
    ''' </summary>
    Dim RootNode As NodeContent
    Dim ProcessorContext As ContentProcessorContext
    Dim Model As MeshPartCollector
    Dim materials As New Dictionary(Of MaterialContent, MaterialContent)
    ''' <summary>
    ''' Stands in for geometry that has no material assigned.
    ''' </summary>
    Dim missingMaterial As New BasicMaterialContent()

    Public Overrides Function Process(ByVal input As NodeContent, ByVal context As ContentProcessorContext) As MeshPartCollector

        RootNode = input
        ProcessorContext = context
        Model = New MeshPartCollector()

        ProcessNode(input)

        Return Model
    End Function

    Private Sub ProcessNode(ByVal node As NodeContent)

        ' Applies the node's own transform to its subtree and then sets it to identity, so the
        ' placement ends up in the vertex data and isn't applied a second time.
        MeshHelper.TransformScene(node, node.Transform)

        node.Transform = Matrix.Identity

        Dim geometry As MeshContent = TryCast(node, MeshContent)
        If geometry IsNot Nothing Then
            MeshHelper.OptimizeForCache(geometry)
            For Each element As GeometryContent In geometry.Geometry
                ProcessGeometry(node, element)
            Next
        End If

        For Each child As NodeContent In node.Children
            ProcessNode(child)
        Next
    End Sub

    Private Sub ProcessGeometry(ByVal node As NodeContent, ByVal geometry As GeometryContent)
        Dim indexCount As Integer = geometry.Indices.Count
        Dim vertexCount As Integer = geometry.Vertices.VertexCount
        ' More than 65535 vertices is rejected. Above 8191 the build only warns, and the count
        ' shown is 65535 \ vertexCount; for example, 10000 vertices gives 6.
        If vertexCount > 65535 Then
            Throw New InvalidContentException(String.Format("The model contained {0} vertices, should be max 65535", vertexCount))
        ElseIf vertexCount > 8191 Then
            ProcessorContext.Logger.LogWarning(Nothing, RootNode.Identity, "The model had over 8191 vertices. This means that instancing the model {1} times or more will cause it to dissapear at certain angles", _
                                               New Object() {vertexCount, 65535 \ vertexCount})
        End If

        Dim channels As VertexChannelCollection = geometry.Vertices.Channels

        ' Only texture-coordinate channel 0 is accepted. The first of channels 1 to 4 that exists
        ' aborts the build, and its index is reported.
        For i = 1 To 4

            If channels.Contains(VertexChannelNames.TextureCoordinate(i)) Then

                Throw New InvalidContentException(String.Format("Model vertices are not allowed to have more than 1 texture coordinate channel, {0} was found.", i))

            End If

        Next

        Dim bufferContent As VertexBufferContent
        Dim vertexElements As VertexElement()

        ' Fills bufferContent and vertexElements from the vertex channels for the target platform.
        ' The stride is then derived from those elements for stream 0.
        geometry.Vertices.CreateVertexBuffer(bufferContent, vertexElements, ProcessorContext.TargetPlatform)

        Dim vertexStride As Integer = VertexDeclaration.GetVertexStrideSize(vertexElements, 0)

        Dim material As MaterialContent = ConvertMaterial(node, geometry.Material)

        Model.AddPart(indexCount, vertexCount, vertexStride, vertexElements, bufferContent, geometry.Indices, material)
    End Sub

    Private Function ConvertMaterial(ByVal node As NodeContent, ByVal material As MaterialContent) As MaterialContent

        ' All geometry without a material shares the one missingMaterial, so it maps to a single
        ' cache entry. A new BasicMaterialContent has no textures, so it takes the fallback path
        ' below.
        If material Is Nothing Then
            material = missingMaterial
        End If
        If Not materials.ContainsKey(material) Then
            Dim effectMaterial As New EffectMaterialContent()
            Dim textureSource As MaterialContent = material
            Console.WriteLine(RootNode.Identity.ToString())
            Console.WriteLine(RootNode.Identity.SourceFilename)

            effectMaterial.Effect = New ExternalReference(Of EffectContent)("Coniclysm.fx")

            ' Fallback: borrow the texture of the first source material in the cache, or fail if
            ' nothing has been cached yet. Which material comes first follows Dictionary
            ' enumeration order.
            If Not material.Textures.ContainsKey("Texture") Then
                ProcessorContext.Logger.LogWarning(Nothing, RootNode.Identity, "Model {0}, mesh {1} has no diffuse texture. Using one from mesh ", _
                                                   New Object() {material.Name, node.Name})
                If materials.Count > 0 Then
                    ProcessorContext.Logger.LogWarning(Nothing, RootNode.Identity, "Using texture from another material! You should do this manually to prevent unpredictable results")
                    For Each kvp In materials
                        textureSource = kvp.Key
                        Exit For
                    Next

                Else

                    Throw New InvalidContentException("Cannot have a model with no textures! (TM)")

                End If
            End If

            ' The texture is copied under the same key onto a fresh effect material. The output of
            ' the "EffectProcessor" conversion is what gets cached and returned.
            effectMaterial.Textures.Add("Texture", textureSource.Textures("Texture"))
            materials(material) = ProcessorContext.Convert(Of MaterialContent, MaterialContent)(effectMaterial, "EffectProcessor")

        End If

        Return materials(material)

    End Function

End Class
