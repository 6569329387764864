' Build-time side of the model tag pipeline. Two processors each supply their own tag object, the
' tags pull data out of the imported node, and matching writers serialize that data for the
' runtime readers named in GetRuntimeReader. CSuperModelTagContent stores the positions that
' CModelProcessor.CollectVertexPositions gathers. The tintable variant also builds a second asset
' from the same node reference. Each writer exposes a shared method that writes its base layer
' first and its own fields after, so the layers stack in the order the runtime readers read them.
Imports System.ComponentModel
Imports Microsoft.Xna.Framework
Imports Microsoft.Xna.Framework.Content.Pipeline
Imports Microsoft.Xna.Framework.Content.Pipeline.Graphics
Imports Microsoft.Xna.Framework.Content.Pipeline.Serialization.Compiler

Namespace Alneren.XNA.ContentPipeline
    <ContentProcessor(DisplayName:="Alneren.XNA.ContentPipeline.CSuperModelProcessor")> _
    Class CSuperModelProcessor
        Inherits CModelProcessor

    #Region "Methods"

        ''' <summary>
        ''' Returning CSuperModelTagContent instead of the base tag type means
        ''' CSuperModelTagContentWriter is the writer chosen for it at serialization time.
        ''' </summary>
        Public Overrides Function CreateTagContent() As CModelTagContent
            Return New CSuperModelTagContent
        End Function
        
    #End Region
    
    End Class

    Class CSuperModelTagContent
        Inherits CModelTagContent

        Public VertexPositions() As Vector3

    #Region "Methods"

        Public Overrides Sub ProcessContent( _
            ByVal node As NodeContent, _
            ByVal ppContext As ContentProcessorContext, _
            ByVal nodeReference As ExternalReference(Of NodeContent))

            ' The positions go into a growable list first because the count is unknown until
            ' CollectVertexPositions has walked the node. The writer serializes the array form.
            Dim l As New List(Of Vector3)
            CModelProcessor.CollectVertexPositions(node, l)
            VertexPositions = l.ToArray()
        End Sub
        
    #End Region
    
    End Class

    <ContentTypeWriter()> _
    Friend NotInheritable Class CSuperModelTagContentWriter
        Inherits ContentTypeWriter(Of CSuperModelTagContent)

        Public Shared Sub WriteModelTagContent( _
            ByVal output As ContentWriter, _
            ByVal value As CSuperModelTagContent)

            CModelTagContentWriter.WriteContent(output, value)
            ' The array is written after the base content, so the runtime reader must read the
            ' base fields first and the Vector3 array second. Reordering either side breaks
            ' loading.
            output.WriteObject(Of Vector3())(value.VertexPositions)
        End Sub

        Protected Overloads Overrides Sub Write( _
            ByVal output As ContentWriter, _
            ByVal value As CSuperModelTagContent)

            WriteModelTagContent(output, value)
        End Sub
        
        ''' <summary>
        ''' This is the assembly-qualified name of the runtime reader type. That reader must consume
        ''' exactly what WriteModelTagContent writes.
        ''' </summary>
        Public Overrides Function GetRuntimeReader(ByVal targetPlatform As TargetPlatform) As String
            Return "Alneren.XNA.Graphics.CSuperModelTagReader, Coniclysm"
        End Function
    End Class

    <ContentProcessor(DisplayName:="Alneren.XNA.ContentPipeline.CSuperTintableInstancedModelProcessor")> _
    Friend NotInheritable Class CSuperTintableInstancedModelProcessor
        Inherits CSuperModelProcessor
    
    #Region "Methods"

        Public Overrides Function CreateTagContent() As CModelTagContent
            Return New CSuperTintableInstancedModelTagContent
        End Function
        
    #End Region

    End Class

    Friend NotInheritable Class CSuperTintableInstancedModelTagContent
        Inherits CSuperModelTagContent
        Public TintEffect As MeshPartCollector
        
    #Region "Methods"

        Public Overrides Sub ProcessContent(ByVal node As NodeContent, _
            ByVal ppContext As ContentProcessorContext, _
            ByVal nodeReference As ExternalReference(Of NodeContent))

            MyBase.ProcessContent(node, ppContext, nodeReference)
            ' Builds the same source node a second time, using the processor whose name comes from
            ' GetType(...).Name. Renaming TintableInstancedModelProcessor therefore also changes
            ' the processor name passed here.
            TintEffect = ppContext.BuildAndLoadAsset(Of NodeContent, MeshPartCollector)( _
                nodeReference, GetType(TintableInstancedModelProcessor).Name)
        End Sub
        
    #End Region

    End Class

    <ContentTypeWriter()> _
    Friend NotInheritable Class CSuperTintableInstancedModelTagContentWriter
        Inherits ContentTypeWriter(Of CSuperTintableInstancedModelTagContent)
        
    #Region "Methods"

        Public Shared Sub WriteTintableTagContent( _
            ByVal output As ContentWriter, _
            ByVal value As CSuperTintableInstancedModelTagContent)

            CSuperModelTagContentWriter.WriteModelTagContent(output, value)
            ' The tint data follows the base fields and the vertex positions, which is the order
            ' the tintable runtime reader consumes them.
            value.TintEffect.WriteTo(output)
        End Sub
        
        Protected Overloads Overrides Sub Write( _
            ByVal output As ContentWriter, _
            ByVal value As CSuperTintableInstancedModelTagContent)
            WriteTintableTagContent(output, value)
        End Sub
        
        Public Overrides Function GetRuntimeReader(ByVal targetPlatform As TargetPlatform) As String
            Return "Alneren.XNA.Graphics.CSuperTintableInstancedModelTagReader, Coniclysm"
        End Function
        
    #End Region

    End Class
End Namespace
