Imports Microsoft.Xna.Framework.Graphics

''' <summary>
''' A faction. Factions are told apart only by reference (Is), never by value. A faction made with
''' a colour tints everything it owns; one made without leaves each thing its own colour, and its
''' markers and sparks are white.
''' </summary>
Friend NotInheritable Class SpawnInfo
    Private _color As Color = Color.White
    Private _hasColor As Boolean

    Friend Sub New()
    End Sub

    Friend Sub New(ByVal color As Color)
        _color = color
        _hasColor = True
    End Sub

    Friend Function GetColor() As Color
        Return _color
    End Function

    Friend Function HasColor() As Boolean
        Return _hasColor
    End Function
End Class
