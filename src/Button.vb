' Button widget that reacts to a mouse release and draws itself in layers. HandleMouse clears the
' pressed flag on each mouse event and calls Click when the button is released inside its bounds.
' Click runs the listeners added with AddClickListener, then sets pressed and selected. Render
' reads those flags to pick the pressed texture, swap the border shading and draw a blinking
' highlight, and draws the text last. The pressed look lasts only until the next mouse event
' reaches HandleMouse.
Imports System.Runtime.CompilerServices
Imports Microsoft.Xna.Framework.Graphics
Imports Microsoft.Xna.Framework

''' <summary>
''' Clickable button drawn on the screen. Draws a background (texture or plain color),
''' a bevelled border, a selection highlight and its text.
''' </summary>
''' <remarks>
''' Listeners added with AddClickListener are told when the button is clicked.
''' </remarks>
Friend NotInheritable Class Button
    Inherits Widget

#Region "Declarations"

#Region "Fields"
    Private _normalTexture As Texture2D
    Private _pressedTexture As Texture2D

    ''' <summary>
    ''' Public so callers can set it directly; while it is Nothing, Render draws text through
    ''' DrawTextInRect using only the font scale.
    ''' </summary>
    Public _font As SpriteFont

    ''' <summary>
    ''' Zero by default, which draws no border; only the constructors taking a width, or a direct
    ''' write to this field, turn the border on.
    ''' </summary>
    Public _borderWidth As Integer

    ''' <summary>
    ''' Multicast delegate that is Nothing until the first listener is added, and again once the
    ''' last one is removed.
    ''' </summary>
    Private _clickHandlers As ClickHandler

    Private _pressed As Boolean

    ''' <summary>
    ''' Both edge colors have alpha 100, so the bevel shades the background beneath it rather than
    ''' covering it.
    ''' </summary>
    Private ReadOnly _lightEdgeColor As Color = New Color(CByte(255), CByte(255), CByte(255), CByte(100))
    Private ReadOnly _darkEdgeColor As Color = New Color(CByte(0), CByte(0), CByte(0), CByte(100))

    Private _backgroundColor As Color = Color.Gray
    Private _textColor As Color = Color.Black
    Private _text As String = String.Empty
    ''' <summary>
    ''' Passed to both text drawing calls unless SetFontScale changes it.
    ''' </summary>
    Private _fontScale As Single = 10.0F
#End Region

#End Region

#Region "Constructors"
    Public Sub New()
    End Sub

    Public Sub New(ByVal text As String)
        SetText(text)
    End Sub

    Public Sub New(ByVal bounds As Rectangle, ByVal backgroundColor As Color, ByVal textColor As Color, ByVal text As String)
        SetBounds(bounds)
        SetBackgroundColor(backgroundColor)
        SetTextColor(textColor)
        SetText(text)
    End Sub

    Public Sub New(ByVal bounds As Rectangle, ByVal backgroundColor As Color, ByVal textColor As Color, ByVal borderWidth As Integer, ByVal text As String)
        SetBounds(bounds)
        SetBackgroundColor(backgroundColor)
        SetTextColor(textColor)
        _borderWidth = borderWidth
        SetText(text)
    End Sub

    Public Sub New(ByVal backgroundColor As Color, ByVal textColor As Color, ByVal borderWidth As Integer, ByVal text As String)
        SetBackgroundColor(backgroundColor)
        SetTextColor(textColor)
        _borderWidth = borderWidth
        SetText(text)
    End Sub

    Public Sub New(ByVal borderWidth As Integer, ByVal text As String)
        _borderWidth = borderWidth
        SetText(text)
    End Sub

    Public Sub New(ByVal bounds As Rectangle, ByVal text As String)
        SetText(text)
        SetBounds(bounds)
    End Sub
#End Region

#Region "Click Listeners"
    ''' <summary>
    ''' Synchronized locks on this instance, so concurrent adds and removes cannot lose a handler
    ''' while the delegate chain is rebuilt.
    ''' </summary>
    <MethodImpl(MethodImplOptions.Synchronized)>
    Public Sub AddClickListener(ByVal handler As ClickHandler)
        ' Combine with a Nothing chain returns the handler itself, so the first add needs no
        ' special case.
        _clickHandlers = CType([Delegate].Combine(_clickHandlers, handler), ClickHandler)
    End Sub

    <MethodImpl(MethodImplOptions.Synchronized)>
    Public Sub RemoveClickListener(ByVal handler As ClickHandler)
        ' Remove drops the last matching occurrence; removing the only handler leaves Nothing,
        ' which Click checks for.
        _clickHandlers = CType([Delegate].Remove(_clickHandlers, handler), ClickHandler)
    End Sub
#End Region

#Region "Accessors"
    Public Function GetNormalTexture() As Texture2D
        Return _normalTexture
    End Function

    Public Sub SetNormalTexture(ByVal texture As Texture2D)
        _normalTexture = texture
    End Sub

    Public Function GetPressedTexture() As Texture2D
        Return _pressedTexture
    End Function

    Public Sub SetPressedTexture(ByVal texture As Texture2D)
        _pressedTexture = texture
    End Sub

    Public Function GetBackgroundColor() As Color
        Return _backgroundColor
    End Function

    Public Sub SetBackgroundColor(ByVal value As Color)
        _backgroundColor = value
    End Sub

    Public Function GetTextColor() As Color
        Return _textColor
    End Function

    Public Sub SetTextColor(ByVal value As Color)
        _textColor = value
    End Sub

    Public Function GetFontScale() As Single
        Return _fontScale
    End Function

    Public Sub SetFontScale(ByVal value As Single)
        _fontScale = value
    End Sub

    Public Function GetText() As String
        Return _text
    End Function

    Public Sub SetText(ByVal value As String)
        _text = value
    End Sub
#End Region

#Region "Widget Overrides"
    Public Overrides Sub HandleMouse(ByVal input As InputEvent)
        ' Cleared on every mouse event before the hit test, so a pressed state set by a click ends
        ' with the next event.
        _pressed = False
        ' A click needs the pointer inside the bounds and a release in the same event; a press
        ' alone does nothing.
        If ContainsPoint(input.GetMouseState().GetPosition()) AndAlso input.GetMouseState().WasReleased() Then
            Click()
        End If
    End Sub

    ''' <summary>
    ''' Tells every listener that the button was clicked and marks it as pressed and selected.
    ''' </summary>
    Public Sub Click()
        ' Hidden buttons ignore clicks completely: no listener runs and neither pressed nor
        ' selected changes.
        If Not IsVisible() Then
            Return
        End If
        If _clickHandlers IsNot Nothing Then
            ' Listeners run before pressed and selected are set, so a listener reading IsSelected
            ' still sees the old state.
            _clickHandlers.Invoke(Me)
        End If
        _pressed = True
        SetSelected(True)
    End Sub

    Public Overrides Sub Render(ByVal game As DebugDrawGame)
        'Background
        Dim backgroundTexture As Texture2D = _normalTexture
        ' A pressed button without a pressed texture falls back to the normal texture; with
        ' neither texture, a plain rectangle in the background color is filled.
        If _pressed AndAlso _pressedTexture IsNot Nothing Then
            backgroundTexture = _pressedTexture
        End If
        If backgroundTexture Is Nothing Then
            game.FillRectangle(GetBounds(), _backgroundColor)
        Else
            game.ShapeBatch.Begin()
            ' A white tint draws the texture in its own colors.
            game.ShapeBatch.Draw(backgroundTexture, GetBounds(), Color.White)
            game.ShapeBatch.End()
        End If

        'Border, inverted while the button is pressed
        If _borderWidth > 0 Then
            ' Light top and left edges with dark bottom and right edges look raised; swapping them
            ' while pressed looks sunken.
            Dim topLeftColor As Color = _lightEdgeColor
            Dim bottomRightColor As Color = _darkEdgeColor
            If _pressed Then
                topLeftColor = _darkEdgeColor
                bottomRightColor = _lightEdgeColor
            End If
            ' With bounds (10, 20, 100, 40) and width 2 the strips are top (10, 20, 100, 2), left
            ' (10, 20, 2, 40), bottom (10, 58, 100, 2) and right (108, 20, 2, 40); the corners are
            ' painted twice.
            game.FillRectangle(New Rectangle(GetBounds().X, GetBounds().Y, GetBounds().Width, _borderWidth), topLeftColor)
            game.FillRectangle(New Rectangle(GetBounds().X, GetBounds().Y, _borderWidth, GetBounds().Height), topLeftColor)
            game.FillRectangle(New Rectangle(GetBounds().X, GetBounds().Y + GetBounds().Height - _borderWidth, GetBounds().Width, _borderWidth), bottomRightColor)
            game.FillRectangle(New Rectangle(GetBounds().X + GetBounds().Width - _borderWidth, GetBounds().Y, _borderWidth, GetBounds().Height), bottomRightColor)
        End If

        If IsSelected() Then
            ' The highlight goes on after the border and before the text, so the text stays on top
            ' of it.
            game.FillRectangle(GetBounds(), GetBlinkColor(game))
        End If

        'Text
        If _text IsNot Nothing AndAlso _text <> String.Empty Then
            ' Both branches center the text horizontally and vertically in the bounds; only
            ' whether a font is passed differs.
            If _font Is Nothing Then
                game.DrawTextInRect(_text, GetBounds(), _fontScale, _textColor, HorizontalAlign.Center, TextAlignment.Center)
                Return
            End If
            game.DrawAlignedTextInRect(_text, GetBounds(), _font, _fontScale, _textColor, HorizontalAlign.Center, TextAlignment.Center)
        End If
    End Sub
#End Region

    ''' <summary>
    ''' Listeners receive the clicked button as sender, so one handler can serve several buttons.
    ''' </summary>
    Public Delegate Sub ClickHandler(ByVal sender As Button)

End Class
