' Part of the stand-in for the XNA Framework 3.1 (which does not run here): SpriteFont, a fixed-width font
' (every character is charWidth wide, every line lineHeight high); SpriteBatch draws it with a monospace font.
Namespace Microsoft.Xna.Framework.Graphics

    Public NotInheritable Class SpriteFont
        Private ReadOnly _charWidth As Single
        Private ReadOnly _lineHeight As Single

        Friend Sub New(charWidth As Single, lineHeight As Single)
            _charWidth = charWidth
            _lineHeight = lineHeight
        End Sub

        Friend ReadOnly Property CharWidth As Single
            Get
                Return _charWidth
            End Get
        End Property

        Friend ReadOnly Property LineHeight As Single
            Get
                Return _lineHeight
            End Get
        End Property

        ''' <summary>(characters of the longest line * charWidth, lines * lineHeight); carriage returns are not counted.</summary>
        Public Function MeasureString(text As String) As Vector2
            If text Is Nothing Then Throw New ArgumentNullException("text")
            Dim lines As String() = SplitLines(text)
            Dim longest As Integer = 0
            For Each line As String In lines
                longest = Math.Max(longest, line.Length)
            Next
            Return New Vector2(longest * _charWidth, lines.Length * _lineHeight)
        End Function

        Friend Shared Function SplitLines(text As String) As String()
            Return text.Replace(vbCr, "").Split(ControlChars.Lf)
        End Function
    End Class

End Namespace
