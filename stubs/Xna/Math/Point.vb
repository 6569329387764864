' Part of the stand-in for the XNA Framework 3.1 (which does not run here): Microsoft.Xna.Framework.Point.
Namespace Microsoft.Xna.Framework

    ''' <summary>A pair of integer coordinates (screen or texel positions).</summary>
    Public Structure Point

        Public X As Integer
        Public Y As Integer

        Public Sub New(x As Integer, y As Integer)
            Me.X = x
            Me.Y = y
        End Sub

        Public Shared ReadOnly Property Zero As Point
            Get
                Return New Point(0, 0)
            End Get
        End Property

        Public Shared Operator =(a As Point, b As Point) As Boolean
            Return a.X = b.X AndAlso a.Y = b.Y
        End Operator

        Public Shared Operator <>(a As Point, b As Point) As Boolean
            Return Not (a = b)
        End Operator

        Public Overrides Function Equals(obj As Object) As Boolean
            Return TypeOf obj Is Point AndAlso Me = DirectCast(obj, Point)
        End Function

        Public Overrides Function GetHashCode() As Integer
            Return X Xor (Y << 16) Xor (Y >> 16)
        End Function

    End Structure

End Namespace
