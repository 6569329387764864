' Part of the stand-in for the XNA Framework 3.1 (which does not run here): VertexBuffer and DynamicVertexBuffer. They
' keep the bytes of the vertices given to SetData and hand them back from GetData; nothing is drawn from them.
Namespace Microsoft.Xna.Framework.Graphics

    Public Class VertexBuffer
        Inherits GraphicsResource

        Private _data As Byte()

        Public Sub New(graphicsDevice As GraphicsDevice, sizeInBytes As Integer, usage As BufferUsage)
            If sizeInBytes < 0 Then Throw New ArgumentOutOfRangeException("sizeInBytes")
            Me.GraphicsDevice = graphicsDevice
            _data = New Byte(sizeInBytes - 1) {}
        End Sub

        Public Sub New(graphicsDevice As GraphicsDevice, vertexType As Type, elementCount As Integer, usage As BufferUsage)
            Me.New(graphicsDevice, BufferBytes.SizeOfElement(vertexType) * elementCount, usage)
        End Sub

        Public ReadOnly Property SizeInBytes As Integer
            Get
                Return _data.Length
            End Get
        End Property

        Public Sub SetData(Of T As Structure)(data As T())
            BufferBytes.Write(_data, 0, data, 0, If(data Is Nothing, 0, data.Length))
        End Sub

        ''' <summary>Writes elementCount elements of data, from startIndex on, at the start of the buffer.</summary>
        Friend Sub SetData(Of T As Structure)(data As T(), startIndex As Integer, elementCount As Integer)
            BufferBytes.Write(_data, 0, data, startIndex, elementCount)
        End Sub

        Public Sub GetData(Of T As Structure)(data As T())
            BufferBytes.Read(_data, 0, data, 0, If(data Is Nothing, 0, data.Length))
        End Sub

        ''' <summary>Reads elementCount elements from the start of the buffer into data from startIndex on.</summary>
        Public Sub GetData(Of T As Structure)(data As T(), startIndex As Integer, elementCount As Integer)
            BufferBytes.Read(_data, 0, data, startIndex, elementCount)
        End Sub

        ''' <summary>Reads elementCount elements into data from startIndex on, the i-th from offsetInBytes + i * vertexStride.</summary>
        Public Sub GetData(Of T As Structure)(offsetInBytes As Integer, data As T(), startIndex As Integer, elementCount As Integer, vertexStride As Integer)
            For i As Integer = 0 To elementCount - 1
                BufferBytes.Read(_data, offsetInBytes + i * vertexStride, data, startIndex + i, 1)
            Next
        End Sub
    End Class

    Public Class DynamicVertexBuffer
        Inherits VertexBuffer

        Public Sub New(graphicsDevice As GraphicsDevice, sizeInBytes As Integer, usage As BufferUsage)
            MyBase.New(graphicsDevice, sizeInBytes, usage)
        End Sub

        Public Overloads Sub SetData(Of T As Structure)(data As T(), startIndex As Integer, elementCount As Integer, options As SetDataOptions)
            MyBase.SetData(data, startIndex, elementCount)
        End Sub
    End Class

End Namespace
