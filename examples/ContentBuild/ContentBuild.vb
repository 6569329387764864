Imports System.IO
Imports Microsoft.Xna.Framework
Imports Microsoft.Xna.Framework.Content
Imports Microsoft.Xna.Framework.Content.Pipeline
Imports Microsoft.Xna.Framework.Content.Pipeline.Graphics
Imports Microsoft.Xna.Framework.Content.Pipeline.Serialization.Compiler
Imports Microsoft.Xna.Framework.Graphics

''' <summary>
''' The content build's part, and no more: a model made in code, a processor run on it, the result written with the
''' game's own writer (ContentWriter.WriteObject) to an .xnb file, and a ContentManager to load it back. The example
''' (Program) and the tests (tests/ContentPipelineTests.vb) both use it.
''' </summary>
Public Module ContentBuild

    ''' <summary>
    ''' A root node holding one mesh: a box of the given size from its node's origin, the node placed at offset. Its 8
    ''' corners are the vertices of each of its two geometry batches (the 4 sides, then top and bottom: 12 triangles in
    ''' all), which carry skin weights and one material with a texture. With boneCount above 0 the root also holds a
    ''' skeleton, a chain of that many bones, with one animation "Turn" of the first bone (2 keyframes over a second).
    ''' </summary>
    Public Function MakeBox(offset As Vector3, size As Vector3, boneCount As Integer) As NodeContent
        Dim root As New NodeContent With {.Name = "Root", .Identity = New ContentIdentity With {.SourceFilename = "Box"}}
        Dim mesh As New MeshContent With {.Name = "Box", .Transform = Matrix.CreateTranslation(offset)}
        root.Children.Add(mesh)
        For corner As Integer = 0 To 7
            mesh.Positions.Add(New Vector3(If((corner And 1) = 0, 0, size.X), If((corner And 2) = 0, 0, size.Y), If((corner And 4) = 0, 0, size.Z)))
        Next
        Dim material As New BasicMaterialContent With {.Texture = New ExternalReference(Of TextureContent)("Box.png")}
        material.Textures.Add("DIFFUSE", material.Texture)
        Dim sides As Integer() = {0, 2, 1, 1, 2, 3, 4, 5, 6, 5, 7, 6, 0, 4, 2, 2, 4, 6, 1, 3, 5, 3, 7, 5}
        Dim caps As Integer() = {0, 1, 4, 1, 5, 4, 2, 6, 3, 3, 6, 7}
        For Each triangles As Integer() In {sides, caps}
            Dim geometry As New GeometryContent With {.Material = material}
            mesh.Geometry.Add(geometry)
            For corner As Integer = 0 To 7
                geometry.Vertices.Add(corner)
            Next
            geometry.Vertices.Channels.Add(VertexChannelNames.Weights(), Enumerable.Repeat(1.0F, 8))
            For Each index As Integer In triangles
                geometry.Indices.Add(index)
            Next
        Next

        Dim parent As NodeContent = root
        For i As Integer = 0 To boneCount - 1
            Dim bone As New BoneContent With {.Name = "Bone" & i, .Transform = Matrix.CreateTranslation(0, size.Y, 0)}
            parent.Children.Add(bone)
            parent = bone
        Next
        If boneCount > 0 Then
            Dim turn As New AnimationContent With {.Name = "Turn", .Duration = TimeSpan.FromSeconds(1)}
            turn.Channels.Add("Bone0", New AnimationChannel())
            turn.Channels("Bone0").Add(New AnimationKeyframe(TimeSpan.Zero, Matrix.Identity))
            turn.Channels("Bone0").Add(New AnimationKeyframe(TimeSpan.FromSeconds(1), Matrix.CreateRotationY(MathHelper.Pi)))
            root.Children(1).Animations.Add(turn.Name, turn)
        End If
        Return root
    End Function

    ''' <summary>Runs the processor on the source, as the content build does, and writes what it makes to
    ''' folder/asset.xnb with the game's writer for it.</summary>
    Public Sub BuildAndSave(Of TOutput)(processor As ContentProcessor(Of NodeContent, TOutput), source As Func(Of NodeContent), folder As String, asset As String)
        Dim built As TOutput = processor.Process(source(), New BuildContext(source))
        Directory.CreateDirectory(folder)
        Using output As New ContentWriter(File.Create(Path.Combine(folder, asset & ".xnb")))
            output.WriteObject(built)
        End Using
    End Sub

    ''' <summary>A ContentManager that loads from folder, with a graphics device for the readers that ask for one.</summary>
    Public Function OpenContent(folder As String) As ContentManager
        Return New ContentManager(New DeviceService()) With {.RootDirectory = folder}
    End Function

    Private NotInheritable Class DeviceService
        Implements IServiceProvider, IGraphicsDeviceService

        Private ReadOnly _device As New GraphicsDevice(Nothing, 1, 1)

        Public ReadOnly Property GraphicsDevice As GraphicsDevice Implements IGraphicsDeviceService.GraphicsDevice
            Get
                Return _device
            End Get
        End Property

        Public Function GetService(serviceType As Type) As Object Implements IServiceProvider.GetService
            Return If(serviceType Is GetType(IGraphicsDeviceService), Me, Nothing)
        End Function
    End Class

End Module

''' <summary>
''' What a processor gets from the build of one source: warnings go to the console; BuildAndLoadAsset builds that
''' source again (a new tree, as reading its file again gives) with the processor of that class name; Convert hands a
''' material back as it is, since no effect is compiled here.
''' </summary>
Public NotInheritable Class BuildContext
    Inherits ContentProcessorContext

    Private ReadOnly _source As Func(Of NodeContent)

    Public Sub New(source As Func(Of NodeContent))
        _source = source
    End Sub

    Public Overrides ReadOnly Property Logger As ContentBuildLogger = New ConsoleLogger()

    Public Overrides ReadOnly Property TargetPlatform As TargetPlatform = TargetPlatform.Windows

    Public Overrides Function BuildAndLoadAsset(Of TInput, TOutput)(sourceAsset As ExternalReference(Of TInput), processorName As String) As TOutput
        Dim processor As Object = Activator.CreateInstance(GetType(InstancedModelProcessor).Assembly.GetType(processorName, True), True)
        Return DirectCast(processor, ContentProcessor(Of TInput, TOutput)).Process(DirectCast(CObj(_source()), TInput), Me)
    End Function

    Public Overrides Function Convert(Of TInput, TOutput)(input As TInput, processorName As String) As TOutput
        Return DirectCast(CObj(input), TOutput)
    End Function

    Private NotInheritable Class ConsoleLogger
        Inherits ContentBuildLogger

        Public Overrides Sub LogWarning(helpLink As String, contentIdentity As ContentIdentity, message As String, ParamArray messageArgs As Object())
            Console.WriteLine("warning: " & String.Format(message, messageArgs))
        End Sub
    End Class
End Class
