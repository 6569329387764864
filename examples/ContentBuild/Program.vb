Imports System.IO
Imports Alneren.XNA.ContentPipeline
Imports Alneren.XNA.ContentPipeline.Skinned
Imports Alneren.XNA.Graphics
Imports Microsoft.Xna.Framework
Imports Microsoft.Xna.Framework.Content.Pipeline
Imports Microsoft.Xna.Framework.Content.Pipeline.Graphics
Imports Microsoft.Xna.Framework.Graphics

''' <summary>
''' The README's example: builds one box with each of the game's content processors, writes each result, loads it back
''' and prints what came back.
''' </summary>
Module Program
    Private ReadOnly Offset As New Vector3(1, 2, 3)
    Private ReadOnly Size As New Vector3(2, 1, 4)

    Sub Main()
        ' Every build writes into this one temp folder under its own asset name. BuildAndSave
        ' creates the folder if it is missing.
        Dim folder As String = Path.Combine(Path.GetTempPath(), "ContentBuild")
        ' A Func, not a tree, so each processor gets a fresh NodeContent.
        ' BuildContext.BuildAndLoadAsset also calls it again for nested builds. A bone count of 0
        ' means no skeleton and no animation.
        Dim box As Func(Of NodeContent) = Function() MakeBox(Offset, Size, 0)
        Console.WriteLine("Input: a box from {0} to {1}, 2 geometry batches of 8 vertices, 12 triangles; skinned: 3 bones, clip Turn", Offset, Offset + Size)

        ' Each step follows the same order: process, write asset.xnb, then load it back through a
        ' new ContentManager so nothing cached is reused.
        BuildAndSave(New CModelProcessor(), box, folder, "CModel")
        Dim model As New CModel(OpenContent(folder), "CModel")
        ' The vertex count sums NumVertices over every part of every mesh.
        Console.WriteLine("CModelProcessor: {0} mesh, {1} vertices, bounds {2}, tag {3}", model.GetMeshes().Count,
                          model.GetMeshes().Sum(Function(mesh) mesh.MeshParts.Sum(Function(part) part.NumVertices)), Show(model.GetBounds()), model.GetTag().GetType().Name)

        BuildAndSave(New CSuperModelProcessor(), box, folder, "CSuperModel")
        ' The bounds here come from the picking vertices themselves, not from the model's stored
        ' bounds.
        Dim picking As Vector3() = New CSuperModel(OpenContent(folder), "CSuperModel").GetCollisionData().GetVertices()
        Console.WriteLine("CSuperModelProcessor: {0} picking vertices, bounds {1}", picking.Length, Show(BoundingBox.CreateFromPoints(picking)))

        BuildAndSave(New CSuperInstancedModelProcessor(), box, folder, "CSuperInstancedModel")
        Dim instanced As CSuperInstancedModelTag = New CSuperInstancedModel(OpenContent(folder), "CSuperInstancedModel").GetCollisionData()
        Console.WriteLine("CSuperInstancedModelProcessor: {0} picking vertices, {1} instanced parts, bounds {2}",
                          instanced.GetVertices().Length, instanced.GetInstances().PartCount(), Show(instanced.GetInstances().Bounds()))

        BuildAndSave(New CSuperTintableInstancedModelProcessor(), box, folder, "CSuperTintableInstancedModel")
        Dim tintable As CSuperTintableInstancedModelTag = New CSuperTintableInstancedModel(OpenContent(folder), "CSuperTintableInstancedModel").GetCollisionData()
        Console.WriteLine("CSuperTintableInstancedModelProcessor: {0} picking vertices, tintable instances' bounds {1}",
                          tintable.GetVertices().Length, Show(tintable.GetTintInstances().GetBounds()))

        BuildAndSave(New InstancedModelProcessor(), box, folder, "Instanced")
        ' This result is loaded directly with ContentManager.Load instead of being wrapped in a
        ' model class.
        Dim parts As InstancedModel3 = OpenContent(folder).Load(Of InstancedModel3)("Instanced")
        Console.WriteLine("InstancedModelProcessor: {0} instanced parts, bounds {1}", parts.PartCount(), Show(parts.Bounds()))

        BuildAndSave(New TintableInstancedModelProcessor(), box, folder, "Tintable")
        Dim draws As Integer = 0
        ' One instance is drawn, with an identity world matrix and tint Vector4.One. The draws
        ' variable is handed to DrawBatch and printed afterwards as the parts drawn for that
        ' instance.
        OpenContent(folder).Load(Of InstancingBatch)("Tintable").DrawBatch(New List(Of Matrix) From {Matrix.Identity}, New List(Of Vector4) From {Vector4.One}, 0, Matrix.Identity, Matrix.Identity, draws)
        Console.WriteLine("TintableInstancedModelProcessor: an InstancingBatch that draws {0} parts per instance", draws)

        ' Three bones make a chain Bone0 to Bone2, each raised by Size.Y, with the Turn clip on
        ' Bone0.
        BuildAndSave(New SkinnedModelProcessor(), Function() MakeBox(Offset, Size, 3), folder, "Skinned")
        ' DirectCast throws if the loaded tag is some other type.
        Dim skin As CSkinnedModelTag = DirectCast(OpenContent(folder).Load(Of Model)("Skinned").Tag, CSkinnedModelTag)
        ' MakeBox adds only the Turn clip, so First() picks it.
        Dim clip As KeyValuePair(Of String, Timeline) = skin.GetBoneMap().First()
        Console.WriteLine("SkinnedModelProcessor: {0} bones (parents {1}), clip {2}: {3} s, {4} keyframes", skin.GetBindTransforms().Count,
                          String.Join(", ", skin.GetBoneIndices()), clip.Key, clip.Value.Duration().TotalSeconds, clip.Value.Keyframes().Count)
        Try
            ' Only InvalidContentException is caught here; any other failure still ends the
            ' program.
            BuildAndSave(New SkinnedModelProcessor(), Function() MakeBox(Offset, Size, 60), folder, "TooManyBones")
        Catch ex As InvalidContentException
            Console.WriteLine("SkinnedModelProcessor, 60 bones: refused ({0})", ex.Message)
        End Try
    End Sub

    Private Function Show(box As BoundingBox) As String
        ' Formats the box as its min and max corners.
        Return box.Min.ToString() & " to " & box.Max.ToString()
    End Function
End Module
