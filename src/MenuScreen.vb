''' <summary>
''' Base class for a vertically listed menu that reads a DrawContext and draws through the GameHost.
''' Update moves the selection index with wrap-around, hands a primary press to the overridable
''' OnSelect hook, and on back switches the scene controller to root mode. Draw puts the title at
''' the top centre and then each entry of _options on its own row, highlighting the selected one.
''' Subclasses fill _title and _options, override OnSelect and read the choice through
''' GetSelectedOption.
''' </summary>
Friend Class MenuScreen

    Friend Sub New(ByVal p As GameHost, ByVal ic As DrawContext, _
                   ByVal f As Microsoft.Xna.Framework.Graphics.SpriteFont, _
                   ByVal fontSize As Single)
        _hostScreen = p
        _input = ic
        _font = f
        _fontSize = fontSize
    End Sub
    Protected _hostScreen As GameHost
    Protected _input As DrawContext
    ''' <summary>
    ''' Index into _options. Update wraps it at the ends, while SetSelectedIndex and
    ''' ClampSelectedIndex pin it to the nearest end instead.
    ''' </summary>
    Private _selectedIndex As Integer
    Protected _title As String
    Friend _font As Microsoft.Xna.Framework.Graphics.SpriteFont
    Friend _fontSize As Single

    Protected _options As New List(Of String)

    Friend Overridable Sub Draw()
        DrawTitle(_title)
        DrawMenu()
    End Sub

    Friend Overridable Sub Update()
        If _input.GetVerticalInput < 0 Then
            _selectedIndex -= 1
            ' With three options, moving up from 0 wraps to 2.
            If _selectedIndex < 0 Then _selectedIndex = _options.Count - 1
        ElseIf _input.GetVerticalInput > 0 Then
            _selectedIndex += 1
            If _selectedIndex >= _options.Count Then _selectedIndex = 0
        Else
            ' Only one action happens per call. Movement takes priority over selection, and a
            ' primary press returns before back is checked.
            If _input.IsPrimaryPressed(False) Then OnSelect() : Exit Sub
            If _input.IsBackPressed Then _input.GetSceneController.SetMode(SceneController.Mode.Root)
        End If
    End Sub

    Protected Overridable Sub OnSelect()

    End Sub

    Protected Sub DrawOption(ByVal s As String, ByRef p As Microsoft.Xna.Framework.Vector2, ByVal selected As Boolean)
        If selected Then
            _hostScreen.GetGame.DrawAlignedOutlinedText(s, p, _font, _fontSize, Microsoft.Xna.Framework.Graphics.Color.White, Microsoft.Xna.Framework.Graphics.Color.Fuchsia, HorizontalAlign.Center)
        Else
            _hostScreen.GetGame.DrawAlignedOutlinedText(s, p, _font, _fontSize, Microsoft.Xna.Framework.Graphics.Color.White, Microsoft.Xna.Framework.Graphics.Color.Black, HorizontalAlign.Center)
        End If
        ' p is ByRef, so the caller's cursor moves down one row. With a font size of 20, rows fall
        ' 23 units apart.
        p.Y += _fontSize + 3
    End Sub

    Protected Sub DrawOptions(ByRef p As Microsoft.Xna.Framework.Vector2)
        For n As Integer = 0 To _options.Count - 1
            DrawOption(_options(n), p, _selectedIndex = n)
        Next
    End Sub

    Protected Sub DrawMenu()
        Dim p As New Microsoft.Xna.Framework.Vector2(_hostScreen.GetWidth \ 2, _
                                                     _hostScreen.GetHeight \ 4 + _hostScreen.GetHeight * 0.4F - _options.Count * 20 \ 2)
        DrawOptions(p)
    End Sub

    Protected Function DrawTitle(ByVal t As String) As Microsoft.Xna.Framework.Vector2
        Dim tr As Microsoft.Xna.Framework.Rectangle = _hostScreen.GetGame.GetViewportBounds
        Dim p As New Microsoft.Xna.Framework.Vector2(tr.Left + tr.Width \ 2, tr.Top)
        _hostScreen.GetGame.DrawAlignedOutlinedText(t, p, _hostScreen.HeadingFont, 26, Microsoft.Xna.Framework.Graphics.Color.White, Microsoft.Xna.Framework.Graphics.Color.Black, HorizontalAlign.Center)
        ' Draw ignores this returned point, which sits 50 units below the title's top-centre
        ' anchor.
        p.Y += 50
        Return p
    End Function

    Protected Function ClampSelectedIndex() As Integer
        If _selectedIndex < 0 Then _selectedIndex = 0
        ' With an empty option list these two checks leave the index at -1.
        If _selectedIndex >= _options.Count Then _selectedIndex = _options.Count - 1
        Return _selectedIndex
    End Function

    Protected Sub SetSelectedIndex(ByVal i As Integer)
        _selectedIndex = i
        If _selectedIndex < 0 Then _selectedIndex = 0
        If _selectedIndex >= _options.Count Then _selectedIndex = _options.Count - 1
    End Sub

    Protected Function GetSelectedOption() As String
        Return _options(ClampSelectedIndex)
    End Function

End Class
