' Part of the stand-in for the XNA Framework 3.1 (which does not run here): ModelProcessor and ModelContent (as far as
' the project's processors use them), and VertexBufferContent.
Imports Microsoft.Xna.Framework.Content.Pipeline.Graphics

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
