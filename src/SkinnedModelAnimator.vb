' Plays keyframed clips on a skinned model whose Tag carries skinning data, producing local,
' combined and skin matrices for each bone. Update advances the clip time and applies each
' keyframe up to it into the local array. It then composes each bone with its parent, and finally
' multiplies by the inverse bind pose. Draw runs Update with the host's real elapsed time and sets
' the skin, view and projection parameters on every effect before drawing each mesh.
Imports Microsoft.Xna.Framework
Imports Microsoft.Xna.Framework.Graphics
Imports Alneren.XNA.ContentPipeline.Skinned

Friend NotInheritable Class SkinnedModelAnimator
    Private _currentClip As Timeline
    Private _clipTime As TimeSpan
    Private _keyframeIndex As Integer
    Private _boneTransforms As Matrix()
    Private _combinedTransforms As Matrix()
    Private _skinTransforms As Matrix()
    Private _tag As CSkinnedModelTag
    Private _model As Model

    Public Sub New(ByVal skinnedModel As Model)
        If TypeOf skinnedModel.Tag Is CSkinnedModelTag Then
            Setup(skinnedModel)
            Return
        End If
        Throw New ArgumentException(StringResolver.Lookup(1016173935))
    End Sub

    Private Sub Setup(ByVal skinnedModel As Model)
        _model = skinnedModel
        _tag = DirectCast(_model.Tag, CSkinnedModelTag)
        ' All three arrays are sized to the bind transform count.
        _boneTransforms = New Matrix(_tag.GetBindTransforms().Count - 1) {}
        _combinedTransforms = New Matrix(_tag.GetBindTransforms().Count - 1) {}
        _skinTransforms = New Matrix(_tag.GetBindTransforms().Count - 1) {}
    End Sub

    Public Sub PlayClipByIndex(ByVal index As Integer)
        Dim current As Integer = 0
        ' Clips are counted in the dictionary's enumeration order; an index past the end does
        ' nothing.
        For Each clip As Timeline In _tag.GetBoneMap().Values
            If current = index Then
                PlayClip(clip)
                Return
            End If
            current += 1
        Next
    End Sub

    Public Sub PlayClipByName(ByVal name As String)
        PlayClip(_tag.GetBoneMap()(name))
    End Sub

    Public Sub PlayClip(ByVal clip As Timeline)
        If clip Is Nothing Then
            Throw New ArgumentNullException(StringResolver.Lookup(1016173850))
        End If
        _currentClip = clip
        _clipTime = TimeSpan.Zero
        _keyframeIndex = 0
        ' The pose starts from the bind transforms because keyframes overwrite only the bones they
        ' name.
        _tag.GetBindTransforms().CopyTo(_boneTransforms, 0)
    End Sub

    Public Sub Update(ByVal elapsed As TimeSpan, ByVal relativeToCurrentTime As Boolean, ByVal rootTransform As Matrix)
        AdvanceTo(elapsed, relativeToCurrentTime)
        ComputeCombinedTransforms(rootTransform)
        ComputeSkinTransforms()
    End Sub

    Public Sub AdvanceTo(ByVal elapsed As TimeSpan, ByVal relativeToCurrentTime As Boolean)
        If _currentClip Is Nothing Then
            Throw New InvalidOperationException(StringResolver.Lookup(1016173841))
        End If
        If relativeToCurrentTime Then
            ' Relative time adds the current time and wraps by duration; with a duration of 2 s, a
            ' clip time of 1.5 s and an elapsed 1 s, the result is 0.5 s.
            elapsed += _clipTime
            While elapsed >= _currentClip.Duration()
                elapsed -= _currentClip.Duration()
            End While
        End If
        ' Absolute times must fall in [0, duration).
        If elapsed < TimeSpan.Zero OrElse elapsed >= _currentClip.Duration() Then
            Throw New ArgumentOutOfRangeException(StringResolver.Lookup(1016161934))
        End If
        If elapsed < _clipTime Then
            ' Going backward resets to the bind pose and the first keyframe and replays forward,
            ' since keyframes are applied incrementally.
            _keyframeIndex = 0
            _tag.GetBindTransforms().CopyTo(_boneTransforms, 0)
        End If
        _clipTime = elapsed

        Dim keyframes As IList(Of TransformSnapshot) = _currentClip.Keyframes()
        ' Keyframes are applied in list order and stop at the first one later than the clip time,
        ' so the list must be sorted by timestamp.
        While _keyframeIndex < keyframes.Count
            Dim keyframe As TransformSnapshot = keyframes(_keyframeIndex)
            If keyframe.GetTimestamp() > _clipTime Then
                Return
            End If
            _boneTransforms(keyframe.GetFrameIndex()) = keyframe.GetTransform()
            _keyframeIndex += 1
        End While
    End Sub

    Public Sub ComputeCombinedTransforms(ByVal rootTransform As Matrix)
        ' Bone 0 takes the root transform; every other bone multiplies by its parent's combined
        ' matrix, which needs each parent index to be lower than its child's.
        _combinedTransforms(0) = _boneTransforms(0) * rootTransform
        For bone As Integer = 1 To _combinedTransforms.Length - 1
            Dim parentBone As Integer = _tag.GetBoneIndices()(bone)
            _combinedTransforms(bone) = _boneTransforms(bone) * _combinedTransforms(parentBone)
        Next
    End Sub

    Public Sub ComputeSkinTransforms()
        For bone As Integer = 0 To _skinTransforms.Length - 1
            ' The inverse bind pose comes first, so bind-pose vertices are moved into bone space
            ' before the animated transform is applied.
            _skinTransforms(bone) = _tag.GetInverseBindTransforms()(bone) * _combinedTransforms(bone)
        Next
    End Sub

    ''' <summary>
    ''' These getters return the internal arrays themselves, and the next Update overwrites them.
    ''' </summary>
    Public Function GetBoneTransforms() As Matrix()
        Return _boneTransforms
    End Function

    Public Function GetCombinedTransforms() As Matrix()
        Return _combinedTransforms
    End Function

    Public Function GetSkinTransforms() As Matrix()
        Return _skinTransforms
    End Function

    Public Function GetCurrentClip() As Timeline
        Return _currentClip
    End Function

    Public Function GetClipTime() As TimeSpan
        Return _clipTime
    End Function

    Public Sub Draw(ByVal world As Matrix, ByVal camera As Camera2)
        ' Draw uses relative time, so playback wraps around the clip.
        Update(camera.Host().GetDrawTime().ElapsedRealTime, True, world)
        Dim skinTransforms As Matrix() = GetSkinTransforms()
        For Each mesh As ModelMesh In _model.Meshes
            For Each meshEffect As Effect In mesh.Effects
                meshEffect.Parameters(StringResolver.Lookup(1016173270)).SetValue(skinTransforms)
                meshEffect.Parameters(StringResolver.Lookup(1016161768)).SetValue(camera.View)
                meshEffect.Parameters(StringResolver.Lookup(1016147567)).SetValue(camera.Projection)
            Next
            mesh.Draw()
        Next
    End Sub
End Class
