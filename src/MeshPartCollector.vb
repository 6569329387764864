' Gathers mesh part data during content processing and serializes it in one pass. AddPart packs
' each part's counts, vertex layout, buffers and material into a private record, and WriteTo
' writes the part count followed by each record's fields in a fixed order. A reader must consume
' the fields in that same order.
#Region "Using Directives"
Imports Microsoft.Xna.Framework.Content.Pipeline.Processors
Imports Microsoft.Xna.Framework.Content.Pipeline.Serialization.Compiler
Imports Microsoft.Xna.Framework.Graphics
Imports GraphicsModule = Microsoft.Xna.Framework.Content.Pipeline.Graphics
#End Region

''' <summary>Collects mesh parts and writes them to content output.</summary>
Friend NotInheritable Class MeshPartCollector

    ''' <summary>
    ''' Parts are written in the order AddPart received them.
    ''' </summary>
    Private _subObjects As New List(Of MeshPart)

    Public Sub AddPart(ByVal vertexCount As Integer, ByVal vertexStride As Integer, ByVal indexCount As Integer, ByVal declaration() As VertexElement, ByVal vertices As VertexBufferContent, ByVal indices As GraphicsModule.IndexCollection, ByVal material As GraphicsModule.MaterialContent)
        Dim newSubModel As New MeshPart
        newSubModel.VertexCount = vertexCount
        newSubModel.VertexStride = vertexStride
        newSubModel.IndexCount = indexCount
        newSubModel.VertexElements = declaration
        newSubModel.VertexBuffer = vertices
        newSubModel.IndexBuffer = indices
        newSubModel.Material = material

        _subObjects.Add(newSubModel)
    End Sub

    Public Sub WriteTo(ByVal output As ContentWriter)

        ' The count comes first so a reader knows how many records follow.
        output.Write(_subObjects.Count)
        For Each subObj As MeshPart In _subObjects
            output.Write(subObj.VertexCount)
            output.Write(subObj.VertexStride)
            output.Write(subObj.IndexCount)
            output.WriteObject(Of VertexElement())(subObj.VertexElements)
            output.WriteObject(Of VertexBufferContent)(subObj.VertexBuffer)
            output.WriteObject(Of GraphicsModule.IndexCollection)(subObj.IndexBuffer)
            ' Written as a shared resource, so a material used by several parts is stored once and
            ' referenced from each of them.
            output.WriteSharedResource(Of GraphicsModule.MaterialContent)(subObj.Material)
        Next

    End Sub

    ''' <summary>
    ''' Plain field holder with no behavior, used only inside this class.
    ''' </summary>
    Private NotInheritable Class MeshPart
        Public VertexCount As Integer
        Public VertexStride As Integer
        Public IndexCount As Integer

        Public VertexElements As VertexElement()
        Public VertexBuffer As VertexBufferContent
        Public IndexBuffer As GraphicsModule.IndexCollection

        Public Material As GraphicsModule.MaterialContent
    End Class

End Class
