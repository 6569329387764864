Imports Microsoft.Xna.Framework.Audio

''' <summary>
''' An encapsulation of a Cue into a playable handle that reports if it&apos;s still playing or not.
''' <para>This is intended as a means for attaching to a GameObject and playing off of its sound.</para>
''' </summary>
Public NotInheritable Class SoundHandle
# Region "Contents"
    ''' <summary>
    ''' Each constructor sets only one of these two fields.
    ''' </summary>
    Private m_xnaHandle As Cue
    Private m_consoleHandle As CueGroup
#End Region

    ''' <summary>
    ''' Prepares the SoundHandle to play an XNA cue.
    ''' </summary>
    ''' <param name="xna"></param>
    Public Sub New( xna As Cue )
        m_xnaHandle = xna
    End Sub
    ''' <summary>
    ''' Prepares the SoundHandle to play a cue group.
    ''' </summary>
    ''' <param name="console"></param>
    Public Sub New( console As CueGroup )
        m_consoleHandle = console
    End Sub
    ''' <summary>
    ''' Stops the current cue.
    ''' </summary>
    ''' <param name="howto">How to stop the cue.</param>
    Public Sub [Stop]( howto As AudioStopOptions )
        ' Whichever handle is set is stopped; both are checked.
        If m_xnaHandle IsNot Nothing Then
            m_xnaHandle.Stop( howto )
        End If
        If m_consoleHandle IsNot Nothing Then
            m_consoleHandle.Stop( howto )
        End If
    End Sub
    ''' <summary>
    ''' The XNA cue takes precedence. With no handle set, this reports not playing.
    ''' </summary>
    Public Function IsPlaying() As Boolean
        If m_xnaHandle IsNot Nothing Then
            Return m_xnaHandle.IsPlaying
        End If
        If m_consoleHandle Is Nothing Then Return False
        Return m_consoleHandle.IsAnyPlaying()
    End Function
	Public Function IsDisposed() As Boolean
		If m_xnaHandle IsNot Nothing Then
			Return m_xnaHandle.IsDisposed
		End If
        ' A handle with neither cue nor group reports itself as disposed.
        If m_consoleHandle Is Nothing Then Return True
        Return m_consoleHandle.IsDisposed()
	End Function
End Class
