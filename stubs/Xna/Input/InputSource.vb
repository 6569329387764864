' Part of the stand-in for the XNA Framework 3.1 (which does not run here): where Keyboard and Mouse get their state.
' The game's window feeds it from its key and mouse events.
Namespace Microsoft.Xna.Framework.Input

    Friend Module InputSource
        Private ReadOnly _held As New List(Of Keys)

        ''' <summary>The window whose client area mouse positions are relative to (Nothing when no window is open).</summary>
        Friend Window As System.Windows.Forms.Control

        Friend MouseX As Integer
        Friend MouseY As Integer
        Friend LeftButton As ButtonState
        Friend RightButton As ButtonState

        Friend Sub KeyDown(key As Keys)
            If Not _held.Contains(key) Then _held.Add(key)
        End Sub

        Friend Sub KeyUp(key As Keys)
            _held.Remove(key)
        End Sub

        ''' <summary>Lets go of every key and button (the window lost the focus, so their release would go unseen).</summary>
        Friend Sub ReleaseAll()
            _held.Clear()
            LeftButton = ButtonState.Released
            RightButton = ButtonState.Released
        End Sub

        Friend Function HeldKeys() As Keys()
            Return _held.ToArray()
        End Function

        Friend Sub MouseMoved(x As Integer, y As Integer)
            MouseX = x
            MouseY = y
        End Sub

        Friend Sub MouseButton(button As System.Windows.Forms.MouseButtons, pressed As Boolean)
            Dim state As ButtonState = If(pressed, ButtonState.Pressed, ButtonState.Released)
            If button = System.Windows.Forms.MouseButtons.Left Then LeftButton = state
            If button = System.Windows.Forms.MouseButtons.Right Then RightButton = state
        End Sub

        Friend Sub SetPointer(x As Integer, y As Integer)
            MouseMoved(x, y)
            If Window Is Nothing Then Return
            System.Windows.Forms.Cursor.Position = Window.PointToScreen(New System.Drawing.Point(x, y))
        End Sub

        ''' <summary>The XNA key for a Windows Forms key code (XNA's values are the virtual-key codes); False for keys
        ''' the stand-in does not name. The plain Shift key counts as the left one.</summary>
        Friend Function TryMapKey(code As System.Windows.Forms.Keys, ByRef key As Keys) As Boolean
            Dim vk As Integer = CInt(code And System.Windows.Forms.Keys.KeyCode)
            If vk = CInt(System.Windows.Forms.Keys.ShiftKey) Then vk = CInt(Keys.LeftShift)
            If Not [Enum].IsDefined(GetType(Keys), vk) Then Return False
            key = CType(vk, Keys)
            Return True
        End Function
    End Module

End Namespace
