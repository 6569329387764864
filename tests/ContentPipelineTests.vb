Imports System.IO
Imports Alneren.XNA.ContentPipeline
Imports Alneren.XNA.ContentPipeline.Skinned
Imports Alneren.XNA.Graphics
Imports Microsoft.Xna.Framework
Imports Microsoft.Xna.Framework.Content
Imports Microsoft.Xna.Framework.Content.Pipeline
Imports Microsoft.Xna.Framework.Content.Pipeline.Graphics
Imports Microsoft.Xna.Framework.Graphics
Imports Xunit

''' <summary>
''' Each content processor run on a box (made by the example's ContentBuild.MakeBox), its result written with the game's
''' writer and loaded back through ContentManager and the game's reader, and what came back checked against the box.
''' </summary>
Public Class ContentPipelineTests
    ''' <summary>
    ''' The box spans Offset to Offset + Size, so Bounds is (1, 2, 3) to (3, 3, 7); every bounds
    ''' check below compares against it.
    ''' </summary>
    Private Shared ReadOnly Offset As New Vector3(1, 2, 3)
    Private Shared ReadOnly Size As New Vector3(2, 1, 4)
    Private Shared ReadOnly Bounds As New BoundingBox(Offset, Offset + Size)
    ''' <summary>
    ''' All tests share one folder, so each test gives its asset its own name; otherwise one build
    ''' would overwrite another's file.
    ''' </summary>
    Private Shared ReadOnly Folder As String = Path.Combine(Path.GetTempPath(), "ContentPipelineTests")

    ''' <summary>
    ''' Builds a box with the given bone count (zero for the static processors) and runs the
    ''' processor on it. It saves the result under the asset name in Folder and returns a
    ''' ContentManager over Folder, from which the caller loads that same name.
    ''' </summary>
    Private Shared Function RoundTrip(Of T)(processor As ContentProcessor(Of NodeContent, T), asset As String, Optional bones As Integer = 0) As ContentManager
        BuildAndSave(processor, Function() MakeBox(Offset, Size, bones), Folder, asset)
        Return OpenContent(Folder)
    End Function

    <Fact>
    Public Sub CModelProcessorKeepsTheMeshAndItsBounds()
        Dim model As New CModel(RoundTrip(New CModelProcessor(), "CModel"), "CModel")
        ' One mesh comes back, holding two parts of eight vertices each.
        Assert.Equal({8, 8}, model.GetMeshes().Single().MeshParts.Select(Function(part) part.NumVertices))
        Assert.Equal(Bounds, model.GetBounds())
        Assert.IsType(Of CModelTag)(model.GetTag())
    End Sub

    <Fact>
    Public Sub CSuperModelProcessorKeepsEveryTriangleForPicking()
        Dim tag As CSuperModelTag = New CSuperModel(RoundTrip(New CSuperModelProcessor(), "CSuperModel"), "CSuperModel").GetCollisionData()
        ' 36 is six faces times two triangles times three corners: each triangle keeps its own
        ' three vertices instead of sharing the box's eight.
        Assert.Equal(36, tag.GetVertices().Length)
        Assert.Equal(Bounds, BoundingBox.CreateFromPoints(tag.GetVertices()))
    End Sub

    <Fact>
    Public Sub CSuperInstancedModelProcessorAddsTheInstancedParts()
        Dim tag As CSuperInstancedModelTag = New CSuperInstancedModel(RoundTrip(New CSuperInstancedModelProcessor(), "CSuperInstanced"), "CSuperInstanced").GetCollisionData()
        Assert.Equal(36, tag.GetVertices().Length)
        Assert.Equal(2, tag.GetInstances().PartCount())
        Assert.Equal(Bounds, tag.GetInstances().Bounds())
    End Sub

    <Fact>
    Public Sub CSuperTintableInstancedModelProcessorAddsTheTintableInstances()
        Dim tag As CSuperTintableInstancedModelTag = New CSuperTintableInstancedModel(RoundTrip(New CSuperTintableInstancedModelProcessor(), "CSuperTintable"), "CSuperTintable").GetCollisionData()
        Assert.Equal(36, tag.GetVertices().Length)
        Assert.Equal(Bounds, tag.GetTintInstances().GetBounds())
    End Sub

    <Fact>
    Public Sub InstancedModelProcessorMakesOnePartPerGeometryBatch()
        Dim model As InstancedModel3 = RoundTrip(New InstancedModelProcessor(), "Instanced").Load(Of InstancedModel3)("Instanced")
        Assert.Equal(2, model.PartCount())
        Assert.Equal(Bounds, model.Bounds())
    End Sub

    <Fact>
    Public Sub TintableInstancedModelProcessorLoadsAsAnInstancingBatchOfOnePartPerBatch()
        Dim draws As Integer = 0
        Dim batch As InstancingBatch = RoundTrip(New TintableInstancedModelProcessor(), "Tintable").Load(Of InstancingBatch)("Tintable")
        ' With one transform and one tint, DrawBatch counts each part it draws into draws, so two
        ' parts give two.
        batch.DrawBatch(New List(Of Matrix) From {Matrix.Identity}, New List(Of Vector4) From {Vector4.One}, 0, Matrix.Identity, Matrix.Identity, draws)
        Assert.Equal(2, draws)
    End Sub

    <Fact>
    Public Sub SkinnedModelProcessorKeepsTheSkeletonAndTheClip()
        Dim tag As CSkinnedModelTag = DirectCast(RoundTrip(New SkinnedModelProcessor(), "Skinned", 3).Load(Of Model)("Skinned").Tag, CSkinnedModelTag)
        ' Three bones come back as -1, 0, 1: the first refers to none, and each later one refers
        ' to the one before it.
        Assert.Equal({-1, 0, 1}, tag.GetBoneIndices())
        Assert.Equal(Matrix.CreateTranslation(0, Size.Y, 0), tag.GetBindTransforms()(2))
        ' With Size.Y = 1, the third bone's bind transform lifts by 1 while its inverse bind
        ' lowers by 3, so the two are not inverses of one another.
        Assert.Equal(Matrix.CreateTranslation(0, -3 * Size.Y, 0), tag.GetInverseBindTransforms()(2))
        Dim clip As Timeline = tag.GetBoneMap()("Turn")
        ' The Turn clip lasts one second, with keys only at 0 and 1 second; the last key is a half
        ' turn about Y.
        Assert.Equal(TimeSpan.FromSeconds(1), clip.Duration())
        Assert.Equal({TimeSpan.Zero, TimeSpan.FromSeconds(1)}, clip.Keyframes().Select(Function(key) key.GetTimestamp()))
        Assert.Equal(Matrix.CreateRotationY(MathHelper.Pi), clip.Keyframes()(1).GetTransform())
    End Sub

    <Fact>
    Public Sub SkinnedModelProcessorRefusesMoreThan59Bones()
        RoundTrip(New SkinnedModelProcessor(), "Bones59", 59)
        ' 59 bones build and 60 throw; the message is the looked-up format filled with 60, the
        ' count given, and 59, the limit.
        Dim refusal As InvalidContentException = Assert.Throws(Of InvalidContentException)(Sub() RoundTrip(New SkinnedModelProcessor(), "Bones60", 60))
        Assert.Equal(String.Format(StringResolver.Lookup(1016175133), 60, 59), refusal.Message)
    End Sub
End Class
