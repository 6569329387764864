' Part of the stand-in for the XNA Framework 3.1 (which does not run here): Microsoft.Xna.Framework.Matrix.
Namespace Microsoft.Xna.Framework

    ''' <summary>
    ''' A 4x4 matrix for row vectors (v * M): rows 1..3 are the images of the X, Y, Z axes, row 4 holds the translation.
    ''' A * B applies A first, then B. Right-handed; rotations are counter-clockwise when looking down the axis at the
    ''' origin.
    ''' </summary>
    Public Structure Matrix

        Public M11 As Single
        Public M12 As Single
        Public M13 As Single
        Public M14 As Single
        Public M21 As Single
        Public M22 As Single
        Public M23 As Single
        Public M24 As Single
        Public M31 As Single
        Public M32 As Single
        Public M33 As Single
        Public M34 As Single
        Public M41 As Single
        Public M42 As Single
        Public M43 As Single
        Public M44 As Single

        ''' <summary>
        ''' This 16-value constructor is Friend here, so code outside this assembly cannot build a
        ''' Matrix from sixteen numbers with New, unlike XNA, where the same constructor is public.
        ''' </summary>
        Friend Sub New(m11 As Single, m12 As Single, m13 As Single, m14 As Single,
                       m21 As Single, m22 As Single, m23 As Single, m24 As Single,
                       m31 As Single, m32 As Single, m33 As Single, m34 As Single,
                       m41 As Single, m42 As Single, m43 As Single, m44 As Single)
            Me.M11 = m11 : Me.M12 = m12 : Me.M13 = m13 : Me.M14 = m14
            Me.M21 = m21 : Me.M22 = m22 : Me.M23 = m23 : Me.M24 = m24
            Me.M31 = m31 : Me.M32 = m32 : Me.M33 = m33 : Me.M34 = m34
            Me.M41 = m41 : Me.M42 = m42 : Me.M43 = m43 : Me.M44 = m44
        End Sub

        Public Shared ReadOnly Property Identity As Matrix
            Get
                Return New Matrix(1, 0, 0, 0, 0, 1, 0, 0, 0, 0, 1, 0, 0, 0, 0, 1)
            End Get
        End Property

        Public Shared Function CreateTranslation(position As Vector3) As Matrix
            Return CreateTranslation(position.X, position.Y, position.Z)
        End Function

        Public Shared Function CreateTranslation(xPosition As Single, yPosition As Single, zPosition As Single) As Matrix
            Dim m As Matrix = Identity
            m.M41 = xPosition
            m.M42 = yPosition
            m.M43 = zPosition
            Return m
        End Function

        Public Shared Function CreateScale(scale As Single) As Matrix
            Return CreateScale(scale, scale, scale)
        End Function

        Public Shared Function CreateScale(scales As Vector3) As Matrix
            Return CreateScale(scales.X, scales.Y, scales.Z)
        End Function

        Public Shared Function CreateScale(xScale As Single, yScale As Single, zScale As Single) As Matrix
            Return New Matrix(xScale, 0, 0, 0, 0, yScale, 0, 0, 0, 0, zScale, 0, 0, 0, 0, 1)
        End Function

        ''' <summary>Turns Y towards Z.</summary>
        Public Shared Function CreateRotationX(radians As Single) As Matrix
            Dim c As Single = CSng(System.Math.Cos(radians))
            Dim s As Single = CSng(System.Math.Sin(radians))
            Return New Matrix(1, 0, 0, 0, 0, c, s, 0, 0, -s, c, 0, 0, 0, 0, 1)
        End Function

        ''' <summary>Turns Z towards X.</summary>
        Public Shared Function CreateRotationY(radians As Single) As Matrix
            Dim c As Single = CSng(System.Math.Cos(radians))
            Dim s As Single = CSng(System.Math.Sin(radians))
            Return New Matrix(c, 0, -s, 0, 0, 1, 0, 0, s, 0, c, 0, 0, 0, 0, 1)
        End Function

        ''' <summary>Turns X towards Y.</summary>
        Public Shared Function CreateRotationZ(radians As Single) As Matrix
            Dim c As Single = CSng(System.Math.Cos(radians))
            Dim s As Single = CSng(System.Math.Sin(radians))
            Return New Matrix(c, s, 0, 0, -s, c, 0, 0, 0, 0, 1, 0, 0, 0, 0, 1)
        End Function

        ''' <summary>Rotation by angle (counter-clockwise, right hand) about the unit vector axis.</summary>
        Public Shared Function CreateFromAxisAngle(axis As Vector3, angle As Single) As Matrix
            Dim x As Double = axis.X, y As Double = axis.Y, z As Double = axis.Z
            Dim c As Double = System.Math.Cos(angle)
            Dim s As Double = System.Math.Sin(angle)
            Dim t As Double = 1 - c
            Return New Matrix(CSng(c + t * x * x), CSng(t * x * y + s * z), CSng(t * x * z - s * y), 0,
                              CSng(t * x * y - s * z), CSng(c + t * y * y), CSng(t * y * z + s * x), 0,
                              CSng(t * x * z + s * y), CSng(t * y * z - s * x), CSng(c + t * z * z), 0,
                              0, 0, 0, 1)
        End Function

        ''' <summary>The rotation of the unit quaternion (same rotation as Vector3.Transform by the quaternion).</summary>
        Public Shared Function CreateFromQuaternion(quaternion As Quaternion) As Matrix
            Dim x As Single = quaternion.X, y As Single = quaternion.Y, z As Single = quaternion.Z, w As Single = quaternion.W
            Return New Matrix(1 - 2 * (y * y + z * z), 2 * (x * y + z * w), 2 * (x * z - y * w), 0,
                              2 * (x * y - z * w), 1 - 2 * (x * x + z * z), 2 * (y * z + x * w), 0,
                              2 * (x * z + y * w), 2 * (y * z - x * w), 1 - 2 * (x * x + y * y), 0,
                              0, 0, 0, 1)
        End Function

        ''' <summary>Roll about Z, then pitch about X, then yaw about Y.</summary>
        Public Shared Function CreateFromYawPitchRoll(yaw As Single, pitch As Single, roll As Single) As Matrix
            Return CreateFromQuaternion(Quaternion.CreateFromYawPitchRoll(yaw, pitch, roll))
        End Function

        ''' <summary>
        ''' Right-handed perspective projection looking down -Z: view depth -nearPlaneDistance maps to 0 and
        ''' -farPlaneDistance to 1 after the divide by w (= -z).
        ''' </summary>
        ''' <summary>
        ''' A right-handed view matrix: the camera at cameraPosition looks at cameraTarget, so that the target lies on -Z.
        ''' </summary>
        Public Shared Function CreateLookAt(cameraPosition As Vector3, cameraTarget As Vector3, cameraUpVector As Vector3) As Matrix
            Dim zAxis As Vector3 = Vector3.Normalize(cameraPosition - cameraTarget)
            Dim xAxis As Vector3 = Vector3.Normalize(Vector3.Cross(cameraUpVector, zAxis))
            Dim yAxis As Vector3 = Vector3.Cross(zAxis, xAxis)
            Return New Matrix(xAxis.X, yAxis.X, zAxis.X, 0, xAxis.Y, yAxis.Y, zAxis.Y, 0, xAxis.Z, yAxis.Z, zAxis.Z, 0,
                              -Vector3.Dot(xAxis, cameraPosition), -Vector3.Dot(yAxis, cameraPosition), -Vector3.Dot(zAxis, cameraPosition), 1)
        End Function

        Public Shared Function CreatePerspectiveFieldOfView(fieldOfView As Single, aspectRatio As Single,
                                                            nearPlaneDistance As Single, farPlaneDistance As Single) As Matrix
            If fieldOfView <= 0 OrElse fieldOfView >= MathHelper.Pi Then Throw New System.ArgumentOutOfRangeException(NameOf(fieldOfView))
            If nearPlaneDistance <= 0 Then Throw New System.ArgumentOutOfRangeException(NameOf(nearPlaneDistance))
            If farPlaneDistance <= 0 Then Throw New System.ArgumentOutOfRangeException(NameOf(farPlaneDistance))
            If nearPlaneDistance >= farPlaneDistance Then Throw New System.ArgumentOutOfRangeException(NameOf(nearPlaneDistance))
            Dim yScale As Single = CSng(1 / System.Math.Tan(fieldOfView / 2.0))
            Dim xScale As Single = yScale / aspectRatio
            Dim depth As Single = nearPlaneDistance - farPlaneDistance
            Return New Matrix(xScale, 0, 0, 0,
                              0, yScale, 0, 0,
                              0, 0, farPlaneDistance / depth, -1,
                              0, 0, nearPlaneDistance * farPlaneDistance / depth, 0)
        End Function

        ''' <summary>
        ''' World matrix that turns an object at objectPosition so that its +Z faces the camera; its +Y stays as close to
        ''' cameraUpVector as that allows. When object and camera coincide, +Z is the reverse of cameraForwardVector
        ''' (or Backward when none is given).
        ''' </summary>
        Public Shared Function CreateBillboard(objectPosition As Vector3, cameraPosition As Vector3,
                                               cameraUpVector As Vector3, cameraForwardVector As Vector3?) As Matrix
            ' XNA takes this axis as objectPosition - cameraPosition, so its billboard's +Z points
            ' away from the camera, and with no cameraForwardVector it falls back to
            ' Vector3.Forward. This stub points +Z at the camera and falls back to Backward.
            ' Outside the case of coincident positions with a cameraForwardVector (where both use
            ' its reverse), this stub's X and Z rows are the negation of XNA's, and the Y row
            ' matches.
            Dim zAxis As Vector3 = cameraPosition - objectPosition
            If zAxis.LengthSquared() < 0.0001F Then
                zAxis = If(cameraForwardVector.HasValue, -cameraForwardVector.Value, Vector3.Backward)
            End If
            zAxis.Normalize()
            Dim xAxis As Vector3 = Vector3.Cross(cameraUpVector, zAxis)
            ' XNA normalises this cross product even when it is zero, giving NaN axes when
            ' cameraUpVector is parallel to the facing direction. This stub substitutes a
            ' perpendicular axis instead.
            If xAxis.LengthSquared() < 0.000001F Then
                ' The up vector is parallel to the facing direction: any perpendicular axis will do.
                xAxis = Vector3.Cross(If(System.Math.Abs(zAxis.Y) < 0.9F, Vector3.Up, Vector3.Right), zAxis)
            End If
            xAxis.Normalize()
            Dim yAxis As Vector3 = Vector3.Cross(zAxis, xAxis)
            Return New Matrix(xAxis.X, xAxis.Y, xAxis.Z, 0,
                              yAxis.X, yAxis.Y, yAxis.Z, 0,
                              zAxis.X, zAxis.Y, zAxis.Z, 0,
                              objectPosition.X, objectPosition.Y, objectPosition.Z, 1)
        End Function

        ''' <summary>The inverse (Gauss-Jordan elimination with partial pivoting, in Double).</summary>
        Public Shared Function Invert(matrix As Matrix) As Matrix
            Dim a(,) As Double = matrix.ToArray()
            Dim inv(3, 3) As Double
            For i As Integer = 0 To 3
                inv(i, i) = 1
            Next
            For col As Integer = 0 To 3
                Dim pivot As Integer = col
                For r As Integer = col + 1 To 3
                    If System.Math.Abs(a(r, col)) > System.Math.Abs(a(pivot, col)) Then pivot = r
                Next
                If pivot <> col Then
                    For k As Integer = 0 To 3
                        Dim t As Double = a(col, k) : a(col, k) = a(pivot, k) : a(pivot, k) = t
                        t = inv(col, k) : inv(col, k) = inv(pivot, k) : inv(pivot, k) = t
                    Next
                End If
                ' A singular matrix divides by zero here and gives infinities/NaN, as XNA does.
                Dim p As Double = a(col, col)
                For k As Integer = 0 To 3
                    a(col, k) /= p
                    inv(col, k) /= p
                Next
                For r As Integer = 0 To 3
                    If r <> col Then
                        Dim f As Double = a(r, col)
                        If f <> 0 Then
                            For k As Integer = 0 To 3
                                a(r, k) -= f * a(col, k)
                                inv(r, k) -= f * inv(col, k)
                            Next
                        End If
                    End If
                Next
            Next
            Return FromArray(inv)
        End Function

        ''' <summary>
        ''' Splits a scale * rotation * translation matrix. Returns False (scale and translation still filled, rotation
        ''' Identity) when a scale is zero or the axes are sheared or the last column is not (0, 0, 0, 1).
        ''' </summary>
        Public Function Decompose(ByRef scale As Vector3, ByRef rotation As Quaternion, ByRef translation As Vector3) As Boolean
            translation = New Vector3(M41, M42, M43)
            Dim r1 As New Vector3(M11, M12, M13)
            Dim r2 As New Vector3(M21, M22, M23)
            Dim r3 As New Vector3(M31, M32, M33)
            Dim sx As Double = System.Math.Sqrt(CDbl(M11) * M11 + CDbl(M12) * M12 + CDbl(M13) * M13)
            Dim sy As Double = System.Math.Sqrt(CDbl(M21) * M21 + CDbl(M22) * M22 + CDbl(M23) * M23)
            Dim sz As Double = System.Math.Sqrt(CDbl(M31) * M31 + CDbl(M32) * M32 + CDbl(M33) * M33)
            ' A mirrored matrix (negative determinant) keeps a proper rotation by flipping the X scale.
            If Vector3.Dot(Vector3.Cross(r1, r2), r3) < 0 Then sx = -sx
            ' An axis whose length is 1 but for the rounding of Single arithmetic (a rotation built up step by step) is
            ' unscaled.
            If System.Math.Abs(sx - 1) < 0.00001 Then sx = 1
            If System.Math.Abs(sy - 1) < 0.00001 Then sy = 1
            If System.Math.Abs(sz - 1) < 0.00001 Then sz = 1
            scale = New Vector3(CSng(sx), CSng(sy), CSng(sz))
            rotation = Quaternion.Identity
            Const tiny As Double = 0.0000001
            If System.Math.Abs(sx) < tiny OrElse sy < tiny OrElse sz < tiny Then Return False
            If M14 <> 0 OrElse M24 <> 0 OrElse M34 <> 0 OrElse M44 <> 1 Then Return False
            Dim u1 As Vector3 = r1 * CSng(1 / sx)
            Dim u2 As Vector3 = r2 * CSng(1 / sy)
            Dim u3 As Vector3 = r3 * CSng(1 / sz)
            Const shear As Single = 0.001F
            If System.Math.Abs(Vector3.Dot(u1, u2)) > shear OrElse System.Math.Abs(Vector3.Dot(u1, u3)) > shear OrElse
               System.Math.Abs(Vector3.Dot(u2, u3)) > shear Then Return False
            rotation = Quaternion.FromRotationRows(u1, u2, u3)
            Return True
        End Function

        Public Shared Operator *(matrix1 As Matrix, matrix2 As Matrix) As Matrix
            Dim a As Matrix = matrix1, b As Matrix = matrix2
            Dim c As Matrix
            c.M11 = a.M11 * b.M11 + a.M12 * b.M21 + a.M13 * b.M31 + a.M14 * b.M41
            c.M12 = a.M11 * b.M12 + a.M12 * b.M22 + a.M13 * b.M32 + a.M14 * b.M42
            c.M13 = a.M11 * b.M13 + a.M12 * b.M23 + a.M13 * b.M33 + a.M14 * b.M43
            c.M14 = a.M11 * b.M14 + a.M12 * b.M24 + a.M13 * b.M34 + a.M14 * b.M44
            c.M21 = a.M21 * b.M11 + a.M22 * b.M21 + a.M23 * b.M31 + a.M24 * b.M41
            c.M22 = a.M21 * b.M12 + a.M22 * b.M22 + a.M23 * b.M32 + a.M24 * b.M42
            c.M23 = a.M21 * b.M13 + a.M22 * b.M23 + a.M23 * b.M33 + a.M24 * b.M43
            c.M24 = a.M21 * b.M14 + a.M22 * b.M24 + a.M23 * b.M34 + a.M24 * b.M44
            c.M31 = a.M31 * b.M11 + a.M32 * b.M21 + a.M33 * b.M31 + a.M34 * b.M41
            c.M32 = a.M31 * b.M12 + a.M32 * b.M22 + a.M33 * b.M32 + a.M34 * b.M42
            c.M33 = a.M31 * b.M13 + a.M32 * b.M23 + a.M33 * b.M33 + a.M34 * b.M43
            c.M34 = a.M31 * b.M14 + a.M32 * b.M24 + a.M33 * b.M34 + a.M34 * b.M44
            c.M41 = a.M41 * b.M11 + a.M42 * b.M21 + a.M43 * b.M31 + a.M44 * b.M41
            c.M42 = a.M41 * b.M12 + a.M42 * b.M22 + a.M43 * b.M32 + a.M44 * b.M42
            c.M43 = a.M41 * b.M13 + a.M42 * b.M23 + a.M43 * b.M33 + a.M44 * b.M43
            c.M44 = a.M41 * b.M14 + a.M42 * b.M24 + a.M43 * b.M34 + a.M44 * b.M44
            Return c
        End Operator

        Public Shared Operator =(matrix1 As Matrix, matrix2 As Matrix) As Boolean
            Return matrix1.M11 = matrix2.M11 AndAlso matrix1.M12 = matrix2.M12 AndAlso matrix1.M13 = matrix2.M13 AndAlso matrix1.M14 = matrix2.M14 AndAlso
                   matrix1.M21 = matrix2.M21 AndAlso matrix1.M22 = matrix2.M22 AndAlso matrix1.M23 = matrix2.M23 AndAlso matrix1.M24 = matrix2.M24 AndAlso
                   matrix1.M31 = matrix2.M31 AndAlso matrix1.M32 = matrix2.M32 AndAlso matrix1.M33 = matrix2.M33 AndAlso matrix1.M34 = matrix2.M34 AndAlso
                   matrix1.M41 = matrix2.M41 AndAlso matrix1.M42 = matrix2.M42 AndAlso matrix1.M43 = matrix2.M43 AndAlso matrix1.M44 = matrix2.M44
        End Operator

        Public Shared Operator <>(matrix1 As Matrix, matrix2 As Matrix) As Boolean
            Return Not (matrix1 = matrix2)
        End Operator

        Public Overrides Function Equals(obj As Object) As Boolean
            Return TypeOf obj Is Matrix AndAlso Me = DirectCast(obj, Matrix)
        End Function

        ''' <summary>
        ''' XNA's hash is the sum of the sixteen element hash codes, so the values from this XOR
        ''' with rotating shifts differ from XNA's.
        ''' </summary>
        Public Overrides Function GetHashCode() As Integer
            Dim h As Integer = 0
            Dim shift As Integer = 0
            For Each v As Double In ToArray()
                h = h Xor (CSng(v).GetHashCode() << shift)
                shift = (shift + 5) Mod 32
            Next
            Return h
        End Function

        Private Function ToArray() As Double(,)
            Return New Double(,) {{M11, M12, M13, M14}, {M21, M22, M23, M24}, {M31, M32, M33, M34}, {M41, M42, M43, M44}}
        End Function

        Private Shared Function FromArray(a As Double(,)) As Matrix
            Return New Matrix(CSng(a(0, 0)), CSng(a(0, 1)), CSng(a(0, 2)), CSng(a(0, 3)),
                              CSng(a(1, 0)), CSng(a(1, 1)), CSng(a(1, 2)), CSng(a(1, 3)),
                              CSng(a(2, 0)), CSng(a(2, 1)), CSng(a(2, 2)), CSng(a(2, 3)),
                              CSng(a(3, 0)), CSng(a(3, 1)), CSng(a(3, 2)), CSng(a(3, 3)))
        End Function

    End Structure

End Namespace
