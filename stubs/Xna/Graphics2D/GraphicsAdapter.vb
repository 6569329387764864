' Part of the stand-in for the XNA Framework 3.1 (which does not run here): GraphicsAdapter, DisplayMode,
' DisplayModeCollection, GraphicsDeviceCapabilities and GraphicsDeviceCreationParameters.
Namespace Microsoft.Xna.Framework.Graphics

    ''' <summary>The one display adapter: its current mode is the primary screen's size.</summary>
    Public NotInheritable Class GraphicsAdapter
        Private Shared _default As GraphicsAdapter
        Private ReadOnly _current As DisplayMode
        Private ReadOnly _modes As DisplayModeCollection

        Private Sub New()
            Dim w As Integer = 1024, h As Integer = 768
            Try
                Dim screen As System.Windows.Forms.Screen = System.Windows.Forms.Screen.PrimaryScreen
                If screen IsNot Nothing AndAlso screen.Bounds.Width > 0 AndAlso screen.Bounds.Height > 0 Then
                    w = screen.Bounds.Width
                    h = screen.Bounds.Height
                End If
            Catch ex As Exception
                ' No display: keep 1024x768.
            End Try
            _current = New DisplayMode(w, h)
            Dim modes As New List(Of DisplayMode)
            ' The supported modes here are a fixed list of sizes no larger than the primary
            ' screen, plus the current mode. XNA instead lists every mode the adapter reports,
            ' each with its own format and refresh rate.
            For Each size As Integer() In {New Integer() {800, 600}, New Integer() {1024, 768}, New Integer() {1280, 720}, New Integer() {1280, 1024}}
                If size(0) <= w AndAlso size(1) <= h AndAlso Not (size(0) = w AndAlso size(1) = h) Then modes.Add(New DisplayMode(size(0), size(1)))
            Next
            modes.Add(_current)
            _modes = New DisplayModeCollection(modes)
        End Sub

        Public Shared ReadOnly Property DefaultAdapter As GraphicsAdapter
            Get
                If _default Is Nothing Then _default = New GraphicsAdapter()
                Return _default
            End Get
        End Property

        Public ReadOnly Property CurrentDisplayMode As DisplayMode
            Get
                Return _current
            End Get
        End Property

        Public ReadOnly Property SupportedDisplayModes As DisplayModeCollection
            Get
                Return _modes
            End Get
        End Property
    End Class

    Public NotInheritable Class DisplayMode
        Private ReadOnly _width As Integer
        Private ReadOnly _height As Integer

        Friend Sub New(width As Integer, height As Integer)
            _width = width
            _height = height
        End Sub

        Public ReadOnly Property Width As Integer
            Get
                Return _width
            End Get
        End Property

        Public ReadOnly Property Height As Integer
            Get
                Return _height
            End Get
        End Property
    End Class

    Public NotInheritable Class DisplayModeCollection
        Implements IEnumerable(Of DisplayMode)

        Private ReadOnly _modes As List(Of DisplayMode)

        Friend Sub New(modes As List(Of DisplayMode))
            _modes = modes
        End Sub

        Public Function GetEnumerator() As IEnumerator(Of DisplayMode) Implements IEnumerable(Of DisplayMode).GetEnumerator
            Return _modes.GetEnumerator()
        End Function

        Private Function GetEnumerator1() As IEnumerator Implements IEnumerable.GetEnumerator
            Return _modes.GetEnumerator()
        End Function
    End Class

    ''' <summary>What the device can do: it answers as a shader model 3 device.</summary>
    Public NotInheritable Class GraphicsDeviceCapabilities
        Friend Sub New()
        End Sub

        Public ReadOnly Property PixelShaderVersion As Version
            Get
                ' This stub always reports version 3.0 whatever the hardware, unlike XNA, which
                ' reports the pixel shader version the device actually supports.
                Return New Version(3, 0)
            End Get
        End Property
    End Class

    Public NotInheritable Class GraphicsDeviceCreationParameters
        Private ReadOnly _adapter As GraphicsAdapter

        Friend Sub New(adapter As GraphicsAdapter)
            _adapter = adapter
        End Sub

        Public ReadOnly Property Adapter As GraphicsAdapter
            Get
                Return _adapter
            End Get
        End Property
    End Class

End Namespace
