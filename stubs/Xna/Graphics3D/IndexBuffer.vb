' Part of the stand-in for the XNA Framework 3.1 (which does not run here): IndexBuffer. It keeps the bytes of the
' indices given to SetData and hands them back from GetData; nothing is drawn from them.
Namespace Microsoft.Xna.Framework.Graphics

    Public Class IndexBuffer
        Inherits GraphicsResource

        Private _data As Byte()
        Private ReadOnly _elementSizeInBytes As Integer

        Public Sub New(graphicsDevice As GraphicsDevice, sizeInBytes As Integer, usage As BufferUsage, elementSize As IndexElementSize)
            If sizeInBytes < 0 Then Throw New ArgumentOutOfRangeException("sizeInBytes")
            Me.GraphicsDevice = graphicsDevice
            _data = New Byte(sizeInBytes - 1) {}
            _elementSizeInBytes = 2
        End Sub

        ''' <summary>indexType is Short/UShort (16-bit indices) or Integer/UInteger (32-bit indices).</summary>
        Public Sub New(graphicsDevice As GraphicsDevice, indexType As Type, elementCount As Integer, usage As BufferUsage)
            If elementCount < 0 Then Throw New ArgumentOutOfRangeException("elementCount")
            If indexType Is Nothing Then Throw New ArgumentNullException("indexType")
            Me.GraphicsDevice = graphicsDevice
            _elementSizeInBytes = BufferBytes.SizeOfElement(indexType)
            If _elementSizeInBytes <> 2 AndAlso _elementSizeInBytes <> 4 Then Throw New ArgumentException("Indices are 16 or 32 bits.", "indexType")
            _data = New Byte(_elementSizeInBytes * elementCount - 1) {}
        End Sub

        ''' <summary>2 for 16-bit indices, 4 for 32-bit ones.</summary>
        Friend ReadOnly Property ElementSizeInBytes As Integer
            Get
                Return _elementSizeInBytes
            End Get
        End Property

        Public Sub SetData(Of T As Structure)(data As T())
            BufferBytes.Write(_data, 0, data, 0, If(data Is Nothing, 0, data.Length))
        End Sub

        Public Sub GetData(Of T As Structure)(data As T())
            BufferBytes.Read(_data, 0, data, 0, If(data Is Nothing, 0, data.Length))
        End Sub
    End Class

End Namespace
