' Part of the stand-in for the XNA Framework 3.1 (which does not run here): the XACT AudioEngine. Silent: no settings
' file is read; it keeps the cues that are playing and stops them all on the next Update.
Namespace Microsoft.Xna.Framework.Audio

    Public Class AudioEngine
        ''' <summary>Cues played since the last Update; Update moves them to stopped.</summary>
        Friend ReadOnly PlayingCues As New List(Of Cue)
        Private ReadOnly _categories As New Dictionary(Of String, AudioCategoryState)
        Private ReadOnly _globals As New Dictionary(Of String, Single)

        Public Sub New(settingsFile As String)
            If settingsFile Is Nothing Then Throw New ArgumentNullException(NameOf(settingsFile))
        End Sub

        Public Function GetCategory(name As String) As AudioCategory
            If name Is Nothing Then Throw New ArgumentNullException(NameOf(name))
            Dim state As AudioCategoryState = Nothing
            If Not _categories.TryGetValue(name, state) Then
                state = New AudioCategoryState()
                _categories.Add(name, state)
            End If
            Return New AudioCategory(name, state)
        End Function

        ''' <summary>A variable never set reads as 0.</summary>
        Public Function GetGlobalVariable(name As String) As Single
            Dim value As Single
            _globals.TryGetValue(name, value)
            Return value
        End Function

        Public Sub SetGlobalVariable(name As String, value As Single)
            _globals(name) = value
        End Sub

        ''' <summary>Every cue that was playing has now finished.</summary>
        Public Sub Update()
            For Each playing As Cue In PlayingCues.ToArray()
                playing.Finish()
            Next
            PlayingCues.Clear()
        End Sub
    End Class

End Namespace
