' Part of the stand-in for the XNA Framework 3.1 (which does not run here): Microsoft.Xna.Framework.BoundingSphere.
Namespace Microsoft.Xna.Framework

    ''' <summary>A sphere of Radius around Center (surface included).</summary>
    Public Structure BoundingSphere

        Public Center As Vector3
        Public Radius As Single

        Public Sub New(center As Vector3, radius As Single)
            Me.Center = center
            Me.Radius = radius
        End Sub

        ''' <summary>The smallest sphere holding the box: centred on it, through its corners.</summary>
        Public Shared Function CreateFromBoundingBox(box As BoundingBox) As BoundingSphere
            Dim center As Vector3 = Vector3.Lerp(box.Min, box.Max, 0.5F)
            Return New BoundingSphere(center, Vector3.Distance(center, box.Max))
        End Function

        ''' <summary>
        ''' A sphere holding all points (not always the smallest): starts from the widest of the three axis-extreme pairs,
        ''' then grows just enough for each point that lies outside.
        ''' </summary>
        Public Shared Function CreateFromPoints(points As System.Collections.Generic.IEnumerable(Of Vector3)) As BoundingSphere
            If points Is Nothing Then Throw New System.ArgumentNullException(NameOf(points))
            Dim list As New System.Collections.Generic.List(Of Vector3)(points)
            If list.Count = 0 Then Throw New System.ArgumentException("No points were given.", NameOf(points))
            Dim minX, maxX, minY, maxY, minZ, maxZ As Vector3
            minX = list(0) : maxX = list(0) : minY = list(0) : maxY = list(0) : minZ = list(0) : maxZ = list(0)
            For Each p As Vector3 In list
                If p.X < minX.X Then minX = p
                If p.X > maxX.X Then maxX = p
                If p.Y < minY.Y Then minY = p
                If p.Y > maxY.Y Then maxY = p
                If p.Z < minZ.Z Then minZ = p
                If p.Z > maxZ.Z Then maxZ = p
            Next
            Dim a As Vector3 = minX, b As Vector3 = maxX
            If Vector3.DistanceSquared(minY, maxY) > Vector3.DistanceSquared(a, b) Then a = minY : b = maxY
            If Vector3.DistanceSquared(minZ, maxZ) > Vector3.DistanceSquared(a, b) Then a = minZ : b = maxZ
            Dim center As Vector3 = Vector3.Lerp(a, b, 0.5F)
            Dim radius As Double = Vector3.Distance(a, b) / 2.0
            For Each p As Vector3 In list
                Dim d As Double = Vector3.Distance(p, center)
                If d > radius Then
                    ' New sphere: from the far side of the old one to p.
                    Dim newRadius As Double = (radius + d) / 2
                    center = center + (p - center) * CSng((newRadius - radius) / d)
                    radius = newRadius
                End If
            Next
            ' Float rounding may leave a point a hair outside; widen until Contains holds for every point.
            Dim r As Single = CSng(radius)
            For Each p As Vector3 In list
                While Vector3.DistanceSquared(p, center) > r * r
                    r += r * 0.0000002F + Single.Epsilon
                End While
            Next
            Return New BoundingSphere(center, r)
        End Function

        Public Function Contains(point As Vector3) As ContainmentType
            If Vector3.DistanceSquared(point, Center) <= Radius * Radius Then Return ContainmentType.Contains
            Return ContainmentType.Disjoint
        End Function

        Public Function Intersects(box As BoundingBox) As Boolean
            Dim closest As New Vector3(System.Math.Max(box.Min.X, System.Math.Min(Center.X, box.Max.X)),
                                       System.Math.Max(box.Min.Y, System.Math.Min(Center.Y, box.Max.Y)),
                                       System.Math.Max(box.Min.Z, System.Math.Min(Center.Z, box.Max.Z)))
            Return Vector3.DistanceSquared(closest, Center) <= Radius * Radius
        End Function

        Public Sub Intersects(ByRef box As BoundingBox, ByRef result As Boolean)
            result = Intersects(box)
        End Sub

        ''' <summary>Distance along the ray to where it enters the sphere (0 when it starts inside); Nothing on a miss.</summary>
        Public Function Intersects(ray As Ray) As Single?
            Dim m As Vector3 = ray.Position - Center
            Dim c As Double = CDbl(Vector3.Dot(m, m)) - CDbl(Radius) * Radius
            If c <= 0 Then Return 0.0F
            Dim a As Double = Vector3.Dot(ray.Direction, ray.Direction)
            Dim halfB As Double = Vector3.Dot(m, ray.Direction)
            If a = 0 OrElse halfB >= 0 Then Return Nothing ' outside and not heading towards the sphere
            Dim discriminant As Double = halfB * halfB - a * c
            If discriminant < 0 Then Return Nothing
            Return CSng((-halfB - System.Math.Sqrt(discriminant)) / a)
        End Function

        Public Sub Intersects(ByRef ray As Ray, ByRef result As Single?)
            result = Intersects(ray)
        End Sub

        Public Overrides Function Equals(obj As Object) As Boolean
            If Not TypeOf obj Is BoundingSphere Then Return False
            Dim other As BoundingSphere = DirectCast(obj, BoundingSphere)
            Return Center = other.Center AndAlso Radius = other.Radius
        End Function

        Public Overrides Function GetHashCode() As Integer
            Return Center.GetHashCode() Xor (Radius.GetHashCode() << 3)
        End Function

    End Structure

End Namespace
