' Part of the stand-in for the XNA Framework 3.1 (which does not run here): Microsoft.Xna.Framework.Vector2.
Namespace Microsoft.Xna.Framework

    ''' <summary>A two-component vector of Singles.</summary>
    Public Structure Vector2

        Public X As Single
        Public Y As Single

        Public Sub New(x As Single, y As Single)
            Me.X = x
            Me.Y = y
        End Sub

        Public Sub New(value As Single)
            X = value
            Y = value
        End Sub

        Public Shared ReadOnly Property Zero As Vector2
            Get
                Return New Vector2(0, 0)
            End Get
        End Property

        Public Sub Normalize()
            Dim length As Single = CSng(System.Math.Sqrt(X * X + Y * Y))
            X /= length
            Y /= length
        End Sub

        Public Shared Function Normalize(value As Vector2) As Vector2
            value.Normalize()
            Return value
        End Function

        Public Shared Function Dot(value1 As Vector2, value2 As Vector2) As Single
            Return value1.X * value2.X + value1.Y * value2.Y
        End Function

        Public Shared Function DistanceSquared(value1 As Vector2, value2 As Vector2) As Single
            Dim dx As Single = value1.X - value2.X
            Dim dy As Single = value1.Y - value2.Y
            Return dx * dx + dy * dy
        End Function

        Public Shared Function Distance(value1 As Vector2, value2 As Vector2) As Single
            Return CSng(System.Math.Sqrt(DistanceSquared(value1, value2)))
        End Function

        Public Shared Operator +(value1 As Vector2, value2 As Vector2) As Vector2
            Return New Vector2(value1.X + value2.X, value1.Y + value2.Y)
        End Operator

        Public Shared Operator -(value1 As Vector2, value2 As Vector2) As Vector2
            Return New Vector2(value1.X - value2.X, value1.Y - value2.Y)
        End Operator

        Public Shared Operator -(value As Vector2) As Vector2
            Return New Vector2(-value.X, -value.Y)
        End Operator

        Public Shared Operator *(value As Vector2, scaleFactor As Single) As Vector2
            Return New Vector2(value.X * scaleFactor, value.Y * scaleFactor)
        End Operator

        Public Shared Operator *(scaleFactor As Single, value As Vector2) As Vector2
            Return New Vector2(value.X * scaleFactor, value.Y * scaleFactor)
        End Operator

    End Structure

End Namespace
