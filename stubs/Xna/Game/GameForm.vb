' Part of the stand-in for the XNA Framework 3.1 (which does not run here): the Windows Forms window behind
' GameWindow. It shows the frames the game draws and feeds its key and mouse events to Input.InputSource.
Imports WinForms = System.Windows.Forms

Namespace Microsoft.Xna.Framework

    Friend NotInheritable Class GameForm
        Inherits WinForms.Form

        Private _frame As System.Drawing.Bitmap

        ''' <summary>True once the window has been closed (by the user or by the game).</summary>
        Friend WasClosed As Boolean

        Friend Sub New(width As Integer, height As Integer)
            Dim entry As System.Reflection.Assembly = System.Reflection.Assembly.GetEntryAssembly()
            Text = If(entry Is Nothing, "", entry.GetName().Name)
            FormBorderStyle = WinForms.FormBorderStyle.FixedSingle
            MaximizeBox = False
            StartPosition = WinForms.FormStartPosition.CenterScreen
            ClientSize = New System.Drawing.Size(width, height)
            KeyPreview = True
            SetStyle(WinForms.ControlStyles.UserPaint Or WinForms.ControlStyles.AllPaintingInWmPaint Or WinForms.ControlStyles.Opaque, True)
        End Sub

        Friend Sub SetClientArea(width As Integer, height As Integer)
            _frame = Nothing
            ClientSize = New System.Drawing.Size(width, height)
        End Sub

        ''' <summary>Full screen: no border, at the top left of the screen the window is on.</summary>
        Friend Sub SetFullScreen(fullScreen As Boolean)
            FormBorderStyle = If(fullScreen, WinForms.FormBorderStyle.None, WinForms.FormBorderStyle.FixedSingle)
            If fullScreen Then Location = WinForms.Screen.FromControl(Me).Bounds.Location
        End Sub

        Friend Sub ShowFrame(frame As System.Drawing.Bitmap)
            _frame = frame
            Using g As System.Drawing.Graphics = CreateGraphics()
                g.DrawImageUnscaled(frame, 0, 0)
            End Using
        End Sub

        Protected Overrides Sub OnPaint(e As WinForms.PaintEventArgs)
            If _frame Is Nothing Then
                e.Graphics.Clear(System.Drawing.Color.Black)
            Else
                e.Graphics.DrawImageUnscaled(_frame, 0, 0)
            End If
        End Sub

        ''' <summary>Every key goes to the game (arrows and Tab are not used to move the focus).</summary>
        Protected Overrides Function IsInputKey(keyData As WinForms.Keys) As Boolean
            Return True
        End Function

        Protected Overrides Sub OnKeyDown(e As WinForms.KeyEventArgs)
            Dim key As Input.Keys
            If Input.InputSource.TryMapKey(e.KeyCode, key) Then Input.InputSource.KeyDown(key)
            MyBase.OnKeyDown(e)
        End Sub

        Protected Overrides Sub OnKeyUp(e As WinForms.KeyEventArgs)
            Dim key As Input.Keys
            If Input.InputSource.TryMapKey(e.KeyCode, key) Then Input.InputSource.KeyUp(key)
            MyBase.OnKeyUp(e)
        End Sub

        Protected Overrides Sub OnMouseMove(e As WinForms.MouseEventArgs)
            Input.InputSource.MouseMoved(e.X, e.Y)
            MyBase.OnMouseMove(e)
        End Sub

        Protected Overrides Sub OnMouseDown(e As WinForms.MouseEventArgs)
            Input.InputSource.MouseMoved(e.X, e.Y)
            Input.InputSource.MouseButton(e.Button, True)
            MyBase.OnMouseDown(e)
        End Sub

        Protected Overrides Sub OnMouseUp(e As WinForms.MouseEventArgs)
            Input.InputSource.MouseMoved(e.X, e.Y)
            Input.InputSource.MouseButton(e.Button, False)
            MyBase.OnMouseUp(e)
        End Sub

        Protected Overrides Sub OnDeactivate(e As EventArgs)
            Input.InputSource.ReleaseAll()
            MyBase.OnDeactivate(e)
        End Sub

        Protected Overrides Sub OnFormClosed(e As WinForms.FormClosedEventArgs)
            WasClosed = True
            MyBase.OnFormClosed(e)
        End Sub
    End Class

End Namespace
