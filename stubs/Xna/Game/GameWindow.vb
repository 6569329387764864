' Part of the stand-in for the XNA Framework 3.1 (which does not run here): GameWindow, the game's Windows Forms
' window (see GameForm).
Namespace Microsoft.Xna.Framework

    Public NotInheritable Class GameWindow
        Private _form As GameForm
        Private _width As Integer = 800
        Private _height As Integer = 600

        Friend Sub New()
        End Sub

        ''' <summary>The client area, in screen coordinates while the window is open.</summary>
        Public ReadOnly Property ClientBounds As Rectangle
            Get
                If IsOpen Then
                    Dim origin As System.Drawing.Point = _form.PointToScreen(System.Drawing.Point.Empty)
                    Return New Rectangle(origin.X, origin.Y, _form.ClientSize.Width, _form.ClientSize.Height)
                End If
                Return New Rectangle(0, 0, _width, _height)
            End Get
        End Property

        Friend ReadOnly Property IsOpen As Boolean
            Get
                Return _form IsNot Nothing AndAlso Not _form.WasClosed AndAlso Not _form.IsDisposed
            End Get
        End Property

        Friend Sub Open(width As Integer, height As Integer)
            _width = width
            _height = height
            _form = New GameForm(width, height)
            Input.InputSource.Window = _form
            _form.Show()
            _form.Activate()
            ' Let the window appear (and take its place on the screen) before the game starts using it.
            System.Windows.Forms.Application.DoEvents()
        End Sub

        Friend Sub SetClientSize(width As Integer, height As Integer)
            _width = width
            _height = height
            If IsOpen Then _form.SetClientArea(width, height)
        End Sub

        Friend Sub SetFullScreen(fullScreen As Boolean)
            If IsOpen Then _form.SetFullScreen(fullScreen)
        End Sub

        ''' <summary>Shows a finished frame.</summary>
        Friend Sub ShowFrame(frame As System.Drawing.Bitmap)
            If IsOpen Then _form.ShowFrame(frame)
        End Sub

        Friend Sub Close()
            Input.InputSource.Window = Nothing
            Input.InputSource.ReleaseAll()
            If _form Is Nothing Then Return
            If Not _form.IsDisposed Then
                _form.Close()
                _form.Dispose()
            End If
            _form = Nothing
            System.Windows.Forms.Application.DoEvents()
        End Sub
    End Class

End Namespace
