' Part of the stand-in for the XNA Framework 3.1 (which does not run here): Microsoft.Xna.Framework.Vector4.
Namespace Microsoft.Xna.Framework

    ''' <summary>A four-component vector of Singles (colours, shader constants).</summary>
    Public Structure Vector4

        Public X As Single
        Public Y As Single
        Public Z As Single
        Public W As Single

        Public Sub New(x As Single, y As Single, z As Single, w As Single)
            Me.X = x
            Me.Y = y
            Me.Z = z
            Me.W = w
        End Sub

        Public Shared ReadOnly Property One As Vector4
            Get
                Return New Vector4(1, 1, 1, 1)
            End Get
        End Property

        Public Shared Operator =(value1 As Vector4, value2 As Vector4) As Boolean
            Return value1.X = value2.X AndAlso value1.Y = value2.Y AndAlso value1.Z = value2.Z AndAlso value1.W = value2.W
        End Operator

        Public Shared Operator <>(value1 As Vector4, value2 As Vector4) As Boolean
            Return Not (value1 = value2)
        End Operator

        Public Overrides Function Equals(obj As Object) As Boolean
            If Not TypeOf obj Is Vector4 Then Return False
            Dim other As Vector4 = DirectCast(obj, Vector4)
            Return X = other.X AndAlso Y = other.Y AndAlso Z = other.Z AndAlso W = other.W
        End Function

        Public Overrides Function GetHashCode() As Integer
            Return X.GetHashCode() Xor (Y.GetHashCode() << 7) Xor (Z.GetHashCode() << 14) Xor (W.GetHashCode() << 21)
        End Function

    End Structure

End Namespace
