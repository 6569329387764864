' Extends the standard model processor. After the base builds the ModelContent, a tag object
' picked by the overridable CreateTagContent processes the same source scene and is stored in
' model.Tag, which lets subclasses attach extra build data. The base tag does nothing and its
' writer writes no bytes. CollectVertexPositions is a shared helper that flattens every triangle
' position in a node tree into model space.
Imports Microsoft.VisualBasic
#Region "Imports"
Imports System
Imports System.ComponentModel
Imports System.Diagnostics
Imports System.Xml.Serialization

Imports Microsoft.Xna.Framework
Imports Microsoft.Xna.Framework.Content.Pipeline
Imports Microsoft.Xna.Framework.Content.Pipeline.Graphics
Imports Microsoft.Xna.Framework.Content.Pipeline.Serialization.Compiler
Imports Microsoft.Xna.Framework.Content.Pipeline.Processors
#End Region

Namespace Alneren.XNA.ContentPipeline
<ContentProcessor(DisplayName:="Alneren.XNA.ContentPipeline.CModelProcessor")> _
Friend Class CModelProcessor
	Inherits ModelProcessor
	Public Overrides Function Process(ByVal root As NodeContent, ByVal context As ContentProcessorContext) As ModelContent
		Dim model As ModelContent = MyBase.Process(root, context)
		' This reference points at the original source file, so tag content can rebuild it with
		' other processors.
		Dim rootRef As New ExternalReference(Of NodeContent)(root.Identity.SourceFilename)
        Dim tagContent As CModelTagContent = CreateTagContent()
		tagContent.ProcessContent(root, context, rootRef)
		model.Tag = tagContent
		Return model
	End Function

    Public Overridable Function CreateTagContent() As CModelTagContent
        Return New CModelTagContent
    End Function

	''' <summary>
	''' Adds the positions of every triangle under node, three per triangle in index order, moved
	''' into model space by each mesh's absolute transform, as the bone-transformed bounds are.
	''' </summary>
	Friend Shared Sub CollectVertexPositions(ByVal node As NodeContent, ByVal positions As List(Of Vector3))
		' Nodes that are not meshes contribute no positions; their children are still visited.
		Dim mesh As MeshContent = TryCast(node, MeshContent)
		If mesh IsNot Nothing Then
			For Each geometry As GeometryContent In mesh.Geometry
				For Each index As Integer In geometry.Indices
					' Each index selects a geometry vertex, PositionIndices maps that vertex to
					' the mesh's shared position list, and AbsoluteTransform includes every parent
					' transform. For example, a quad stored as indices 0,1,2,0,2,3 adds six
					' positions, shared corners included twice.
					positions.Add(Vector3.Transform(mesh.Positions(geometry.Vertices.PositionIndices(index)), mesh.AbsoluteTransform))
				Next
			Next
		End If
		' The walk is depth first, so a parent's triangles come before its children's.
		For Each child As NodeContent In node.Children
			CollectVertexPositions(child, positions)
		Next
	End Sub
End Class

Friend Class CModelTagContent
	''' <summary>
	''' Empty hook; subclasses override it and call this base first.
	''' </summary>
	Public Overridable Sub ProcessContent(ByVal root As NodeContent, ByVal context As ContentProcessorContext, ByVal rootReference As ExternalReference(Of NodeContent))
	End Sub
End Class

<ContentTypeWriter()> _
Friend NotInheritable Class CModelTagContentWriter
	Inherits ContentTypeWriter(Of CModelTagContent)

	''' <summary>
	''' Writes nothing for the base tag. Subclass writers call their own helpers, which in turn call
	''' their base helper first.
	''' </summary>
	Friend Shared Sub WriteContent(ByVal output As ContentWriter, ByVal value As CModelTagContent)
	End Sub

	Protected Overrides Sub Write(ByVal output As ContentWriter, ByVal value As CModelTagContent)
		CModelTagContentWriter.WriteContent(output, value)
	End Sub

	Public Overrides Function GetRuntimeReader(ByVal targetPlatform As TargetPlatform) As String
		Me.GetType()
		Return "Alneren.XNA.Graphics.CModelTagReader, Coniclysm"
	End Function
End Class

End Namespace
