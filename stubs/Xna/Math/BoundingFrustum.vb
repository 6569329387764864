' Part of the stand-in for the XNA Framework 3.1 (which does not run here): Microsoft.Xna.Framework.BoundingFrustum.
Namespace Microsoft.Xna.Framework

    ''' <summary>
    ''' The volume a view * projection matrix sees: points p whose clip coordinates c = (p, 1) * M satisfy
    ''' -c.W &lt;= c.X &lt;= c.W, -c.W &lt;= c.Y &lt;= c.W and 0 &lt;= c.Z &lt;= c.W. The six planes are taken from the
    ''' matrix's columns and kept with their normals pointing inwards.
    ''' </summary>
    Public Class BoundingFrustum

        Private ReadOnly _planes(5) As Plane
        Private ReadOnly _corners(7) As Vector3

        Public Sub New(value As Matrix)
            Dim m As Matrix = value
            Dim col1 As New Vector4(m.M11, m.M21, m.M31, m.M41)
            Dim col2 As New Vector4(m.M12, m.M22, m.M32, m.M42)
            Dim col3 As New Vector4(m.M13, m.M23, m.M33, m.M43)
            Dim col4 As New Vector4(m.M14, m.M24, m.M34, m.M44)
            _planes(0) = MakePlane(col3, 1, col4, 0)    ' near:   z >= 0
            _planes(1) = MakePlane(col4, 1, col3, -1)   ' far:    z <= w
            _planes(2) = MakePlane(col4, 1, col1, 1)    ' left:   x >= -w
            _planes(3) = MakePlane(col4, 1, col1, -1)   ' right:  x <= w
            _planes(4) = MakePlane(col4, 1, col2, 1)    ' bottom: y >= -w
            _planes(5) = MakePlane(col4, 1, col2, -1)   ' top:    y <= w
            Dim i As Integer = 0
            For Each depth As Integer In {0, 1}
                For Each side As Integer In {2, 3}
                    For Each vertical As Integer In {4, 5}
                        _corners(i) = Meet(_planes(depth), _planes(side), _planes(vertical))
                        i += 1
                    Next
                Next
            Next
        End Sub

        Public Function Contains(point As Vector3) As ContainmentType
            For Each p As Plane In _planes
                If p.DotCoordinate(point) < 0 Then Return ContainmentType.Disjoint
            Next
            Return ContainmentType.Contains
        End Function

        Public Function Contains(sphere As BoundingSphere) As ContainmentType
            Dim crossing As Boolean = False
            For Each p As Plane In _planes
                Dim distance As Single = p.DotCoordinate(sphere.Center)
                If distance < -sphere.Radius Then Return ContainmentType.Disjoint
                If distance < sphere.Radius Then crossing = True
            Next
            Return If(crossing, ContainmentType.Intersects, ContainmentType.Contains)
        End Function

        Public Function Contains(box As BoundingBox) As ContainmentType
            Dim crossing As Boolean = False
            For Each p As Plane In _planes
                ' The box corner furthest along the inward normal, and the one furthest against it.
                Dim inner As New Vector3(If(p.Normal.X >= 0, box.Max.X, box.Min.X), If(p.Normal.Y >= 0, box.Max.Y, box.Min.Y),
                                         If(p.Normal.Z >= 0, box.Max.Z, box.Min.Z))
                Dim outer As New Vector3(If(p.Normal.X >= 0, box.Min.X, box.Max.X), If(p.Normal.Y >= 0, box.Min.Y, box.Max.Y),
                                         If(p.Normal.Z >= 0, box.Min.Z, box.Max.Z))
                If p.DotCoordinate(inner) < 0 Then Return ContainmentType.Disjoint
                If p.DotCoordinate(outer) < 0 Then crossing = True
            Next
            If crossing AndAlso CornersOutside(box) Then Return ContainmentType.Disjoint
            Return If(crossing, ContainmentType.Intersects, ContainmentType.Contains)
        End Function

        Public Function Intersects(box As BoundingBox) As Boolean
            Return Contains(box) <> ContainmentType.Disjoint
        End Function

        Public Function Intersects(sphere As BoundingSphere) As Boolean
            Return Contains(sphere) <> ContainmentType.Disjoint
        End Function

        ''' <summary>True when all eight frustum corners lie beyond one face of the box (a separating axis the planes miss).</summary>
        Private Function CornersOutside(box As BoundingBox) As Boolean
            Dim lo As Vector3 = _corners(0), hi As Vector3 = _corners(0)
            For Each c As Vector3 In _corners
                lo = New Vector3(System.Math.Min(lo.X, c.X), System.Math.Min(lo.Y, c.Y), System.Math.Min(lo.Z, c.Z))
                hi = New Vector3(System.Math.Max(hi.X, c.X), System.Math.Max(hi.Y, c.Y), System.Math.Max(hi.Z, c.Z))
            Next
            ' NaN corners (a degenerate matrix) compare False everywhere and so never rule a box out.
            Return hi.X < box.Min.X OrElse lo.X > box.Max.X OrElse hi.Y < box.Min.Y OrElse lo.Y > box.Max.Y OrElse
                   hi.Z < box.Min.Z OrElse lo.Z > box.Max.Z
        End Function

        ''' <summary>The plane a*u + sign*v (as 4-vectors), scaled to a unit normal.</summary>
        Private Shared Function MakePlane(u As Vector4, a As Single, v As Vector4, sign As Single) As Plane
            Dim n As New Vector3(a * u.X + sign * v.X, a * u.Y + sign * v.Y, a * u.Z + sign * v.Z)
            Dim d As Single = a * u.W + sign * v.W
            Dim len As Single = n.Length()
            If len > 0 Then
                n = n / len
                d /= len
            End If
            Return New Plane(n, d)
        End Function

        ''' <summary>The point shared by three planes.</summary>
        Private Shared Function Meet(p1 As Plane, p2 As Plane, p3 As Plane) As Vector3
            Dim c23 As Vector3 = Vector3.Cross(p2.Normal, p3.Normal)
            Dim c31 As Vector3 = Vector3.Cross(p3.Normal, p1.Normal)
            Dim c12 As Vector3 = Vector3.Cross(p1.Normal, p2.Normal)
            Dim det As Single = Vector3.Dot(p1.Normal, c23)
            Return (c23 * -p1.D + c31 * -p2.D + c12 * -p3.D) / det
        End Function

    End Class

End Namespace
