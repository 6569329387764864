Imports Microsoft.Xna.Framework
Imports Xunit

''' <summary>
''' The collision primitives that picking and collisions rest on: Triangle, BoundSphereVolume and OrientedBox.
''' </summary>
Public Class GeometryTests

    ''' <summary>
    ''' A right triangle in the z = 0 plane with legs of length 1 along X and Y, counter-clockwise
    ''' when seen from +Z.
    ''' </summary>
    Private Shared ReadOnly Corner As New Vector3(0, 0, 0)
    Private Shared ReadOnly AlongX As New Vector3(1, 0, 0)
    Private Shared ReadOnly AlongY As New Vector3(0, 1, 0)

    <Fact>
    Public Sub TriangleNormalFacesAwayFromCounterClockwiseWinding()
        ' GetPlane builds the plane from the vertices in the order 3, 2, 1.
        Dim tri As New Triangle(Corner, AlongX, AlongY)
        ' Taken as AlongY, AlongX, Corner, the edges (1, -1, 0) and (0, -1, 0) cross to (0, 0,
        ' -1).
        Assert.Equal(New Vector3(0, 0, -1), tri.GetNormal())
    End Sub

    <Fact>
    Public Sub TriangleRayHitsInsideAndMissesOutside()
        Dim tri As New Triangle(Corner, AlongX, AlongY)
        Dim hit As Single? = Nothing
        tri.IntersectRay(New Ray(New Vector3(0.25F, 0.25F, 5), New Vector3(0, 0, -1)), hit)
        ' The ray starts 5 above the triangle's interior and heads straight down, so it meets the
        ' plane after 5 units.
        Assert.Equal(5.0F, hit.Value, 4)

        ' The results start at 1, so the asserts show that IntersectRay sets them to Nothing on a
        ' miss rather than leaving them.
        Dim miss As Single? = 1.0F
        tri.IntersectRay(New Ray(New Vector3(2, 2, 5), New Vector3(0, 0, -1)), miss)
        Assert.False(miss.HasValue)

        Dim behind As Single? = 1.0F
        tri.IntersectRay(New Ray(New Vector3(0.25F, 0.25F, 5), New Vector3(0, 0, 1)), behind)
        Assert.False(behind.HasValue)
    End Sub

    <Fact>
    Public Sub TriangleRayDistanceCullsTheBackFace()
        Dim tri As New Triangle(Corner, AlongX, AlongY)
        Dim fromBelow As New Ray(New Vector3(0.25F, 0.25F, -5), New Vector3(0, 0, 1))
        ' With culling on, only the ray from z = +5 heading down gets a distance; the ray from z =
        ' -5 heading up gets one only with culling off.
        Assert.False(tri.RayDistance(fromBelow, True).HasValue)
        Assert.Equal(5.0F, tri.RayDistance(fromBelow, False).Value, 4)
        Assert.Equal(5.0F, tri.RayDistance(New Ray(New Vector3(0.25F, 0.25F, 5), New Vector3(0, 0, -1)), True).Value, 4)
    End Sub

    <Fact>
    Public Sub TrianglePointProbeHitsOnlyOnTheNormalSide()
        Dim above As Vector3 = New Vector3(0.25F, 0.25F, 3)
        Dim below As Vector3 = New Vector3(0.25F, 0.25F, -3)
        Dim a As Vector3 = Corner, b As Vector3 = AlongX, c As Vector3 = AlongY
        Dim result As Single? = Nothing
        Dim foot As Vector3? = Nothing
        Triangle.IntersectPointTriangleDetailed(above, a, b, c, result, foot)
        Assert.Equal(3.0F, result.Value, 4)
        Assert.Equal(0.0F, foot.Value.Z, 4)

        ' result still holds 3 from the probe above, so its coming back empty shows the probe
        ' clears it for the point at z = -3.
        Triangle.IntersectPointTriangle(below, a, b, c, result)
        Assert.False(result.HasValue)
    End Sub

    <Fact>
    Public Sub SphereFromPointsSpansThem()
        ' Two points 4 apart give their midpoint as the centre and half the gap, 2, as the radius.
        Dim sphere As BoundSphereVolume = BoundSphereVolume.FromPoints(New Vector3(0, 0, 0), New Vector3(4, 0, 0))
        Assert.Equal(New Vector3(2, 0, 0), sphere.GetWorldCenter())
        Assert.Equal(2.0F, sphere.GetWorldRadius(), 4)
    End Sub

    <Fact>
    Public Sub SpheresOverlapWhenTouchingAndNotBeyond()
        Dim a As BoundSphereVolume = BoundSphereVolume.FromSphere(New BoundingSphere(Vector3.Zero, 3))
        Dim touching As BoundSphereVolume = BoundSphereVolume.FromSphere(New BoundingSphere(New Vector3(7, 0, 0), 4))
        Dim apart As BoundSphereVolume = BoundSphereVolume.FromSphere(New BoundingSphere(New Vector3(7.01F, 0, 0), 4))
        ' Radii 3 and 4 sum to 7: centres exactly 7 apart count as overlapping, while 7.01 apart
        ' do not.
        Assert.True(a.Overlaps(touching))
        Assert.False(a.Overlaps(apart))
    End Sub

    <Fact>
    Public Sub RotatedBoxWorldBoundsHoldEveryCorner()
        Dim box As New OrientedBox(New Vector3(-1, -1, -1), New Vector3(1, 1, 1))
        ' A 45 degree turn about Y carries the corners (±1, y, ±1) out to √2 on Z, so the world
        ' bounds must grow to hold them.
        box.SetTransform(Matrix.CreateRotationY(CSng(Math.PI / 4)))
        Dim reach As Single = CSng(Math.Sqrt(2))
        Assert.Equal(reach, box.GetWorldMax().Z, 4)
        Assert.Equal(-reach, box.GetWorldMin().Z, 4)
    End Sub

    <Fact>
    Public Sub SphereTransformMovesTheCenterAndKeepsTheRadius()
        Dim sphere As BoundSphereVolume = BoundSphereVolume.FromSphere(New BoundingSphere(New Vector3(1, 0, 0), 2))
        sphere.SetTransform(Matrix.CreateTranslation(0, 3, 0))
        Assert.Equal(New Vector3(1, 3, 0), sphere.GetWorldCenter())
        ' A rigid transform keeps the radius.
        Assert.Equal(2.0F, sphere.GetWorldRadius(), 4)
        Assert.Equal(2.0F, sphere.GetRadius())

        ' Going back to Identity restores the original centre, so SetTransform replaces the
        ' previous transform rather than adding to it.
        sphere.SetTransform(Matrix.Identity)
        Assert.Equal(New Vector3(1, 0, 0), sphere.GetWorldCenter())
        Assert.Equal(2.0F, sphere.GetWorldRadius())
    End Sub

    <Fact>
    Public Sub SphereRayDistanceIsToTheNearSurface()
        Dim sphere As BoundSphereVolume = BoundSphereVolume.FromSphere(New BoundingSphere(New Vector3(0, 0, -10), 2))
        ' The centre lies 10 along the ray and the radius is 2, so the near surface is at 10 - 2 =
        ' 8; a ray along Y passes wide and misses.
        Assert.Equal(8.0F, sphere.IntersectsRay(New Ray(Vector3.Zero, New Vector3(0, 0, -1))).Value, 4)
        Assert.False(sphere.IntersectsRay(New Ray(Vector3.Zero, New Vector3(0, 1, 0))).HasValue)
    End Sub

End Class
