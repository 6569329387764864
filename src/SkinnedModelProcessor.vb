Imports System.Collections.Generic
Imports Microsoft.Xna.Framework
Imports Microsoft.Xna.Framework.Content.Pipeline
Imports Microsoft.Xna.Framework.Content.Pipeline.Graphics
Imports Microsoft.Xna.Framework.Content.Pipeline.Processors

Imports Alneren.XNA.ContentPipeline.Skinned

''' <summary>
''' Builds skinned models and rejects input that has no skeleton, more than 59 bones or no
''' animations.
''' </summary>
<ContentProcessor(DisplayName:="Alneren.XNA.ContentPipeline.CSkinnedModelProcessor")> _
Friend NotInheritable Class SkinnedModelProcessor
   Inherits ModelProcessor
   Public Sub New()
  End Sub

    Public Overrides Function Process(ByVal input As NodeContent, ByVal context As ContentProcessorContext) As ModelContent
        ' Removes meshes that have no skin weights before anything else reads the tree.
        ValidateMesh(input, context, Nothing)

        Dim skeleton As BoneContent = MeshHelper.FindSkeleton(input) 'locates skeleton
        If skeleton Is Nothing Then 'if there is no skeleton...
            Throw New InvalidContentException(StringResolver.Lookup(1016175229))
        End If

        ' Bakes the transforms of non-skeleton nodes into world space before the model is built.
        FlattenTransforms(input, skeleton)

        'sort the bones so that they're after their parents and the root bone is the first
        Dim bones As IList(Of BoneContent) = MeshHelper.FlattenSkeleton(skeleton)

        ' Bone data is limited to 59 entries, and the error reports both the actual count and the
        ' limit.
        If bones.Count > 59 Then
            Throw New InvalidContentException(String.Format(StringResolver.Lookup(1016175133), bones.Count, 59))
        End If

        'we need the bind pose and we need the bones in a certain order
        Dim boneBindPoses As New List(Of Matrix)()
        Dim boneInverseBindPoses As New List(Of Matrix)()
        Dim boneParents As New List(Of Integer)()

        'bind pose vs bind pose absolute inverse
        For Each bone As BoneContent In bones
            boneBindPoses.Add(bone.Transform)
            ' The inverse uses the absolute bind pose, while the bind pose list keeps each bone's
            ' transform relative to its parent.
            boneInverseBindPoses.Add(Matrix.Invert(bone.AbsoluteTransform))
            ' A parent that is not in the bone list gives -1, as it does for the root. Because
            ' parents are sorted first, any other parent index is lower than the child's.
            boneParents.Add(bones.IndexOf(TryCast(bone.Parent, BoneContent)))
        Next

        Dim animations As Dictionary(Of String, Timeline) = ProcessAnimations(skeleton.Animations, bones)

        Dim model As ModelContent = MyBase.Process(input, context)

        'compiled model gets a custom tag with data it will need at run time
       model.Tag = New CSkinnedModelTag(animations, boneBindPoses, boneInverseBindPoses, boneParents)

        Return model

    End Function

    Private Shared Function ProcessAnimations(ByVal animations As AnimationContentDictionary, ByVal bones As IList(Of BoneContent)) As Dictionary(Of String, Timeline)
        Dim boneMap As New Dictionary(Of String, Integer)()

        Dim i As Integer
        For i = 0 To bones.Count - 1
            Dim boneName As String = bones(i).Name

            'this is needed later at run time to bind keyframes
            'to bones and we only need to do it once when we import

            If Not String.IsNullOrEmpty(boneName) Then
                ' Dictionary.Add throws on a duplicate bone name, and unnamed bones cannot be the
                ' target of an animation channel.
                boneMap.Add(boneName, i)
            End If
        Next

        Dim clips As New Dictionary(Of String, Timeline)()

        For Each animation As KeyValuePair(Of String, AnimationContent) In animations
            Dim processed As Timeline = ProcessAnimation(animation.Value, boneMap)
            clips.Add(animation.Key, processed)
        Next

        If clips.Count = 0 Then
            Throw New InvalidContentException(StringResolver.Lookup(1016175581))
        End If

        Return clips
    End Function


    Private Shared Function ProcessAnimation(ByVal animation As AnimationContent, ByVal boneMap As Dictionary(Of String, Integer)) As Timeline
        Dim keyFrames As New List(Of TransformSnapshot)()

        For Each channel As KeyValuePair(Of String, AnimationChannel) In animation.Channels
            Dim boneIndex As Integer
            ' A channel for an unknown bone fails the build instead of being dropped.
            If Not boneMap.TryGetValue(channel.Key, boneIndex) Then
                Throw New InvalidContentException(String.Format(StringResolver.Lookup(1016175499), channel.Key))
            End If

            For Each keyframe As AnimationKeyframe In channel.Value
                ' Keyframes from every channel go into one list, and each one keeps the index of
                ' its bone.
                keyFrames.Add(New TransformSnapshot(boneIndex, keyframe.Time, keyframe.Transform))
            Next
        Next
        'very important this list is sorted
        keyFrames.Sort(New Comparison(Of TransformSnapshot)(AddressOf CompareKeyframeTimes))

        If keyFrames.Count = 0 Then
            Throw New InvalidContentException(StringResolver.Lookup(1016175424))
        End If

        ' Clips with zero or negative duration are rejected.
        If animation.Duration <= TimeSpan.Zero Then
            Throw New InvalidContentException(StringResolver.Lookup(1016175486))
        End If

        Return New Timeline(animation.Duration, keyFrames)
    End Function

    Private Shared Function CompareKeyframeTimes(ByVal a As TransformSnapshot, ByVal b As TransformSnapshot) As Integer
        ' Compares by time only, and List.Sort is not stable, so keys of different bones at the
        ' same time may come out in any order.
        Return a.GetTimestamp().CompareTo(b.GetTimestamp())
    End Function

    ''' <summary>
    ''' Walks the node tree and passes down the nearest bone name, so a mesh under a bone is logged
    ''' with a warning that names it.
    ''' </summary>
    Private Shared Sub ValidateMesh(ByVal node As NodeContent, ByVal context As ContentProcessorContext, ByVal warning As String)
        Dim mesh As MeshContent
        mesh = TryCast(node, MeshContent)
        If Not mesh Is Nothing Then

            If Not warning Is Nothing Then
                context.Logger.LogWarning(Nothing, Nothing, StringResolver.Lookup(1016175387), mesh.Name, warning)
            End If

            If Not ValidateMesh(mesh) Then
                context.Logger.LogWarning(Nothing, Nothing, StringResolver.Lookup(1016174721), mesh.Name)
                node.Parent.Children.Remove(mesh)
                Return
            End If
        ElseIf TypeOf node Is BoneContent Then
            warning = node.Name
        End If


        ' Iterates over a copy because a child may remove itself from this node's Children during
        ' the loop.
        For Each child As NodeContent In _
          (New List(Of NodeContent)(node.Children))
            ValidateMesh(child, context, warning)
        Next
    End Sub

    Private Shared Function ValidateMesh(ByVal mesh As MeshContent) As Boolean
        For Each geometry As GeometryContent In mesh.Geometry
            ' One geometry without weights is enough to reject the whole mesh.
            If Not geometry.Vertices.Channels.Contains(VertexChannelNames.Weights()) Then Return False
        Next

        Return True
    End Function


    Private Shared Sub FlattenTransforms(ByVal node As NodeContent, ByVal skeleton As BoneContent)
        For Each child As NodeContent In node.Children

            ' Don't process the skeleton, because that is special.
            If child Is skeleton Then
                Continue For
            End If

            ' Resets the transform to identity after baking it in, so the transform is not applied
            ' twice.
            MeshHelper.TransformScene(child, child.Transform)
            child.Transform = Matrix.Identity

            ' Having flattened this mesh out into world space, it no longer
            ' has any relationship to its parent bone (if any). This means when
            ' we traverse into deeper levels in the tree, the transforms will happen
            ' relative to the world, not some parent bone.
            FlattenTransforms(child, skeleton)

        Next
    End Sub

    ''' <summary>
    ''' Only basic materials are accepted. Each one is replaced by an effect material that points to
    ''' an external effect and carries the texture, if there is one.
    ''' </summary>
    Protected Overrides Function ConvertMaterial(ByVal material As MaterialContent, ByVal context As ContentProcessorContext) As MaterialContent
        Dim mq As BasicMaterialContent = TryCast(material, BasicMaterialContent)
        If mq Is Nothing Then
            Throw New InvalidContentException(String.Format(StringResolver.Lookup(1016174685), material.GetType()))
        End If

        Dim skinnedMaterial As New EffectMaterialContent()
        Dim path As String = StringResolver.Lookup(1016174626)

        skinnedMaterial.Effect = New ExternalReference(Of EffectContent)(path)
        If mq.Texture IsNot Nothing Then
            skinnedMaterial.Textures.Add(StringResolver.Lookup(1016164202), mq.Texture)
        End If

        Return MyBase.ConvertMaterial(skinnedMaterial, context)
    End Function
End Class
