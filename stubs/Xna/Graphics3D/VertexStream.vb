' Part of the stand-in for the XNA Framework 3.1 (which does not run here): the device's vertex streams, which keep the
' source and frequencies they are given.
Namespace Microsoft.Xna.Framework.Graphics

    Public NotInheritable Class VertexStream
        Private _vertexBuffer As VertexBuffer
        Private _offsetInBytes As Integer
        Private _vertexStride As Integer
        Private _indexFrequency As Integer = 1
        Private _instanceFrequency As Integer

        Friend Sub New()
        End Sub

        Public Sub SetSource(vb As VertexBuffer, offsetInBytes As Integer, vertexStride As Integer)
            _vertexBuffer = vb
            _offsetInBytes = offsetInBytes
            _vertexStride = vertexStride
        End Sub

        ''' <summary>
        ''' The frequency is only recorded here, since nothing draws; XNA 3.1 hands it to the device
        ''' for instanced drawing.
        ''' </summary>
        Public Sub SetFrequencyOfIndexData(frequency As Integer)
            _indexFrequency = frequency
            _instanceFrequency = 0
        End Sub

        Public Sub SetFrequencyOfInstanceData(frequency As Integer)
            _instanceFrequency = frequency
            _indexFrequency = 0
        End Sub

        ''' <summary>
        ''' Friend here, while XNA 3.1 makes VertexBuffer, OffsetInBytes and VertexStride public.
        ''' </summary>
        Friend ReadOnly Property VertexBuffer As VertexBuffer
            Get
                Return _vertexBuffer
            End Get
        End Property

        Friend ReadOnly Property OffsetInBytes As Integer
            Get
                Return _offsetInBytes
            End Get
        End Property

        Friend ReadOnly Property VertexStride As Integer
            Get
                Return _vertexStride
            End Get
        End Property
    End Class

    Public NotInheritable Class VertexStreamCollection
        Private ReadOnly _device As GraphicsDevice
        Private ReadOnly _streams As New Dictionary(Of Integer, VertexStream)

        Friend Sub New(device As GraphicsDevice)
            _device = device
        End Sub

        ''' <summary>The stream with that number (0 to 15), made on first use.</summary>
        Default Public ReadOnly Property Item(index As Integer) As VertexStream
            Get
                If index < 0 OrElse index > 15 Then Throw New ArgumentOutOfRangeException("index")
                Dim stream As VertexStream = Nothing
                If Not _streams.TryGetValue(index, stream) Then
                    stream = New VertexStream()
                    _streams.Add(index, stream)
                End If
                Return stream
            End Get
        End Property
    End Class

End Namespace
