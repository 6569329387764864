Imports Microsoft.Xna.Framework.Audio

''' <summary>
''' A named cue variable and its value; AudioManager applies each one to a cue before playing it.
''' </summary>
Public NotInheritable Class AudioParameter

    Private ReadOnly _name As String
    Private ReadOnly _value As Single

    Public Sub New(ByVal name As String, ByVal value As Single)
        _name = name
        _value = value
    End Sub

    Public Sub Apply(ByVal sound As Cue)
        sound.SetVariable(_name, _value)
    End Sub

End Class
