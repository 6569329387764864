' Widget that draws a text string inside its bounds and is disabled from construction. Render
' picks one of four drawing calls on the game: default font or the given one, plain or outlined.
' The text is always centred vertically, with horizontal alignment taken from Style.
Imports Microsoft.Xna.Framework.Graphics
Imports Microsoft.Xna.Framework


Friend NotInheritable Class TextLabel
    Inherits Widget
    Public Text As String
    Public TextColor As Color = Color.Black
    Public ShadowColor As Color = Color.TransparentWhite
    Public BorderColor As Color = Color.TransparentWhite
    Public FontSize As Single = 10.0F
    Public Font As SpriteFont
    Public Style As HorizontalAlign

    Public Sub New()
        _isEnabled = False
    End Sub
    Public Sub New(ByVal _msg As String)
        _isEnabled = False
        Text = _msg
    End Sub
    Public Sub New(ByVal _rect As Rectangle, ByVal _msg As String)
        _isEnabled = False
        SetBounds(_rect)
        Text = _msg
    End Sub
    Public Overrides Sub Render(ByVal game As DebugDrawGame)
        MyBase.Render(game)
        ' BorderColor fills the whole bounds behind the text. The default transparent colours have
        ' alpha 0, so they skip both the fill and the outline.
        If Me.BorderColor.A <> 0 Then
            game.FillRectangle(Me.GetBounds(), Me.BorderColor)
        End If
        ' Without a Font the game's font-less text routines are used; FontSize is passed in both
        ' cases.
        If Me.Font Is Nothing Then
            If Me.ShadowColor.A = 0 Then
                game.DrawTextInRect(Me.Text, Me.GetBounds(), Me.FontSize, Me.TextColor, Me.Style, TextAlignment.Center)
            Else
                game.DrawOutlinedTextInRect(Me.Text, Me.GetBounds(), Me.FontSize, Me.TextColor, Me.ShadowColor, Me.Style, TextAlignment.Center)
            End If
        Else
            If Me.ShadowColor.A = 0 Then
                game.DrawAlignedTextInRect(Me.Text, Me.GetBounds(), Me.Font, Me.FontSize, Me.TextColor, Me.Style, TextAlignment.Center)
            Else
                game.DrawAlignedOutlinedTextInRect(Me.Text, Me.GetBounds(), Me.Font, Me.FontSize, Me.TextColor, Me.ShadowColor, Me.Style, TextAlignment.Center)
            End If
        End If
    End Sub
End Class
