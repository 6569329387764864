' Part of the stand-in for the XNA Framework 3.1 (which does not run here): Viewport, with real Project/Unproject.
Namespace Microsoft.Xna.Framework.Graphics

    ''' <summary>The part of the render target that drawing goes to, and the depth range it maps to.</summary>
    Public Structure Viewport
        Public Property X As Integer
        Public Property Y As Integer
        Public Property Width As Integer
        Public Property Height As Integer
        Public Property MinDepth As Single
        Public Property MaxDepth As Single

        Public ReadOnly Property AspectRatio As Single
            Get
                If Height = 0 OrElse Width = 0 Then Return 0.0F
                Return CSng(Width) / CSng(Height)
            End Get
        End Property

        ''' <summary>The inner 90% of the viewport (5% margin on each side).</summary>
        Public ReadOnly Property TitleSafeArea As Rectangle
            Get
                Dim marginX As Integer = CInt(Math.Floor(Width * 0.05))
                Dim marginY As Integer = CInt(Math.Floor(Height * 0.05))
                Return New Rectangle(X + marginX, Y + marginY, Width - 2 * marginX, Height - 2 * marginY)
            End Get
        End Property

        ''' <summary>Object space to screen space: through world*view*projection, then onto the viewport.</summary>
        Public Function Project(source As Vector3, projection As Matrix, view As Matrix, world As Matrix) As Vector3
            Dim m As Matrix = world * view * projection
            Dim v As Vector3 = TransformCoordinate(source, m)
            Return New Vector3((v.X + 1.0F) * 0.5F * Width + X,
                               (1.0F - v.Y) * 0.5F * Height + Y,
                               v.Z * (MaxDepth - MinDepth) + MinDepth)
        End Function

        ''' <summary>Screen space back to object space: the inverse of Project.</summary>
        Public Function Unproject(source As Vector3, projection As Matrix, view As Matrix, world As Matrix) As Vector3
            Dim m As Matrix = Matrix.Invert(world * view * projection)
            Dim depthRange As Single = MaxDepth - MinDepth
            Dim clip As New Vector3((source.X - X) / Width * 2.0F - 1.0F,
                                    1.0F - (source.Y - Y) / Height * 2.0F,
                                    If(depthRange = 0.0F, source.Z - MinDepth, (source.Z - MinDepth) / depthRange))
            Return TransformCoordinate(clip, m)
        End Function

        ''' <summary>Row vector (v, 1) times m, divided by the resulting w.</summary>
        Private Shared Function TransformCoordinate(v As Vector3, m As Matrix) As Vector3
            Dim x As Single = v.X * m.M11 + v.Y * m.M21 + v.Z * m.M31 + m.M41
            Dim y As Single = v.X * m.M12 + v.Y * m.M22 + v.Z * m.M32 + m.M42
            Dim z As Single = v.X * m.M13 + v.Y * m.M23 + v.Z * m.M33 + m.M43
            Dim w As Single = v.X * m.M14 + v.Y * m.M24 + v.Z * m.M34 + m.M44
            If w <> 0.0F AndAlso w <> 1.0F Then
                x /= w
                y /= w
                z /= w
            End If
            Return New Vector3(x, y, z)
        End Function
    End Structure

End Namespace
