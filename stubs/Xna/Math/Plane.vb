' Part of the stand-in for the XNA Framework 3.1 (which does not run here): Microsoft.Xna.Framework.Plane.
Namespace Microsoft.Xna.Framework

    ''' <summary>The points p with Dot(Normal, p) + D = 0.</summary>
    Public Structure Plane

        Public Normal As Vector3
        Public D As Single

        Public Sub New(normal As Vector3, d As Single)
            Me.Normal = normal
            Me.D = d
        End Sub

        ''' <summary>The plane through three points; the unit normal is Cross(point2 - point1, point3 - point1).</summary>
        Public Sub New(point1 As Vector3, point2 As Vector3, point3 As Vector3)
            Normal = Vector3.Normalize(Vector3.Cross(point2 - point1, point3 - point1))
            D = -Vector3.Dot(Normal, point1)
        End Sub

        ''' <summary>Signed distance of point (in units of the normal's length).</summary>
        Friend Function DotCoordinate(point As Vector3) As Single
            Return Normal.X * point.X + Normal.Y * point.Y + Normal.Z * point.Z + D
        End Function

    End Structure

End Namespace
