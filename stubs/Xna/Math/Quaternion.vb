' Part of the stand-in for the XNA Framework 3.1 (which does not run here): Microsoft.Xna.Framework.Quaternion.
Namespace Microsoft.Xna.Framework

    ''' <summary>
    ''' A rotation as (X, Y, Z) = axis * sin(angle / 2), W = cos(angle / 2). Matrix.CreateFromQuaternion gives the same
    ''' rotation, and Concatenate(a, b) matches CreateFromQuaternion(a) * CreateFromQuaternion(b): a first, then b.
    ''' </summary>
    Public Structure Quaternion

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

        Public Shared ReadOnly Property Identity As Quaternion
            Get
                Return New Quaternion(0, 0, 0, 1)
            End Get
        End Property

        Public Shared Function CreateFromAxisAngle(axis As Vector3, angle As Single) As Quaternion
            Dim s As Single = CSng(System.Math.Sin(angle / 2.0))
            Dim c As Single = CSng(System.Math.Cos(angle / 2.0))
            Return New Quaternion(axis.X * s, axis.Y * s, axis.Z * s, c)
        End Function

        ''' <summary>Roll about Z first, then pitch about X, then yaw about Y.</summary>
        Public Shared Function CreateFromYawPitchRoll(yaw As Single, pitch As Single, roll As Single) As Quaternion
            Dim qYaw As Quaternion = CreateFromAxisAngle(Vector3.Up, yaw)
            Dim qPitch As Quaternion = CreateFromAxisAngle(Vector3.Right, pitch)
            Dim qRoll As Quaternion = CreateFromAxisAngle(Vector3.Backward, roll)
            Return Concatenate(Concatenate(qRoll, qPitch), qYaw)
        End Function

        ''' <summary>The rotation value1 followed by the rotation value2 (the Hamilton product value2 * value1).</summary>
        Public Shared Function Concatenate(value1 As Quaternion, value2 As Quaternion) As Quaternion
            Return Product(value2, value1)
        End Function

        Public Shared Sub Concatenate(ByRef value1 As Quaternion, ByRef value2 As Quaternion, ByRef result As Quaternion)
            result = Product(value2, value1)
        End Sub

        Public Sub Normalize()
            Dim len As Single = CSng(System.Math.Sqrt(X * X + Y * Y + Z * Z + W * W))
            X /= len
            Y /= len
            Z /= len
            W /= len
        End Sub

        Public Shared Sub Normalize(ByRef quaternion As Quaternion, ByRef result As Quaternion)
            Dim q As Quaternion = quaternion
            q.Normalize()
            result = q
        End Sub

        ''' <summary>Straight blend along the shorter way round, normalized.</summary>
        Public Shared Function Lerp(quaternion1 As Quaternion, quaternion2 As Quaternion, amount As Single) As Quaternion
            Dim b As Quaternion = If(Dot(quaternion1, quaternion2) < 0, Negate(quaternion2), quaternion2)
            Dim a As Single = 1 - amount
            Dim r As New Quaternion(quaternion1.X * a + b.X * amount, quaternion1.Y * a + b.Y * amount,
                                    quaternion1.Z * a + b.Z * amount, quaternion1.W * a + b.W * amount)
            r.Normalize()
            Return r
        End Function

        ''' <summary>Constant-speed blend along the great arc, taking the shorter way round.</summary>
        Public Shared Function Slerp(quaternion1 As Quaternion, quaternion2 As Quaternion, amount As Single) As Quaternion
            Dim cosTheta As Double = Dot(quaternion1, quaternion2)
            Dim b As Quaternion = quaternion2
            If cosTheta < 0 Then
                cosTheta = -cosTheta
                b = Negate(quaternion2)
            End If
            Dim w1 As Double, w2 As Double
            If cosTheta > 0.999999 Then
                ' Nearly the same rotation: the arc is a straight line.
                w1 = 1 - amount
                w2 = amount
            Else
                Dim theta As Double = System.Math.Acos(cosTheta)
                Dim sinTheta As Double = System.Math.Sin(theta)
                w1 = System.Math.Sin((1 - amount) * theta) / sinTheta
                w2 = System.Math.Sin(amount * theta) / sinTheta
            End If
            Return New Quaternion(CSng(quaternion1.X * w1 + b.X * w2), CSng(quaternion1.Y * w1 + b.Y * w2),
                                  CSng(quaternion1.Z * w1 + b.Z * w2), CSng(quaternion1.W * w1 + b.W * w2))
        End Function

        Public Shared Operator =(quaternion1 As Quaternion, quaternion2 As Quaternion) As Boolean
            Return quaternion1.X = quaternion2.X AndAlso quaternion1.Y = quaternion2.Y AndAlso
                   quaternion1.Z = quaternion2.Z AndAlso quaternion1.W = quaternion2.W
        End Operator

        Public Shared Operator <>(quaternion1 As Quaternion, quaternion2 As Quaternion) As Boolean
            Return Not (quaternion1 = quaternion2)
        End Operator

        Public Overrides Function Equals(obj As Object) As Boolean
            Return TypeOf obj Is Quaternion AndAlso Me = DirectCast(obj, Quaternion)
        End Function

        Public Overrides Function GetHashCode() As Integer
            Return X.GetHashCode() Xor (Y.GetHashCode() << 8) Xor (Z.GetHashCode() << 16) Xor (W.GetHashCode() << 24)
        End Function

        Public Shared Function CreateFromRotationMatrix(matrix As Matrix) As Quaternion
            Return FromRotationRows(New Vector3(matrix.M11, matrix.M12, matrix.M13), New Vector3(matrix.M21, matrix.M22, matrix.M23),
                                    New Vector3(matrix.M31, matrix.M32, matrix.M33))
        End Function

        ''' <summary>
        ''' The quaternion of a pure rotation given by its three rows (the images of the X, Y, Z axes), as used by
        ''' Matrix.Decompose. Inverse of Matrix.CreateFromQuaternion.
        ''' </summary>
        Friend Shared Function FromRotationRows(r1 As Vector3, r2 As Vector3, r3 As Vector3) As Quaternion
            Dim m11 As Double = r1.X, m12 As Double = r1.Y, m13 As Double = r1.Z
            Dim m21 As Double = r2.X, m22 As Double = r2.Y, m23 As Double = r2.Z
            Dim m31 As Double = r3.X, m32 As Double = r3.Y, m33 As Double = r3.Z
            Dim trace As Double = m11 + m22 + m33
            Dim x, y, z, w, s As Double
            If trace > 0 Then
                s = System.Math.Sqrt(trace + 1) * 2 ' = 4w
                w = s / 4
                x = (m23 - m32) / s
                y = (m31 - m13) / s
                z = (m12 - m21) / s
            ElseIf m11 >= m22 AndAlso m11 >= m33 Then
                s = System.Math.Sqrt(1 + m11 - m22 - m33) * 2 ' = 4x
                x = s / 4
                w = (m23 - m32) / s
                y = (m12 + m21) / s
                z = (m13 + m31) / s
            ElseIf m22 >= m33 Then
                s = System.Math.Sqrt(1 + m22 - m11 - m33) * 2 ' = 4y
                y = s / 4
                w = (m31 - m13) / s
                x = (m12 + m21) / s
                z = (m23 + m32) / s
            Else
                s = System.Math.Sqrt(1 + m33 - m11 - m22) * 2 ' = 4z
                z = s / 4
                w = (m12 - m21) / s
                x = (m13 + m31) / s
                y = (m23 + m32) / s
            End If
            Dim q As New Quaternion(CSng(x), CSng(y), CSng(z), CSng(w))
            ' Renormalizing here means a scaled or sheared matrix still gives a unit quaternion.
            ' XNA's CreateFromRotationMatrix returns the values of the chosen branch without this
            ' step, so for a matrix whose rows are not of length 1 the two results differ in
            ' length.
            q.Normalize()
            Return q
        End Function

        ''' <summary>Hamilton product a * b (as a rotation: b first, then a).</summary>
        Private Shared Function Product(a As Quaternion, b As Quaternion) As Quaternion
            Return New Quaternion(a.W * b.X + a.X * b.W + a.Y * b.Z - a.Z * b.Y,
                                  a.W * b.Y - a.X * b.Z + a.Y * b.W + a.Z * b.X,
                                  a.W * b.Z + a.X * b.Y - a.Y * b.X + a.Z * b.W,
                                  a.W * b.W - a.X * b.X - a.Y * b.Y - a.Z * b.Z)
        End Function

        Private Shared Function Dot(a As Quaternion, b As Quaternion) As Single
            Return a.X * b.X + a.Y * b.Y + a.Z * b.Z + a.W * b.W
        End Function

        Private Shared Function Negate(q As Quaternion) As Quaternion
            Return New Quaternion(-q.X, -q.Y, -q.Z, -q.W)
        End Function

    End Structure

End Namespace
