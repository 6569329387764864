' Swaps in a tag type that, after the base tag processing, builds the scene named by the given
' root reference a second time through InstancedModelProcessor and keeps the resulting
' MeshPartCollector. The writer puts the base tag fields first and the collector after them, so
' the runtime reader named in GetRuntimeReader has to read them in that same order.
Imports Microsoft.VisualBasic
#Region "Imports"
Imports System
Imports System.ComponentModel
Imports System.Xml.Serialization

Imports Microsoft.Xna.Framework
Imports Microsoft.Xna.Framework.Content.Pipeline
Imports Microsoft.Xna.Framework.Content.Pipeline.Graphics
Imports Microsoft.Xna.Framework.Content.Pipeline.Serialization.Compiler
Imports Microsoft.Xna.Framework.Content.Pipeline.Processors
#End Region

Namespace Alneren.XNA.ContentPipeline
<ContentProcessor(DisplayName:="Alneren.XNA.ContentPipeline.CSuperInstancedModelProcessor")> _
Friend NotInheritable Class CSuperInstancedModelProcessor
      Inherits CSuperModelProcessor
      ''' <summary>
      ''' Returns the instanced tag type in place of the plain tag, so models built by this
      ''' processor carry the collector.
      ''' </summary>
      Public Overrides Function CreateTagContent() As CModelTagContent
            Return New CSuperInstancedModelTagContent
      End Function
End Class

Friend NotInheritable Class CSuperInstancedModelTagContent
      Inherits CSuperModelTagContent
      Public InstancedModelAsset As MeshPartCollector

      Public Overrides Sub ProcessContent(ByVal root As NodeContent, ByVal context As ContentProcessorContext, ByVal rootReference As ExternalReference(Of NodeContent))
            ' The base fields are filled first, before the second build of the same source.
            MyBase.ProcessContent(root, context, rootReference)
            ' BuildAndLoadAsset runs the source through the processor whose name is passed as a
            ' string and loads its output.
            InstancedModelAsset = context.BuildAndLoadAsset(Of NodeContent, MeshPartCollector)(rootReference, GetType(InstancedModelProcessor).Name)
      End Sub
End Class

<ContentTypeWriter()> _
Friend NotInheritable Class CSuperInstancedModelTagContentWriter
      Inherits ContentTypeWriter(Of CSuperInstancedModelTagContent)

      Public Shared Sub WriteInstancedContent(ByVal output As ContentWriter, ByVal value As CSuperInstancedModelTagContent)
            CSuperModelTagContentWriter.WriteModelTagContent(output, value)
            ' InstancedModelAsset is Nothing until ProcessContent has run, so a tag written
            ' without processing fails here.
            value.InstancedModelAsset.WriteTo(output)
      End Sub

      Protected Overrides Sub Write(ByVal output As ContentWriter, ByVal value As CSuperInstancedModelTagContent)
            CSuperInstancedModelTagContentWriter.WriteInstancedContent(output, value)
      End Sub

      Public Overrides Function GetRuntimeReader(ByVal targetPlatform As TargetPlatform) As String
            ' Assembly-qualified type name that the runtime loader resolves. It must match the
            ' reader class and assembly exactly.
            Return "Alneren.XNA.Graphics.CSuperInstancedModelTagReader, Coniclysm"
      End Function
End Class
End Namespace
