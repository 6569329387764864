' Part of the stand-in for the XNA Framework 3.1 (which does not run here): VertexDeclaration, which keeps its elements.
Namespace Microsoft.Xna.Framework.Graphics

    Public Class VertexDeclaration
        Inherits GraphicsResource

        Private ReadOnly _elements As VertexElement()

        Public Sub New(graphicsDevice As GraphicsDevice, elements As VertexElement())
            If elements Is Nothing Then Throw New ArgumentNullException("elements")
            Me.GraphicsDevice = graphicsDevice
            _elements = DirectCast(elements.Clone(), VertexElement())
        End Sub

        ''' <summary>A copy of the elements the declaration was made with.</summary>
        Public Function GetVertexElements() As VertexElement()
            Return DirectCast(_elements.Clone(), VertexElement())
        End Function

        Public Function GetVertexStrideSize(streamNumber As Integer) As Integer
            Return GetVertexStrideSize(_elements, streamNumber)
        End Function

        ''' <summary>Bytes of one vertex in the stream: the end of the element that reaches furthest.</summary>
        Public Shared Function GetVertexStrideSize(elements As VertexElement(), streamNumber As Integer) As Integer
            If elements Is Nothing Then Throw New ArgumentNullException("elements")
            Dim stride As Integer = 0
            For Each element As VertexElement In elements
                If element.Stream = streamNumber Then stride = Math.Max(stride, element.Offset + element.SizeInBytes)
            Next
            Return stride
        End Function
    End Class

End Namespace
