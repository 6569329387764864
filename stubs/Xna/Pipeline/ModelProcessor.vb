' Part of the stand-in for the XNA Framework 3.1 (which does not run here): ModelProcessor and ModelContent (as far as
' the project's processors use them, and the layout ContentWriter writes a model in), and VertexBufferContent.
Imports Microsoft.Xna.Framework.Content.Pipeline.Graphics
Imports Microsoft.Xna.Framework.Content.Pipeline.Serialization.Compiler
Imports Microsoft.Xna.Framework.Graphics

Namespace Microsoft.Xna.Framework.Content.Pipeline.Processors

    ''' <summary>Turns a scene tree into a model: each geometry batch gets its material converted by ConvertMaterial.</summary>
    Public Class ModelProcessor
        Inherits ContentProcessor(Of NodeContent, ModelContent)

        Public Overrides Function Process(input As NodeContent, context As ContentProcessorContext) As ModelContent
            If input Is Nothing Then Throw New ArgumentNullException(NameOf(input))
            If context Is Nothing Then Throw New ArgumentNullException(NameOf(context))
            Dim converted As New Dictionary(Of MaterialContent, MaterialContent)
            ConvertMaterials(input, context, converted)
            Return New ModelContent(input)
        End Function

        ''' <summary>Each material is converted once; geometry without one gets a new BasicMaterialContent.</summary>
        Private Sub ConvertMaterials(node As NodeContent, context As ContentProcessorContext, converted As Dictionary(Of MaterialContent, MaterialContent))
            Dim mesh As MeshContent = TryCast(node, MeshContent)
            If mesh IsNot Nothing Then
                For Each geometry As GeometryContent In mesh.Geometry
                    Dim source As MaterialContent = geometry.Material
                    If source Is Nothing Then source = New BasicMaterialContent()
                    Dim result As MaterialContent = Nothing
                    If Not converted.TryGetValue(source, result) Then
                        result = ConvertMaterial(source, context)
                        converted.Add(source, result)
                    End If
                    geometry.Material = result
                Next
            End If
            For Each child As NodeContent In node.Children
                ConvertMaterials(child, context, converted)
            Next
        End Sub

        ''' <summary>The material as it is: nothing here compiles effects.</summary>
        Protected Overridable Function ConvertMaterial(material As MaterialContent, context As ContentProcessorContext) As MaterialContent
            Return material
        End Function
    End Class

    ''' <summary>A processed model: the scene it was built from, and the Tag a processor attaches.</summary>
    Public NotInheritable Class ModelContent
        Friend ReadOnly Root As NodeContent

        Friend Sub New(root As NodeContent)
            Me.Root = root
        End Sub

        Public Property Tag As Object

        ''' <summary>
        ''' Writes the model as the stand-in's ContentReader reads it back into a Model. Every node of the scene is a bone
        ''' (depth first, the root first): its name, its parent's index (-1 for none) and its Transform. Every mesh is a mesh
        ''' on its own node's bone: its name, that bone's index, a bounding sphere of its positions, the vertex data of its
        ''' geometry batches one after another (as a VertexBufferContent), their indices likewise, and one part per batch
        ''' (Int32 byte offset, base vertex 0, vertex count, first index, triangle count, stride; its vertex elements and
        ''' its material as WriteObject writes them). Then the Tag, as WriteObject writes it.
        ''' </summary>
        Friend Sub Write(output As ContentWriter)
            Dim nodes As New List(Of NodeContent)
            AddNodes(Root, nodes)
            output.Write(nodes.Count)
            For Each node As NodeContent In nodes
                output.Write(If(node.Name, ""))
                output.Write(nodes.IndexOf(node.Parent))
                output.Write(node.Transform)
            Next

            Dim meshes As List(Of MeshContent) = nodes.OfType(Of MeshContent)().ToList()
            output.Write(meshes.Count)
            For Each mesh As MeshContent In meshes
                output.Write(If(mesh.Name, ""))
                output.Write(nodes.IndexOf(mesh))
                Dim sphere As BoundingSphere = If(mesh.Positions.Count = 0, New BoundingSphere(), BoundingSphere.CreateFromPoints(mesh.Positions))
                output.Write(sphere.Center)
                output.Write(sphere.Radius)

                Dim buffers As New List(Of VertexBufferContent)
                Dim elements As New List(Of VertexElement())
                Dim vertexData As New List(Of Byte)
                Dim indices As New IndexCollection()
                For Each geometry As GeometryContent In mesh.Geometry
                    Dim buffer As VertexBufferContent = Nothing
                    Dim declaration As VertexElement() = Nothing
                    geometry.Vertices.CreateVertexBuffer(buffer, declaration, TargetPlatform.Windows)
                    buffers.Add(buffer)
                    elements.Add(declaration)
                    vertexData.AddRange(buffer.VertexData)
                    For Each index As Integer In geometry.Indices
                        indices.Add(index)
                    Next
                Next
                output.WriteObject(New VertexBufferContent(vertexData.ToArray()))
                output.WriteObject(indices)

                output.Write(mesh.Geometry.Count)
                Dim byteOffset As Integer = 0
                Dim firstIndex As Integer = 0
                For i As Integer = 0 To mesh.Geometry.Count - 1
                    Dim geometry As GeometryContent = mesh.Geometry(i)
                    output.Write(byteOffset)
                    output.Write(0)
                    output.Write(geometry.Vertices.VertexCount)
                    output.Write(firstIndex)
                    output.Write(geometry.Indices.Count \ 3)
                    output.Write(VertexDeclaration.GetVertexStrideSize(elements(i), 0))
                    output.WriteObject(elements(i))
                    output.WriteSharedResource(geometry.Material)
                    byteOffset += buffers(i).VertexData.Length
                    firstIndex += geometry.Indices.Count
                Next
            Next
            output.WriteObject(Tag)
        End Sub

        Private Shared Sub AddNodes(node As NodeContent, nodes As List(Of NodeContent))
            nodes.Add(node)
            For Each child As NodeContent In node.Children
                AddNodes(child, nodes)
            Next
        End Sub
    End Class

    ''' <summary>Packed vertex data, as made by VertexContent.CreateVertexBuffer.</summary>
    Public NotInheritable Class VertexBufferContent
        Inherits ContentItem

        Friend ReadOnly VertexData As Byte()

        Friend Sub New(vertexData As Byte())
            Me.VertexData = vertexData
        End Sub
    End Class

End Namespace
