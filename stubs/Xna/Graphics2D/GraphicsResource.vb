' Part of the stand-in for the XNA Framework 3.1 (which does not run here): GraphicsResource and IGraphicsDeviceService.
Namespace Microsoft.Xna.Framework.Graphics

    ''' <summary>Base of every object that belongs to a graphics device.</summary>
    Public MustInherit Class GraphicsResource
        Implements IDisposable

        Private _device As GraphicsDevice
        Private _disposed As Boolean

        Protected Sub New()
        End Sub

        Public Property GraphicsDevice As GraphicsDevice
            Get
                Return _device
            End Get
            Protected Friend Set(value As GraphicsDevice)
                _device = value
            End Set
        End Property

        Public Property Name As String

        Public ReadOnly Property IsDisposed As Boolean
            Get
                Return _disposed
            End Get
        End Property

        Public Overridable Sub Dispose() Implements IDisposable.Dispose
            _disposed = True
        End Sub
    End Class

    ''' <summary>What hands out the graphics device (the GraphicsDeviceManager registers itself as this service).</summary>
    Public Interface IGraphicsDeviceService
        ReadOnly Property GraphicsDevice As GraphicsDevice
    End Interface

End Namespace
