' Draws a text box with a trimmed border and, when a target point is set, a labeled leader line
' from the box's nearest corner to that point. Text is kept both raw and as display text. Layout
' either sizes the client rectangle to the display text, or first word-wraps the raw text into the
' smallest square, grown in line-height steps, that holds it. Every outer measure is the client
' rectangle grown by a border width equal to the top trim texture's height. The nearest corner is
' cached, refreshed by the target, layout and outer-edge setters, and read by Draw.
Partial Public NotInheritable Class Callout
    Private m_Background As Microsoft.Xna.Framework.Graphics.Texture2D
    Private m_TrimTop As Microsoft.Xna.Framework.Graphics.Texture2D
    Private m_TrimBottom As Microsoft.Xna.Framework.Graphics.Texture2D
    Private m_Font As Microsoft.Xna.Framework.Graphics.SpriteFont

    Private m_Visible As Boolean
    ''' <summary>
    ''' Client (text) rectangle in screen space; the outer bounds are always this rectangle grown by
    ''' the border width on each side.
    ''' </summary>
    Private m_TextArea As Microsoft.Xna.Framework.Rectangle = New Microsoft.Xna.Framework.Rectangle(0, 0, 0, 0)
    ''' <summary>
    ''' An X of Int32.MinValue, set by ClearTarget, means no target: Draw skips the leader line and
    ''' the corner search returns at once.
    ''' </summary>
    Private m_Target As Microsoft.Xna.Framework.Point = Microsoft.Xna.Framework.Point.Zero
    ''' <summary>
    ''' Corner of the client rectangle nearest the target when last computed; Draw starts the line
    ''' here without recomputing it.
    ''' </summary>
    Private m_CachedClosestPosition As Microsoft.Xna.Framework.Point = Microsoft.Xna.Framework.Point.Zero
    Private m_TextColor As Microsoft.Xna.Framework.Graphics.Color = Microsoft.Xna.Framework.Graphics.Color.White
    Private m_BorderColor As Microsoft.Xna.Framework.Graphics.Color = Microsoft.Xna.Framework.Graphics.Color.White
    Private m_TextScale As Single = 1.0F
    Private m_Tooltip As String = String.Empty
    Private m_RawText As String = String.Empty
    ''' <summary>
    ''' Differs from the raw text only after Layout(True) replaces it with the wrapped form; this is
    ''' what gets measured and drawn.
    ''' </summary>
    Private m_DisplayText As String = String.Empty

    Public Sub New(backTexture As Microsoft.Xna.Framework.Graphics.Texture2D, trimTexTop As Microsoft.Xna.Framework.Graphics.Texture2D, trimTexBottom As Microsoft.Xna.Framework.Graphics.Texture2D, font As Microsoft.Xna.Framework.Graphics.SpriteFont)
        m_Background = backTexture
        m_TrimTop = trimTexTop
        m_TrimBottom = trimTexBottom
        m_Font = font
    End Sub

    Public Function IsVisible() As Boolean
        Return m_Visible
    End Function
    Public Sub SetVisible(value As Boolean)
        m_Visible = value
    End Sub

    Public Function GetTooltip() As String
        Return m_Tooltip
    End Function
    Public Sub SetTooltip(value As String)
        m_Tooltip = value
    End Sub

    Public Function GetDisplayText() As String
        Return m_DisplayText
    End Function

    Public Function GetRawText() As String
        Return m_RawText
    End Function
    Public Sub SetText(text As String)
        ' Also resets the display text, so earlier wrapping is dropped until Layout(True) runs
        ' again.
        m_RawText = text
        m_DisplayText = m_RawText
    End Sub

    Public Function GetTextColor() As Microsoft.Xna.Framework.Graphics.Color
        Return m_TextColor
    End Function
    Public Sub SetTextColor(value As Microsoft.Xna.Framework.Graphics.Color)
        m_TextColor = value
    End Sub

    Public Function GetTarget() As Microsoft.Xna.Framework.Point
        Return m_Target
    End Function
    Public Sub SetTarget(value As Microsoft.Xna.Framework.Point)
        m_Target = value
        ComputeClosestPosition()
    End Sub

    Public Function GetTargetVector() As Microsoft.Xna.Framework.Vector2
        Return New Microsoft.Xna.Framework.Vector2(CSng(m_Target.X), CSng(m_Target.Y))
    End Function
    Public Sub SetTargetVector(value As Microsoft.Xna.Framework.Vector2)
        ' Fix truncates toward zero, so (3.7, -2.7) becomes (3, -2); the cached corner is not
        ' refreshed here, and ShowAt gets it through Layout.
        m_Target = New Microsoft.Xna.Framework.Point(CInt(Fix(value.X)), CInt(Fix(value.Y)))
    End Sub

    Public Sub ClearTarget()
        m_Target = New Microsoft.Xna.Framework.Point(Int32.MinValue, Int32.MinValue)
    End Sub

    Public Function GetBorderColor() As Microsoft.Xna.Framework.Graphics.Color
        Return m_BorderColor
    End Function
    Public Sub SetBorderColor(value As Microsoft.Xna.Framework.Graphics.Color)
        m_BorderColor = value
    End Sub

    Public Function GetTextScale() As Single
        Return m_TextScale
    End Function
    Public Sub SetTextScale(value As Single)
        m_TextScale = value
    End Sub

    Public Sub ShowAt(position As Microsoft.Xna.Framework.Vector2, text As String, justBackground As Boolean)
        ' The text must be set before Layout, which measures and wraps it and then finds the
        ' nearest corner for the new target.
        SetTargetVector(position)
        SetText(text)
        SetVisible(True)
        Layout(justBackground)
    End Sub

    ''' <summary>
    ''' Be absolutely certain that subtext is set and decided *before you do this!*
    ''' </summary>
    Public Sub Layout(flag As Boolean)
        If Not flag Then
            ' Keeps the current top-left and rounds the measure up, so 37.2 by 18 gives a client
            ' area of 38 by 18.
            Dim size As Microsoft.Xna.Framework.Vector2 = m_Font.MeasureString(GetDisplayText())
            SetBounds(New Microsoft.Xna.Framework.Rectangle(GetBounds().Left, GetBounds().Top, CInt(Math.Ceiling(CDbl(size.X))), CInt(Math.Ceiling(CDbl(size.Y)))))
        Else
            ' One measured line's height, the step by which the trial box grows.
            Dim lineHeight As Integer = CInt(Fix(m_Font.MeasureString(StringResolver.Lookup(1016160985)).Y))
            Dim maxFit As Integer = lineHeight
            Dim compactLine As String = Nothing
            ' Tries squares of one, two, three line heights and so on; with an 18-pixel line it
            ' tests 18x18, then 36x36, stopping once the box is wider than the longest word and
            ' tall enough for the wrapped lines.
            Do While Not IsMaxFit(New Microsoft.Xna.Framework.Vector2(CSng(maxFit), CSng(maxFit)), GetRawText(), compactLine)
                maxFit += lineHeight
            Loop
            ' Keeps the wrapped lines for drawing, then sizes the client area to them rather than
            ' to the trial square.
            m_DisplayText = compactLine
            Layout(False)
        End If
        ComputeClosestPosition()
    End Sub

    ''' <summary>
    ''' Word-wraps text to the width of size and tells whether the wrapped lines also fit its
    ''' height. Line breaks in the text are kept; a word wider than the box never fits. The wrapped
    ''' text comes back in wrapped, its lines joined by line feeds.
    ''' </summary>
    Private Function IsMaxFit(size As Microsoft.Xna.Framework.Vector2, text As String, ByRef wrapped As String) As Boolean
        Dim fits As Boolean = True
        Dim lines As New List(Of String)
        ' Carriage returns are removed so CRLF and LF breaks split alike; each piece wraps on its
        ' own, and an empty piece still adds an empty line.
        For Each paragraph As String In text.Replace(ControlChars.Cr, String.Empty).Split(ControlChars.Lf)
            Dim line As String = String.Empty
            For Each word As String In paragraph.Split(" "c)
                ' Repeated spaces give empty pieces, which are skipped, so runs of spaces collapse
                ' to one.
                If word.Length = 0 Then Continue For
                ' An over-wide word only clears the flag; wrapping continues so wrapped is always
                ' filled.
                If m_Font.MeasureString(word).X > size.X Then fits = False
                If line.Length = 0 Then
                    line = word
                ElseIf m_Font.MeasureString(line & " " & word).X > size.X Then
                    lines.Add(line)
                    line = word
                Else
                    line = line & " " & word
                End If
            Next
            lines.Add(line)
        Next
        wrapped = String.Join(ControlChars.Lf, lines)
        ' Height is measured on the joined text, so the font's own line spacing decides it.
        If m_Font.MeasureString(wrapped).Y > size.Y Then fits = False
        Return fits
    End Function

    Public Function ContainsTarget() As Boolean
        ' Only the client area counts, so a target over the trim is outside.
        Return m_TextArea.Contains(GetTarget())
    End Function

    Public Sub Draw(d As DebugDrawGame, b As Microsoft.Xna.Framework.Graphics.SpriteBatch)
        If Not IsVisible() Then
            Return
        End If

        ' Each edge strip spans this rectangle minus one border width at each end, leaving the
        ' corners to the corner texture.
        Dim screenpos As Microsoft.Xna.Framework.Rectangle = GetOuterBounds()

        b.Draw(m_TrimTop, New Microsoft.Xna.Framework.Rectangle(screenpos.Left + GetBorderWidth(), screenpos.Top, screenpos.Width - GetBorderWidth() * 2, GetBorderWidth()), Microsoft.Xna.Framework.Graphics.Color.White)
        ' Placed at the client bottom, one border width above the outer bottom, and flipped
        ' vertically to mirror the top strip.
        b.Draw(m_TrimTop, New Microsoft.Xna.Framework.Rectangle(screenpos.Left + GetBorderWidth(), GetBounds().Bottom, screenpos.Width - GetBorderWidth() * 2, GetBorderWidth()), Nothing, Microsoft.Xna.Framework.Graphics.Color.White, 0F, Microsoft.Xna.Framework.Vector2.Zero, Microsoft.Xna.Framework.Graphics.SpriteEffects.FlipVertically, 0F)
        ' Anchored at the lower end and turned a quarter turn counterclockwise, so its length runs
        ' upward and its thickness lies inside the left edge.
        b.Draw(m_TrimTop, New Microsoft.Xna.Framework.Rectangle(screenpos.Left, screenpos.Top + screenpos.Height - GetBorderWidth(), screenpos.Height - GetBorderWidth() * 2, GetBorderWidth()), Nothing, Microsoft.Xna.Framework.Graphics.Color.White, -1.57F, Microsoft.Xna.Framework.Vector2.Zero, Microsoft.Xna.Framework.Graphics.SpriteEffects.None, 0F)
        ' Anchored at the outer right edge and turned a quarter turn clockwise, so its length runs
        ' downward and its thickness extends left into the box.
        b.Draw(m_TrimTop, New Microsoft.Xna.Framework.Rectangle(screenpos.Left + screenpos.Width, screenpos.Top + GetBorderWidth(), screenpos.Height - GetBorderWidth() * 2, GetBorderWidth()), Nothing, Microsoft.Xna.Framework.Graphics.Color.White, 1.57F, Microsoft.Xna.Framework.Vector2.Zero, Microsoft.Xna.Framework.Graphics.SpriteEffects.None, 0F)

        ' Draw corners
        b.Draw(m_TrimBottom, New Microsoft.Xna.Framework.Vector2(CSng(screenpos.Left), CSng(screenpos.Top)), Microsoft.Xna.Framework.Graphics.Color.White)
        ' Corners are placed by the border width but drawn at the corner texture's own size,
        ' mirrored so one texture serves all four.
        b.Draw(m_TrimBottom, New Microsoft.Xna.Framework.Vector2(CSng(screenpos.Right - GetBorderWidth()), CSng(screenpos.Top)), Nothing, Microsoft.Xna.Framework.Graphics.Color.White, 0F, Microsoft.Xna.Framework.Vector2.Zero, 1F, Microsoft.Xna.Framework.Graphics.SpriteEffects.FlipHorizontally, 0F)
        b.Draw(m_TrimBottom, New Microsoft.Xna.Framework.Vector2(CSng(screenpos.Left), CSng(screenpos.Bottom - GetBorderWidth())), Nothing, Microsoft.Xna.Framework.Graphics.Color.White, 0F, Microsoft.Xna.Framework.Vector2.Zero, 1F, Microsoft.Xna.Framework.Graphics.SpriteEffects.FlipVertically, 0F)
        b.Draw(m_TrimBottom, New Microsoft.Xna.Framework.Vector2(CSng(screenpos.Right - GetBorderWidth()), CSng(screenpos.Bottom - GetBorderWidth())), Nothing, Microsoft.Xna.Framework.Graphics.Color.White, 0F, Microsoft.Xna.Framework.Vector2.Zero, 1F, Microsoft.Xna.Framework.Graphics.SpriteEffects.FlipHorizontally Or Microsoft.Xna.Framework.Graphics.SpriteEffects.FlipVertically, 0F)

        b.Draw(m_Background, m_TextArea, Microsoft.Xna.Framework.Graphics.Color.White)
        ' Text is inset one pixel from the client area's top-left.
        b.DrawString(m_Font, GetDisplayText(), New Microsoft.Xna.Framework.Vector2(CSng(m_TextArea.X + 1), CSng(m_TextArea.Y + 1)), m_TextColor)
        If GetTarget().X <> Int32.MinValue Then
            d.DrawLabeledLine(New Microsoft.Xna.Framework.Vector2(CSng(m_CachedClosestPosition.X), CSng(m_CachedClosestPosition.Y)), GetTargetVector(), m_TextScale, m_BorderColor, m_Tooltip)
        End If
    End Sub

    Public Function MeasureText() As Microsoft.Xna.Framework.Vector2
        Return m_Font.MeasureString(GetDisplayText())
    End Function
    Public Function GetBorderWidth() As Integer
        ' All client and outer conversions rest on this value, so changing the top trim texture
        ' moves every outer edge.
        Return m_TrimTop.Height
    End Function

    Private Sub ComputeClosestPosition()
        If GetTarget().X = Int32.MinValue Then
            Return
        End If

        ' Corners are checked top-left, top-right, bottom-right, bottom-left, and a later one wins
        ' only when strictly closer. For client (0, 0, 100, 40) and target (120, 50) the distances
        ' are about 130, 53.9, 22.4 and 120.4, giving bottom-right.
        m_CachedClosestPosition = New Microsoft.Xna.Framework.Point(m_TextArea.X, m_TextArea.Y)

        Dim shortest As Single = CSng(PointMath.Distance(m_CachedClosestPosition, GetTarget()))
        Dim secondLast As New Microsoft.Xna.Framework.Point(m_TextArea.X + m_TextArea.Width, m_TextArea.Y)
        Dim secondDist As Single = CSng(PointMath.Distance(secondLast, GetTarget()))
        If secondDist < shortest Then
            m_CachedClosestPosition = secondLast
            shortest = secondDist
        End If

        secondLast = New Microsoft.Xna.Framework.Point(m_TextArea.X + m_TextArea.Width, m_TextArea.Y + m_TextArea.Height)
        secondDist = CSng(PointMath.Distance(secondLast, GetTarget()))
        If secondDist < shortest Then
            m_CachedClosestPosition = secondLast
            shortest = secondDist
        End If

        secondLast = New Microsoft.Xna.Framework.Point(m_TextArea.X, m_TextArea.Y + m_TextArea.Height)
        secondDist = CSng(PointMath.Distance(secondLast, GetTarget()))
        If secondDist < shortest Then
            m_CachedClosestPosition = secondLast
            shortest = secondDist
        End If
    End Sub

    ''' <summary>
    ''' Given in client space.
    ''' </summary>
    Public Function GetBounds() As Microsoft.Xna.Framework.Rectangle
        Return m_TextArea
    End Function

    Public Sub SetBounds(area As Microsoft.Xna.Framework.Rectangle)
        ' Leaves the cached corner as is; Layout, SetTarget or an edge setter refreshes it.
        m_TextArea = area
    End Sub

    Public Function GetOuterBounds() As Microsoft.Xna.Framework.Rectangle
        Return New Microsoft.Xna.Framework.Rectangle(GetLeft(), GetTop(), GetOuterWidth(), GetOuterHeight())
    End Function

    ''' <summary>
    ''' Takes a screen space rectangle including the trim and sets the client
    ''' area inside it accordingly so it properly fits.
    ''' </summary>
    Public Sub SetOuterBounds(area As Microsoft.Xna.Framework.Rectangle)
        ' With border 4, outer (10, 20, 100, 50) gives client (14, 24, 92, 42).
        m_TextArea = New Microsoft.Xna.Framework.Rectangle(area.Left + GetBorderWidth(), area.Top + GetBorderWidth(), area.Width - GetBorderWidth() * 2, area.Height - GetBorderWidth() * 2)
    End Sub

    Public Function GetLeft() As Integer
        Return m_TextArea.Left - GetBorderWidth()
    End Function
    Public Sub SetLeft(value As Integer)
        m_TextArea.X = value + GetBorderWidth()
        ComputeClosestPosition()
    End Sub

    Public Function GetTop() As Integer
        Return m_TextArea.Y - GetBorderWidth()
    End Function
    Public Sub SetTop(value As Integer)
        m_TextArea.Y = value + GetBorderWidth()
        ComputeClosestPosition()
    End Sub

    Public Function GetOuterWidth() As Integer
        Return m_TextArea.Width + GetBorderWidth() * 2
    End Function
    Public Sub SetOuterWidth(value As Integer)
        ' An outer width of 100 with border 4 leaves a client width of 92.
        m_TextArea.Width = value - GetBorderWidth() * 2
        ComputeClosestPosition()
    End Sub

    Public Function GetOuterHeight() As Integer
        Return m_TextArea.Height + GetBorderWidth() * 2
    End Function
    Public Sub SetOuterHeight(value As Integer)
        m_TextArea.Height = value - GetBorderWidth() * 2
        ComputeClosestPosition()
    End Sub
End Class
