' Part of the stand-in for the XNA Framework 3.1 (which does not run here): AudioEmitter and AudioListener, which only
' store where a sound is and who hears it.
Namespace Microsoft.Xna.Framework.Audio

    Public Class AudioEmitter
        Public Sub New()
            Forward = Vector3.Forward
            Up = Vector3.Up
        End Sub

        Public Property Position As Vector3
        Public Property Forward As Vector3
        Public Property Up As Vector3
        Public Property Velocity As Vector3
    End Class

    Public Class AudioListener
        Public Property Position As Vector3
    End Class

End Namespace
