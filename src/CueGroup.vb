Imports Microsoft.Xna.Framework.Audio
#If IOS = False Then
''' <summary>
''' Treats several cues as one sound, and every call is forwarded to each cue in list order. Only
''' compiled when IOS is false.
''' </summary>
Public NotInheritable Class CueGroup

    ''' <summary>
    ''' A container for all cues belonging to this sound.
    ''' </summary>
    Public _cues As List(Of Cue)

    ''' <summary>
    ''' Optional audio emitter for 3D sound.
    ''' </summary>
    Public _emitter As AudioEmitter

    ''' <summary>
    ''' Constructor with the cues and an optional emitter.
    ''' </summary>
    Public Sub New(ByVal cues As List(Of Cue), ByVal soundEmitter As AudioEmitter)
        ' The list is kept by reference, so later changes by the caller affect the group.
        _cues = cues
        _emitter = soundEmitter
    End Sub

    ''' <summary>
    ''' Play the sound.
    ''' </summary>
    Public Sub Play()
        For x As Integer = 0 To _cues.Count - 1
            _cues(x).Play()
        Next
    End Sub

    ''' <summary>
    ''' Pauses the sound.
    ''' </summary>
    Public Sub Pause()
        For x As Integer = 0 To _cues.Count - 1
            _cues(x).Pause()
        Next
    End Sub

    ''' <summary>
    ''' Resumes a paused sound.
    ''' </summary>
    Public Sub [Resume]()
        For x As Integer = 0 To _cues.Count - 1
            _cues(x).Resume()
        Next
    End Sub

    ''' <summary>
    ''' Stops playback of every cue that is not already stopping or stopped.
    ''' </summary>
    Public Sub [Stop](ByVal options As AudioStopOptions)
        For x As Integer = 0 To _cues.Count - 1
            ' Cues already stopping or stopped are skipped.
            If _cues(x).IsStopping = False AndAlso _cues(x).IsStopped = False Then
                _cues(x).Stop(options)
            End If
        Next
    End Sub

    ''' <summary>
    ''' Frees resources associated with the cues.
    ''' </summary>
    Public Sub Dispose()
        For x As Integer = 0 To _cues.Count - 1
            _cues(x).Dispose()
        Next
    End Sub

    ''' <summary>
    ''' Checks if the first cue (index 0) is disposed.
    ''' </summary>
    Public Function IsDisposed() As Boolean
        ' Only the first cue is checked, and an empty group never reports itself disposed.
        If _cues.Count > 0 Then
            Return _cues(0).IsDisposed
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Determines if any cue is currently playing.
    ''' </summary>
    Public Function IsAnyPlaying() As Boolean
        ' An empty group reports False.
        For x As Integer = 0 To _cues.Count - 1
            If _cues(x).IsPlaying = True Then
                Return True
            End If
        Next

        Return False
    End Function

End Class
#End If
