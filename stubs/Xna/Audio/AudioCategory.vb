' Part of the stand-in for the XNA Framework 3.1 (which does not run here): the XACT AudioCategory. Silent: it only
' stores what it is told. Copies of one category share their state, and compare equal.
Namespace Microsoft.Xna.Framework.Audio

    Public Structure AudioCategory
        Private ReadOnly _name As String
        Private ReadOnly _state As AudioCategoryState

        Friend Sub New(name As String, state As AudioCategoryState)
            _name = name
            _state = state
        End Sub

        Friend ReadOnly Property Name As String
            Get
                Return _name
            End Get
        End Property

        Friend ReadOnly Property State As AudioCategoryState
            Get
                Return _state
            End Get
        End Property

        Public Sub SetVolume(volume As Single)
            _state.Volume = volume
        End Sub

        Public Sub Pause()
            _state.IsPaused = True
        End Sub

        Public Sub [Resume]()
            _state.IsPaused = False
        End Sub

        Public Sub [Stop](options As AudioStopOptions)
            _state.IsPaused = False
            _state.StopCount += 1
        End Sub
    End Structure

    ''' <summary>What a category was last told, shared by all copies of it.</summary>
    Friend NotInheritable Class AudioCategoryState
        Friend Volume As Single = 1.0F
        Friend IsPaused As Boolean
        Friend StopCount As Integer
    End Class

End Namespace
