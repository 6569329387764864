' Part of the stand-in for the XNA Framework 3.1 (which does not run here): Microsoft.Xna.Framework.Vector3.
Namespace Microsoft.Xna.Framework

    ''' <summary>
    ''' A three-component vector. Right-handed: Right = +X, Up = +Y, Forward = -Z. Transforms treat the vector as a row
    ''' vector multiplied by the matrix (v * M), so translation comes from M41..M43.
    ''' </summary>
    Public Structure Vector3

        Public X As Single
        Public Y As Single
        Public Z As Single

        Public Sub New(x As Single, y As Single, z As Single)
            Me.X = x
            Me.Y = y
            Me.Z = z
        End Sub

        Public Shared ReadOnly Property Zero As Vector3
            Get
                Return New Vector3(0, 0, 0)
            End Get
        End Property

        Public Shared ReadOnly Property One As Vector3
            Get
                Return New Vector3(1, 1, 1)
            End Get
        End Property

        Public Shared ReadOnly Property Up As Vector3
            Get
                Return New Vector3(0, 1, 0)
            End Get
        End Property

        Public Shared ReadOnly Property Down As Vector3
            Get
                Return New Vector3(0, -1, 0)
            End Get
        End Property

        Public Shared ReadOnly Property Right As Vector3
            Get
                Return New Vector3(1, 0, 0)
            End Get
        End Property

        Public Shared ReadOnly Property Left As Vector3
            Get
                Return New Vector3(-1, 0, 0)
            End Get
        End Property

        Public Shared ReadOnly Property Forward As Vector3
            Get
                Return New Vector3(0, 0, -1)
            End Get
        End Property

        Public Shared ReadOnly Property Backward As Vector3
            Get
                Return New Vector3(0, 0, 1)
            End Get
        End Property

        Public Function LengthSquared() As Single
            Return X * X + Y * Y + Z * Z
        End Function

        Public Function Length() As Single
            Return CSng(System.Math.Sqrt(X * X + Y * Y + Z * Z))
        End Function

        ''' <summary>Scales to length 1 (a zero vector becomes NaN, as in XNA).</summary>
        Public Sub Normalize()
            Dim len As Single = Length()
            X /= len
            Y /= len
            Z /= len
        End Sub

        Public Shared Function Normalize(value As Vector3) As Vector3
            value.Normalize()
            Return value
        End Function

        Public Shared Function Dot(vector1 As Vector3, vector2 As Vector3) As Single
            Return vector1.X * vector2.X + vector1.Y * vector2.Y + vector1.Z * vector2.Z
        End Function

        Public Shared Sub Dot(ByRef vector1 As Vector3, ByRef vector2 As Vector3, ByRef result As Single)
            result = vector1.X * vector2.X + vector1.Y * vector2.Y + vector1.Z * vector2.Z
        End Sub

        Public Shared Function Cross(vector1 As Vector3, vector2 As Vector3) As Vector3
            Return New Vector3(vector1.Y * vector2.Z - vector1.Z * vector2.Y,
                               vector1.Z * vector2.X - vector1.X * vector2.Z,
                               vector1.X * vector2.Y - vector1.Y * vector2.X)
        End Function

        Public Shared Sub Cross(ByRef vector1 As Vector3, ByRef vector2 As Vector3, ByRef result As Vector3)
            result = Cross(vector1, vector2)
        End Sub

        Public Shared Sub Subtract(ByRef value1 As Vector3, ByRef value2 As Vector3, ByRef result As Vector3)
            result = New Vector3(value1.X - value2.X, value1.Y - value2.Y, value1.Z - value2.Z)
        End Sub

        Public Shared Function Multiply(value1 As Vector3, scaleFactor As Single) As Vector3
            Return New Vector3(value1.X * scaleFactor, value1.Y * scaleFactor, value1.Z * scaleFactor)
        End Function

        Public Shared Function DistanceSquared(value1 As Vector3, value2 As Vector3) As Single
            Dim dx As Single = value1.X - value2.X
            Dim dy As Single = value1.Y - value2.Y
            Dim dz As Single = value1.Z - value2.Z
            Return dx * dx + dy * dy + dz * dz
        End Function

        Public Shared Function Distance(value1 As Vector3, value2 As Vector3) As Single
            Return CSng(System.Math.Sqrt(DistanceSquared(value1, value2)))
        End Function

        Public Shared Function Max(value1 As Vector3, value2 As Vector3) As Vector3
            ' System.Math.Max returns NaN when either component is NaN. XNA's Vector3.Max picks
            ' value1's component only when it is greater than value2's, so there a NaN in value1
            ' yields value2's component, and NaN comes out only when value2's component is NaN.
            Return New Vector3(System.Math.Max(value1.X, value2.X), System.Math.Max(value1.Y, value2.Y), System.Math.Max(value1.Z, value2.Z))
        End Function

        Public Shared Function Min(value1 As Vector3, value2 As Vector3) As Vector3
            ' The same NaN difference holds here: System.Math.Min gives NaN if either component is
            ' NaN, while XNA's Vector3.Min, which picks value1's component only when it is less,
            ' gives NaN only from value2.
            Return New Vector3(System.Math.Min(value1.X, value2.X), System.Math.Min(value1.Y, value2.Y), System.Math.Min(value1.Z, value2.Z))
        End Function

        Public Shared Function Lerp(value1 As Vector3, value2 As Vector3, amount As Single) As Vector3
            Return New Vector3(value1.X + (value2.X - value1.X) * amount,
                               value1.Y + (value2.Y - value1.Y) * amount,
                               value1.Z + (value2.Z - value1.Z) * amount)
        End Function

        ''' <summary>Hermite ease between two points: amount is clamped to [0, 1] and eased as t*t*(3 - 2t).</summary>
        Public Shared Function SmoothStep(value1 As Vector3, value2 As Vector3, amount As Single) As Vector3
            Dim t As Single = MathHelper.Clamp(amount, 0, 1)
            Return Lerp(value1, value2, t * t * (3 - 2 * t))
        End Function

        ''' <summary>Mirrors vector off the surface with the given normal: v - 2 (v . n) n.</summary>
        Public Shared Function Reflect(vector As Vector3, normal As Vector3) As Vector3
            Dim d As Single = 2 * Dot(vector, normal)
            Return New Vector3(vector.X - d * normal.X, vector.Y - d * normal.Y, vector.Z - d * normal.Z)
        End Function

        ''' <summary>The point position as a row vector times matrix, translation included (no division by w).</summary>
        Public Shared Function Transform(position As Vector3, matrix As Matrix) As Vector3
            Return New Vector3(position.X * matrix.M11 + position.Y * matrix.M21 + position.Z * matrix.M31 + matrix.M41,
                               position.X * matrix.M12 + position.Y * matrix.M22 + position.Z * matrix.M32 + matrix.M42,
                               position.X * matrix.M13 + position.Y * matrix.M23 + position.Z * matrix.M33 + matrix.M43)
        End Function

        Public Shared Sub Transform(ByRef position As Vector3, ByRef matrix As Matrix, ByRef result As Vector3)
            result = Transform(position, matrix)
        End Sub

        ''' <summary>Transforms each of sourceArray into destinationArray (which must be at least as long).</summary>
        Public Shared Sub Transform(sourceArray As Vector3(), ByRef matrix As Matrix, destinationArray As Vector3())
            If sourceArray Is Nothing Then Throw New System.ArgumentNullException(NameOf(sourceArray))
            If destinationArray Is Nothing Then Throw New System.ArgumentNullException(NameOf(destinationArray))
            If destinationArray.Length < sourceArray.Length Then
                Throw New System.ArgumentException("The destination array is shorter than the source array.")
            End If
            For i As Integer = 0 To sourceArray.Length - 1
                destinationArray(i) = Transform(sourceArray(i), matrix)
            Next
        End Sub

        ''' <summary>The direction normal as a row vector times the matrix's upper 3x3 (no translation).</summary>
        Public Shared Function TransformNormal(normal As Vector3, matrix As Matrix) As Vector3
            Return New Vector3(normal.X * matrix.M11 + normal.Y * matrix.M21 + normal.Z * matrix.M31,
                               normal.X * matrix.M12 + normal.Y * matrix.M22 + normal.Z * matrix.M32,
                               normal.X * matrix.M13 + normal.Y * matrix.M23 + normal.Z * matrix.M33)
        End Function

        Public Shared Operator +(value1 As Vector3, value2 As Vector3) As Vector3
            Return New Vector3(value1.X + value2.X, value1.Y + value2.Y, value1.Z + value2.Z)
        End Operator

        Public Shared Operator -(value1 As Vector3, value2 As Vector3) As Vector3
            Return New Vector3(value1.X - value2.X, value1.Y - value2.Y, value1.Z - value2.Z)
        End Operator

        Public Shared Operator -(value As Vector3) As Vector3
            Return New Vector3(-value.X, -value.Y, -value.Z)
        End Operator

        Public Shared Operator *(value As Vector3, scaleFactor As Single) As Vector3
            Return New Vector3(value.X * scaleFactor, value.Y * scaleFactor, value.Z * scaleFactor)
        End Operator

        Public Shared Operator *(scaleFactor As Single, value As Vector3) As Vector3
            Return value * scaleFactor
        End Operator

        Public Shared Operator /(value As Vector3, divider As Single) As Vector3
            Return New Vector3(value.X / divider, value.Y / divider, value.Z / divider)
        End Operator

        Public Shared Operator =(value1 As Vector3, value2 As Vector3) As Boolean
            Return value1.X = value2.X AndAlso value1.Y = value2.Y AndAlso value1.Z = value2.Z
        End Operator

        Public Shared Operator <>(value1 As Vector3, value2 As Vector3) As Boolean
            Return Not (value1 = value2)
        End Operator

        Public Overrides Function Equals(obj As Object) As Boolean
            Return TypeOf obj Is Vector3 AndAlso Me = DirectCast(obj, Vector3)
        End Function

        Public Overrides Function GetHashCode() As Integer
            Return X.GetHashCode() Xor (Y.GetHashCode() << 10) Xor (Z.GetHashCode() << 20)
        End Function

        ''' <summary>XNA's text form, e.g. {X:1 Y:2 Z:3}.</summary>
        Public Overrides Function ToString() As String
            Dim culture As System.Globalization.CultureInfo = System.Globalization.CultureInfo.CurrentCulture
            Return "{X:" & X.ToString(culture) & " Y:" & Y.ToString(culture) & " Z:" & Z.ToString(culture) & "}"
        End Function

    End Structure

End Namespace
