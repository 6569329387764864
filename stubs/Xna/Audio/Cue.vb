' Part of the stand-in for the XNA Framework 3.1 (which does not run here): the XACT Cue. Silent: Play makes it count
' as playing until the engine's next Update (or Stop), which leaves it stopped.
Namespace Microsoft.Xna.Framework.Audio

    Public Class Cue
        Implements IDisposable

        Private ReadOnly _engine As AudioEngine
        Private ReadOnly _bank As SoundBank
        Private ReadOnly _name As String
        Private _playing As Boolean
        Private _stopped As Boolean
        Private _paused As Boolean
        Private _disposed As Boolean
        Friend Listener As AudioListener
        Friend Emitter As AudioEmitter

        Friend Sub New(engine As AudioEngine, bank As SoundBank, name As String)
            _engine = engine
            _bank = bank
            _name = name
        End Sub

        Friend ReadOnly Property Bank As SoundBank
            Get
                Return _bank
            End Get
        End Property

        Friend ReadOnly Property Name As String
            Get
                Return _name
            End Get
        End Property

        Friend ReadOnly Property IsPaused As Boolean
            Get
                Return _paused
            End Get
        End Property

        Public ReadOnly Property IsPlaying As Boolean
            Get
                Return _playing
            End Get
        End Property

        Public ReadOnly Property IsStopped As Boolean
            Get
                Return _stopped
            End Get
        End Property

        ''' <summary>Stops take effect at once, so a cue is never part way through stopping.</summary>
        Public ReadOnly Property IsStopping As Boolean
            Get
                Return False
            End Get
        End Property

        Public ReadOnly Property IsDisposed As Boolean
            Get
                Return _disposed
            End Get
        End Property

        Public Sub Play()
            If _disposed OrElse _playing Then Return
            _playing = True
            _stopped = False
            _paused = False
            _engine.PlayingCues.Add(Me)
        End Sub

        Public Sub Pause()
            If _playing Then _paused = True
        End Sub

        Public Sub [Resume]()
            _paused = False
        End Sub

        Public Sub [Stop](options As AudioStopOptions)
            If _disposed Then Return
            _engine.PlayingCues.Remove(Me)
            Finish()
        End Sub

        ''' <summary>Stores the value of a named cue variable (silent: nothing reads it).</summary>
        Public Sub SetVariable(name As String, value As Single)
            Variables(name) = value
        End Sub

        Friend ReadOnly Variables As New Dictionary(Of String, Single)

        Public Sub Apply3D(listener As AudioListener, emitter As AudioEmitter)
            Me.Listener = listener
            Me.Emitter = emitter
        End Sub

        ''' <summary>Leaves the cue stopped (the engine calls this for its playing cues on Update).</summary>
        Friend Sub Finish()
            _playing = False
            _paused = False
            _stopped = True
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            If _disposed Then Return
            _engine.PlayingCues.Remove(Me)
            Finish()
            _disposed = True
        End Sub
    End Class

End Namespace
