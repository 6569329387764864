' Part of the stand-in for the XNA Framework 3.1 (which does not run here): the XACT WaveBank and SoundBank. Silent:
' the bank files are not read; any cue name gives a cue.
Namespace Microsoft.Xna.Framework.Audio

    Public Class WaveBank
        Private ReadOnly _engine As AudioEngine

        Public Sub New(audioEngine As AudioEngine, nonStreamingWaveBankFilename As String)
            If audioEngine Is Nothing Then Throw New ArgumentNullException(NameOf(audioEngine))
            _engine = audioEngine
        End Sub

        ''' <summary>In use while any cue of its engine is playing.</summary>
        Public ReadOnly Property IsInUse As Boolean
            Get
                Return _engine.PlayingCues.Count > 0
            End Get
        End Property
    End Class

    Public Class SoundBank
        Private ReadOnly _engine As AudioEngine

        Public Sub New(audioEngine As AudioEngine, filename As String)
            If audioEngine Is Nothing Then Throw New ArgumentNullException(NameOf(audioEngine))
            _engine = audioEngine
        End Sub

        ''' <summary>A new cue, prepared and not yet playing.</summary>
        Public Function GetCue(name As String) As Cue
            If name Is Nothing Then Throw New ArgumentNullException(NameOf(name))
            Return New Cue(_engine, Me, name)
        End Function

        ''' <summary>In use while any cue taken from it is playing.</summary>
        Public ReadOnly Property IsInUse As Boolean
            Get
                Return _engine.PlayingCues.Exists(Function(c) c.Bank Is Me)
            End Get
        End Property
    End Class

End Namespace
