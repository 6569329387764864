Imports Microsoft.Xna.Framework

Partial Friend NotInheritable Class SoundBank2
    ''' <summary>
    ''' Fixed bank of 15 cue pairs. At most one cue plays at a time through _currentSound.
    ''' </summary>
    Private _world As World

    Partial Friend Structure SoundEntry
        ''' <summary>
        ''' Holds a cue name plus a second cue name. Every entry starts not loaded.
        ''' </summary>
        Friend Sub New(ByVal name_ As String, ByVal lastsound_ As String)
            _cueName = name_
            _lastCue = lastsound_
            _loaded = False
        End Sub
        Private _lastCue As String
        Private _cueName As String
        Private _loaded As Boolean

        Friend Function IsLoaded() As Boolean
            Return _loaded
        End Function

        ''' <summary>
        ''' Plays the entry's cue as the bank's current sound and marks the entry loaded, so it
        ''' plays once until InitializeSounds rebuilds the entries.
        ''' </summary>
        Friend Sub Play(ByVal world As World, ByRef current As SoundHandle)
            current = ExceptionReporter.Game.Audio.PlayCue(_cueName, New AudioParameter() {})
            _loaded = True
        End Sub
    End Structure
    Private _entries() As SoundEntry
    Private _currentSound As SoundHandle
    Friend Sub New(ByVal m_ As World)
        _world = m_
        InitializeSounds()
    End Sub

    Friend Sub PlaySound(ByVal soundid_ As Integer)
        ' Requests made while a cue is playing are dropped, not queued. Ids outside 0 to 14 are
        ' ignored.
        If (_currentSound IsNot Nothing AndAlso _currentSound.IsPlaying) Then Return
        If (soundid_ < 0 OrElse soundid_ >= _entries.Length) Then Return

        ' Only entries not yet marked loaded are played.
        If (_entries(soundid_).IsLoaded = False) Then
            _entries(soundid_).Play(_world, _currentSound)
        End If
    End Sub

    ''' <summary>
    ''' Calling this again clears the current sound and rebuilds every entry, so all loaded flags
    ''' reset.
    ''' </summary>
    Friend Sub InitializeSounds()
        _currentSound = Nothing
        ' Upper bound 14 gives the 15 slots 0 to 14 filled below.
        ReDim _entries(15 - 1)
        _entries(0) = New SoundEntry(StringResolver.Lookup(1016148020), StringResolver.Lookup(1016148443))

        _entries(1) = New SoundEntry(StringResolver.Lookup(1016148449), StringResolver.Lookup(1016148378))
        _entries(2) = New SoundEntry(StringResolver.Lookup(1016148402), StringResolver.Lookup(1016148318))
        _entries(3) = New SoundEntry(StringResolver.Lookup(1016148335), StringResolver.Lookup(1016148349))
        _entries(4) = New SoundEntry(StringResolver.Lookup(1016148236), StringResolver.Lookup(1016148240))
        _entries(5) = New SoundEntry(StringResolver.Lookup(1016148279), StringResolver.Lookup(1016151760))

        _entries(6) = New SoundEntry(StringResolver.Lookup(1016151690), StringResolver.Lookup(1016151717))
        _entries(7) = New SoundEntry(StringResolver.Lookup(1016151640), StringResolver.Lookup(1016151673))
        _entries(8) = New SoundEntry(StringResolver.Lookup(1016151577), StringResolver.Lookup(1016151603))
        _entries(9) = New SoundEntry(StringResolver.Lookup(1016152044), StringResolver.Lookup(1016152053))
        _entries(10) = New SoundEntry(StringResolver.Lookup(1016151962), StringResolver.Lookup(1016151985))
        _entries(11) = New SoundEntry(StringResolver.Lookup(1016151909), StringResolver.Lookup(1016151836))
        _entries(12) = New SoundEntry(StringResolver.Lookup(1016151861), StringResolver.Lookup(1016151255))
        _entries(13) = New SoundEntry(StringResolver.Lookup(1016151284), StringResolver.Lookup(1016151187))
        _entries(14) = New SoundEntry(StringResolver.Lookup(1016151117), StringResolver.Lookup(1016151162))
    End Sub

    ''' <summary>
    ''' The World's music, run once per step of play and when the music option changes. With the
    ''' option off the current track stops at once. With it on, once no track is playing the first
    ''' entry not yet played starts; after the last one InitializeSounds starts the bank over.
    ''' </summary>
    Friend Sub Update()
        If Not HighScoreManager._gameOptions.music Then
            StopCurrentSound()
            Return
        End If
        If (_currentSound IsNot Nothing AndAlso _currentSound.IsPlaying) Then Return

        Dim nextEntry As Integer = Array.FindIndex(_entries, Function(entry) Not entry.IsLoaded())
        If nextEntry < 0 Then
            InitializeSounds()
            nextEntry = 0
        End If
        PlaySound(nextEntry)
    End Sub

    'FUNCTIONALITY
    Private Sub StopCurrentSound()
        ' Cuts the cue off immediately, with no fade-out.
        If (_currentSound IsNot Nothing AndAlso _currentSound.IsPlaying) Then _currentSound.Stop(Audio.AudioStopOptions.Immediate)
    End Sub
End Class
