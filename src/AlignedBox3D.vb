Imports System.Runtime.CompilerServices
Imports Microsoft.Xna.Framework

''' <summary>
''' The <see cref="OrientedBox"/> class stores a rectangular box defined by a minimum and maximum corner in its own space,
''' together with a transformation that places it in the world, and performs collision detection against points, rays and
''' other boxes.
''' </summary>
Public NotInheritable Class OrientedBox

#Region "Properties"

#Region "Fields"

    ''' <summary>
    ''' The bounding box holding the minimum and maximum corners of the box before transformation.
    ''' </summary>
    Protected LocalBounds As BoundingBox

    ''' <summary>
    ''' The axis-aligned <see cref="BoundingBox"/> spanned by the transformed minimum and maximum corners.
    ''' </summary>
    Protected WorldBounds As BoundingBox

    ''' <summary>
    ''' The central point of the box, halfway between its minimum and maximum corners.
    ''' </summary>
    Protected Center As Vector3

    ''' <summary>
    ''' The half length of the three perpendicular sides of the box, as measured from the center to the respective side.
    ''' </summary>
    Protected HalfExtents As Vector3

    ''' <summary>
    ''' The <see cref="Matrix"/> representing the rotation, translation and scale of this box.
    ''' </summary>
    Protected Transform As Matrix = Matrix.Identity

    ''' <summary>
    ''' The set of points representing the corners of another box during intersection tests.
    ''' Rather than construct a whole new array every time, we simply reuse this one.
    ''' </summary>
    Private Corners(7) As Vector3

#End Region

#Region "Events"

    Public Delegate Sub OrientedBoxChangedHandler(ByVal sender As OrientedBox)
    ''' <summary>
    ''' This is Nothing while no handler is registered.
    ''' </summary>
    Private ChangedHandlers As OrientedBoxChangedHandler

#End Region

#End Region

#Region "Functions"

    ''' <summary>
    ''' Parameterless constructor, not to be called from other code.
    ''' </summary>
    Private Sub New()
    End Sub

    ''' <summary>
    ''' Constructs a new <see cref="OrientedBox"/> defined by opposite points.
    ''' </summary>
    ''' <param name="pointA">The first <see cref="Vector3"/> containing the position of a corner of the shape.</param>
    ''' <param name="pointB">The opposite <see cref="Vector3"/> containing the position of a corner of the shape.</param>
    Public Sub New(ByVal pointA As Vector3, ByVal pointB As Vector3)
        ' pointA is stored as Min and pointB as Max, so pointA should be the lesser corner on
        ' every axis.
        LocalBounds = New BoundingBox(pointA, pointB)
        UpdateBounds()
    End Sub

    ''' <summary>
    ''' Creates an <see cref="OrientedBox"/> from an axis-aligned <see cref="BoundingBox"/>.
    ''' </summary>
    ''' <param name="box">The <see cref="BoundingBox"/> to be converted.</param>
    Public Sub New(ByVal box As BoundingBox)
        LocalBounds = New BoundingBox(box.Min, box.Max)
        UpdateBounds()
    End Sub

    ''' <summary>
    ''' Adds a delegate that will be invoked whenever <see cref="UpdateBounds"/> is called.
    ''' </summary>
    ''' <param name="handler">The delegate to add to this structure.</param>
    <MethodImpl(MethodImplOptions.Synchronized)>
    Public Sub AddChangedHandler(ByVal handler As OrientedBoxChangedHandler)
        ' Combine returns a new delegate and the field is replaced. Combining with Nothing yields
        ' the handler itself.
        ChangedHandlers = DirectCast([Delegate].Combine(ChangedHandlers, handler), OrientedBoxChangedHandler)
    End Sub

    ''' <summary>
    ''' Removes a delegate added with <see cref="AddChangedHandler"/>.
    ''' </summary>
    ''' <param name="handler">The delegate to remove from this structure.</param>
    <MethodImpl(MethodImplOptions.Synchronized)>
    Public Sub RemoveChangedHandler(ByVal handler As OrientedBoxChangedHandler)
        ' Removing a handler that was never added leaves the list unchanged. Removing the last one
        ' yields Nothing, which UpdateBounds checks for.
        ChangedHandlers = DirectCast([Delegate].Remove(ChangedHandlers, handler), OrientedBoxChangedHandler)
    End Sub

    ''' <summary>
    ''' Clones this <see cref="OrientedBox"/> as a new object.
    ''' </summary>
    Public Function Clone() As OrientedBox
        ' Only the bounds and the transform are copied; changed handlers are not carried over to
        ' the clone.
        Dim result As OrientedBox = New OrientedBox(LocalBounds.Min, LocalBounds.Max)
        result.SetTransform(Transform)
        Return result
    End Function

    ''' <summary>
    ''' Creates a <see cref="BoundingSphere"/> from the minimum and maximum corners of this <see cref="OrientedBox"/>.
    ''' </summary>
    Public Function GetBoundingSphere() As BoundingSphere
        ' The sphere is built from the local Min and Max and ignores Transform, so it lies in
        ' local space.
        Dim list As Vector3() = New Vector3() {GetMin(), GetMax()}
        Return BoundingSphere.CreateFromPoints(list)
    End Function

    ''' <summary>
    ''' Returns the minimum corner of this <see cref="OrientedBox"/> before transformation.
    ''' </summary>
    Public Function GetMin() As Vector3
        Return LocalBounds.Min
    End Function

    ''' <summary>
    ''' Sets the given <see cref="Vector3"/> as the minimum corner of this box.
    ''' </summary>
    ''' <param name="value">The new minimum.</param>
    Public Sub SetMin(ByVal value As Vector3)
        ' Callers keep Min <= Max on each axis; otherwise HalfExtents turns negative, and the
        ' separating axis test relies on those values.
        LocalBounds.Min = value
        UpdateBounds()
    End Sub

    ''' <summary>
    ''' Returns the maximum corner of this <see cref="OrientedBox"/> before transformation.
    ''' </summary>
    Public Function GetMax() As Vector3
        Return LocalBounds.Max
    End Function

    ''' <summary>
    ''' Sets the given <see cref="Vector3"/> as the maximum corner of this box.
    ''' </summary>
    ''' <param name="value">The new maximum.</param>
    Public Sub SetMax(ByVal value As Vector3)
        LocalBounds.Max = value
        UpdateBounds()
    End Sub

    ''' <summary>
    ''' Returns the center of this <see cref="OrientedBox"/>.
    ''' </summary>
    Public Function GetCenter() As Vector3
        Return Center
    End Function

    ''' <summary>
    ''' Returns the distance between the center and each of the sides of this box.
    ''' </summary>
    Public Function GetHalfExtents() As Vector3
        Return HalfExtents
    End Function

    ''' <summary>
    ''' Returns the <see cref="Matrix"/> holding the scale, rotation and translation of this box.
    ''' </summary>
    Public Function GetTransform() As Matrix
        Return Transform
    End Function

    ''' <summary>
    '''   Sets the transformation applied to this box and recalculates its bounds.
    ''' </summary>
    ''' <param name="value">Value to set.</param>
    Public Sub SetTransform(ByVal value As Matrix)
        Transform = value
        UpdateBounds()
    End Sub

    ''' <summary>
    ''' This is the lower corner of the axis-aligned WorldBounds, not a transformed corner of the
    ''' box.
    ''' </summary>
    Public Function GetWorldMin() As Vector3
        Return (WorldBounds.Min)
    End Function

    Public Function GetWorldMax() As Vector3
        Return (WorldBounds.Max)
    End Function

    ''' <summary>
    '''   Gets the boundary box of this box before transformation.
    ''' </summary>
    Public Function GetLocalBox() As BoundingBox
        Return LocalBounds
    End Function

    ''' <summary>
    '''   Gets the boundary box of this box after transformation. 
    ''' </summary>
    Public Function GetWorldBox() As BoundingBox
        Return WorldBounds
    End Function

    ''' <summary>
    '''   Checks whether or not the specified <see cref="Vector3"/> is contained within this 
    '''   <see cref="OrientedBox"/>.
    ''' </summary>
    ''' <param name="point">The <see cref="Vector3"/> in question.</param>
    ''' <param name="space">A Matrix that transforms the point's space.</param>
    ''' <returns>
    '''   <c>True</c> if <paramref name="point"/> is contained within this instance; <c>false</c> otherwise.
    ''' </returns>
    Public Function ContainsPoint(ByVal point As Vector3, ByVal space As Matrix) As Boolean
        ' The point goes through space, then through the inverse of Transform, into this box's
        ' local space. Pass Matrix.Identity for a point already in world coordinates.
        Dim inverse As Matrix = space * Matrix.Invert(Transform)
        Dim transformedPoint As Vector3 = Vector3.Transform(point, inverse)
        ' Anything other than Disjoint is accepted, so a point lying on a face counts as
        ' contained.
        Return Not (LocalBounds.Contains(transformedPoint) = ContainmentType.Disjoint)
    End Function

    ''' <summary>
    '''   Determines whether the specified <see cref="Ray"/> intersects with this instance.
    ''' </summary>
    ''' <param name="pickRay">The Ray in question.</param>
    ''' <param name="space">A Matrix that transforms the ray's space.</param>
    ''' <returns>
    '''   The distance to the intersection, or <c>Nothing</c> if there is none.
    ''' </returns>
    Public Function IntersectsRay(ByVal pickRay As Ray, ByVal space As Matrix) As Single?
        ' Transform the Ray into this box's space
        Dim inverse As Matrix = space * Matrix.Invert(Transform)
        ' TransformNormal leaves translation out of the direction. The direction is not
        ' renormalized, so with a scaled Transform the returned distance is measured along the
        ' local-space direction.
        Dim transformedRay As Ray = New Ray(Vector3.Transform(pickRay.Position, inverse), _
                                            Vector3.TransformNormal(pickRay.Direction, inverse))

        ' This returns Nothing when the ray misses.
        Return LocalBounds.Intersects(transformedRay)
    End Function

    ''' <summary>
    ''' Determines whether this instance intersects with the other.
    ''' </summary>
    ''' <param name="other">Other instance to test intersection on.</param>
    ''' <returns>
    '''   <c>true</c> if this instance intersects the other; otherwise, <c>false</c>.
    ''' </returns>
    ''' <remarks>
    ''' The transforms are decomposed to find their scale. If neither box is scaled, a single separating axis test is done.
    ''' If only one box is scaled, or a transform cannot be decomposed, the test is done from both boxes.
    ''' If both boxes are scaled, an exception is thrown.
    ''' </remarks>
    Public Function IntersectsOrientedBox(ByVal other As OrientedBox) As Boolean
        Dim scale1 As Vector3
        Dim rotation1 As Quaternion
        Dim translation1 As Vector3

        ' Decompose fails for matrices that are not a plain scale, rotation and translation. Those
        ' cases fall back to testing from both sides.
        If Not Transform.Decompose(scale1, rotation1, translation1) Then
            Return IntersectsBothWays(other)
        End If

        Dim scale2 As Vector3
        Dim rotation2 As Quaternion
        Dim translation2 As Vector3

        If Not other.Transform.Decompose(scale2, rotation2, translation2) Then
            Return IntersectsBothWays(other)
        End If

        'If neither box is scaled, one test is enough.
        If IsUnitScale(scale1) AndAlso IsUnitScale(scale2) Then
            ' Without scale, xform is rigid, and the rotation part r keeps the half extents at
            ' their true lengths in this box's space.
            Return SeparatingAxisTest(other)
        ElseIf Not IsUnitScale(scale1) AndAlso IsUnitScale(scale2) Then
            Return IntersectsBothWays(other)
        ElseIf Not IsUnitScale(scale2) AndAlso IsUnitScale(scale1) Then
            Return IntersectsBothWays(other)
        End If

        'Both boxes are scaled.
        Throw New Exception("Cannot determine intersection when both objects have scaling applied to them.")

    End Function

    ''' <summary>
    ''' Returns whether a decomposed scale equals one on every axis, allowing for rounding.
    ''' </summary>
    Private Shared Function IsUnitScale(ByVal scale As Vector3) As Boolean
        Return Vector3.DistanceSquared(scale, Vector3.One) < 0.000001F
    End Function

    ''' <summary>
    ''' Runs the separating axis test from this box and, if that fails, from the other box.
    ''' </summary>
    ''' <param name="other">Other instance to test intersection on.</param>
    Public Function IntersectsBothWays(ByVal other As OrientedBox) As Boolean
        ' This returns True as soon as either direction finds no separating axis.
        If SeparatingAxisTest(other) Then
            Return True
        End If
        Return other.SeparatingAxisTest(Me)
    End Function

    ''' <summary>
    ''' Determines whether this instance intersects with the specified other using the separating axis test.
    ''' </summary>
    ''' <param name="other">Other instance to test intersection on.</param>
    ''' <returns>
    '''   <c>true</c> if no separating axis was found; otherwise, <c>false</c>.
    ''' </returns>
    Public Function SeparatingAxisTest(ByVal other As OrientedBox) As Boolean
        ' Create a matrix that transforms between the two transforms
        Dim xform As Matrix = other.GetTransform() * Matrix.Invert(Transform)
        ' Transform the center of the other box into this one's space
        Dim otherCenter As Vector3 = Vector3.Transform(other.GetCenter(), xform)

        Dim otherExtent As Vector3 = other.GetHalfExtents()

        ' Compute the difference of the centers
        Dim t As Vector3 = otherCenter - Center

        ' Compute the rotational terms and their absolute values.
        Dim r As Matrix3x3 = New Matrix3x3(xform)

        Dim absR As Matrix3x3 = GeometryHelper.AbsoluteElements(r)

        ' Test the three major axes of this box.
        Dim ra, rb As Single
        ' The boxes are separated on an axis when the distance between the centers along it
        ' exceeds the sum of the projected half extents. For example, HalfExtents.X = 1, an other
        ' extent of (1,1,1) and r = identity give rb = 2, so t.X = 2.5 is separated.
        ra = Math.Abs(t.X)
        rb = HalfExtents.X + Vector3.Dot(otherExtent, absR.GetColumn(0))
        ' The comparison is strict, so boxes that exactly touch (ra = rb) count as intersecting.
        If ra > rb Then
            Return False
        End If

        ra = Math.Abs(t.Y)
        rb = HalfExtents.Y + Vector3.Dot(otherExtent, absR.GetColumn(1))
        If ra > rb Then
            Return False
        End If

        ra = Math.Abs(t.Z)
        rb = HalfExtents.Z + Vector3.Dot(otherExtent, absR.GetColumn(2))
        If ra > rb Then
            Return False
        End If

        ' Test the three axes of the other box.
        ra = Math.Abs(Vector3.Dot(r.GetRow(0), t))
        rb = Vector3.Dot(HalfExtents, absR.GetRow(0)) + otherExtent.X
        If ra > rb Then
            Return False
        End If

        ra = Math.Abs(Vector3.Dot(r.GetRow(1), t))
        rb = Vector3.Dot(HalfExtents, absR.GetRow(1)) + otherExtent.Y
        If ra > rb Then
            Return False
        End If

        ra = Math.Abs(Vector3.Dot(r.GetRow(2), t))
        rb = Vector3.Dot(HalfExtents, absR.GetRow(2)) + otherExtent.Z
        If ra > rb Then
            Return False
        End If

        ' Test the remaining 9 separation axes.
        ra = Math.Abs(t.Z * r.GetElement(0, 1) - t.Y * r.GetElement(0, 2))
        rb = (HalfExtents.Y * absR.GetElement(0, 2) + HalfExtents.Z * absR.GetElement(0, 1)) + _
             (otherExtent.Y * absR.GetElement(2, 0) + otherExtent.Z * absR.GetElement(1, 0))
        If ra > rb Then
            Return False
        End If

        ra = Math.Abs(t.Z * r.GetElement(1, 1) - t.Y * r.GetElement(1, 2))
        rb = (HalfExtents.Y * absR.GetElement(1, 2) + HalfExtents.Z * absR.GetElement(1, 1)) + _
             (otherExtent.X * absR.GetElement(2, 0) + otherExtent.Z * absR.GetElement(0, 0))
        If ra > rb Then
            Return False
        End If

        ra = Math.Abs(t.Z * r.GetElement(2, 1) - t.Y * r.GetElement(2, 2))
        rb = (HalfExtents.Y * absR.GetElement(2, 2) + HalfExtents.Z * absR.GetElement(2, 1)) + _
             (otherExtent.X * absR.GetElement(1, 0) + otherExtent.Y * absR.GetElement(0, 0))
        If ra > rb Then
            Return False
        End If

        ra = Math.Abs(t.X * r.GetElement(0, 2) - t.Z * r.GetElement(0, 0))
        rb = (HalfExtents.X * absR.GetElement(0, 2) + HalfExtents.Z * absR.GetElement(0, 0)) + _
             (otherExtent.Y * absR.GetElement(2, 1) + otherExtent.Z * absR.GetElement(1, 1))
        If ra > rb Then
            Return False
        End If

        ra = Math.Abs(t.X * r.GetElement(1, 2) - t.Z * r.GetElement(1, 0))
        rb = (HalfExtents.X * absR.GetElement(1, 2) + HalfExtents.Z * absR.GetElement(1, 0)) + _
             (otherExtent.X * absR.GetElement(2, 1) + otherExtent.Z * absR.GetElement(0, 1))
        If ra > rb Then
            Return False
        End If

        ra = Math.Abs(t.X * r.GetElement(2, 2) - t.Z * r.GetElement(2, 0))
        rb = (HalfExtents.X * absR.GetElement(2, 2) + HalfExtents.Z * absR.GetElement(2, 0)) + _
             (otherExtent.X * absR.GetElement(1, 1) + otherExtent.Y * absR.GetElement(0, 1))
        If ra > rb Then
            Return False
        End If

        ra = Math.Abs(t.Y * r.GetElement(0, 0) - t.X * r.GetElement(0, 1))
        rb = (HalfExtents.X * absR.GetElement(0, 1) + HalfExtents.Y * absR.GetElement(0, 0)) + _
             (otherExtent.Y * absR.GetElement(2, 2) + otherExtent.Z * absR.GetElement(1, 2))
        If ra > rb Then
            Return False
        End If

        ra = Math.Abs(t.Y * r.GetElement(1, 0) - t.X * r.GetElement(1, 1))
        rb = (HalfExtents.X * absR.GetElement(1, 1) + HalfExtents.Y * absR.GetElement(1, 0)) + _
             (otherExtent.X * absR.GetElement(2, 2) + otherExtent.Z * absR.GetElement(0, 2))
        If ra > rb Then
            Return False
        End If

        ra = Math.Abs(t.Y * r.GetElement(2, 0) - t.X * r.GetElement(2, 1))
        rb = (HalfExtents.X * absR.GetElement(2, 1) + HalfExtents.Y * absR.GetElement(2, 0)) + _
             (otherExtent.X * absR.GetElement(1, 2) + otherExtent.Y * absR.GetElement(0, 2))
        If ra > rb Then
            Return False
        End If

        ' None of the 15 axes separates the boxes, so they overlap.
        Return True

    End Function

    ''' <summary>
    ''' Determines whether the segment intersects with the given box.
    ''' </summary>
    ''' <param name="box">The box to test against.</param>
    ''' <param name="segmentStart">Starting point of the segment.</param>
    ''' <param name="segmentEnd">End point of the segment.</param>
    ''' <param name="startsInside">Reports whether the intersection lies before the start or after the end of the segment.</param>
    ''' <returns>
    '''   <c>true</c> if the segment intersects the box; otherwise, <c>false</c>.
    ''' </returns>
    Private Function SegmentIntersects(ByVal box As BoundingBox, ByVal segmentStart As Vector3, ByVal segmentEnd As Vector3, _
                                       <System.Runtime.InteropServices.Out()> ByRef startsInside As Boolean) As Boolean

        'Setup
        startsInside = False

        'Direction
        Dim dir As Vector3 = segmentEnd - segmentStart

        'Squared length
        Dim length As Single = dir.LengthSquared()

        'Scale the direction so the segment end lies at the squared length along the ray
        dir.X = dir.X / length
        ' Dividing by the squared length gives dir = d / |d|², so the segment end lies at ray
        ' parameter |d|². For example, a segment of length 2 gives |d|² = 4, a direction of length
        ' 0.5, and an end at t = 4. A zero-length segment divides 0 by 0 and gives a NaN
        ' direction.
        dir.Y = dir.Y / length
        dir.Z = dir.Z / length

        'Create Ray
        Dim ray1 As Ray = New Ray(segmentStart, dir)

        Dim nullage As Single? = ray1.Intersects(box)

        'If the intersection is null, there is no intersection. 
        If Not nullage.HasValue Then
            Return False
        End If

        'The intersection lies before the segment start.
        If nullage < 0.0F Then
            startsInside = True
            Return False
        End If

        'The intersection lies after the segment end.
        If nullage > Vector3.DistanceSquared(segmentStart, segmentEnd) Then
            startsInside = True
            Return False
        End If

        'Else, there is an intersection. 
        Return True

    End Function

    ''' <summary>
    '''   Tests the transformed bounds first and, if they intersect, the edges and corners of both boxes.
    ''' </summary>
    ''' <param name="other">The box to test against.</param>
    ''' <returns><c>true</c> if they are intersecting; otherwise, <c>false</c>.</returns>
    Public Function IntersectsBounds(ByVal other As OrientedBox) As Boolean
        Dim intersects As Boolean
        ' If the world bounds do not overlap, the costlier corner tests are skipped.
        WorldBounds.Intersects(other.WorldBounds, intersects)
        'Return false if no intersections. 
        If Not intersects Then Return False

        Return CornersIntersect(other, True)
    End Function

    ''' <summary>
    ''' Tests the segments between the corners of the other box against this box.
    ''' </summary>
    ''' <param name="other">The other box.</param>
    ''' <param name="tryAgain">Whether to repeat the test from the other box.</param>
    Private Function CornersIntersect(ByVal other As OrientedBox, ByVal tryAgain As Boolean) As Boolean
        ' The other box's corners are brought into this box's local space, where LocalBounds is
        ' axis-aligned and can be tested directly.
        Dim xfrom As Matrix = other.GetTransform() * Matrix.Invert(Transform)
        ' Corners is an instance field reused by every call. The second pass runs on the other
        ' box, so it fills that box's array, not this one.
        Corners(0) = Vector3.Transform(New Vector3(other.LocalBounds.Min.X, other.LocalBounds.Min.Y, other.LocalBounds.Max.Z), xfrom)
        Corners(1) = Vector3.Transform(New Vector3(other.LocalBounds.Max.X, other.LocalBounds.Min.Y, other.LocalBounds.Max.Z), xfrom)
        Corners(2) = Vector3.Transform(New Vector3(other.LocalBounds.Max.X, other.LocalBounds.Max.Y, other.LocalBounds.Max.Z), xfrom)
        Corners(3) = Vector3.Transform(New Vector3(other.LocalBounds.Min.X, other.LocalBounds.Max.Y, other.LocalBounds.Max.Z), xfrom)
        Corners(4) = Vector3.Transform(New Vector3(other.LocalBounds.Min.X, other.LocalBounds.Min.Y, other.LocalBounds.Min.Z), xfrom)
        Corners(5) = Vector3.Transform(New Vector3(other.LocalBounds.Max.X, other.LocalBounds.Min.Y, other.LocalBounds.Min.Z), xfrom)
        Corners(6) = Vector3.Transform(New Vector3(other.LocalBounds.Max.X, other.LocalBounds.Max.Y, other.LocalBounds.Min.Z), xfrom)
        Corners(7) = Vector3.Transform(New Vector3(other.LocalBounds.Min.X, other.LocalBounds.Max.Y, other.LocalBounds.Min.Z), xfrom)

        Dim startsInside As Boolean = False

        ' This tests all 28 corner pairs (8 * 7 / 2): the 12 edges, the face diagonals and the
        ' body diagonals.
        For index As Integer = 0 To Corners.Length - 1
            For j As Integer = index + 1 To Corners.Length - 1
                Dim val As Boolean
                If SegmentIntersects(LocalBounds, Corners(index), Corners(j), val) Then
                    Return True
                End If
                If val Then
                    startsInside = True
                End If
            Next j
        Next index

        ' The corner containment test runs only when at least one segment reported a hit outside
        ' its span.
        If startsInside Then
            For index As Integer = 0 To Corners.Length - 1
                If (LocalBounds.Contains(Corners(index)) <> ContainmentType.Disjoint) Then
                    Return True
                End If
            Next index
        End If

        ' tryAgain is False on the second pass, so the test runs from each side at most once and
        ' never bounces back.
        If tryAgain Then
            Return other.CornersIntersect(Me, False)
        End If
        Return False

    End Function

    ''' <summary>
    '''   Recalculates the center, the half extents and the transformed bounds of this box
    '''   and notifies the registered handlers.
    ''' </summary>
    Protected Sub UpdateBounds()

        'Cached as (Minimum + Maximum)/2
        Center = (LocalBounds.Min + LocalBounds.Max) * 0.5F

        'The box extends from the center on each side by half of its length. 
        HalfExtents = (LocalBounds.Max - LocalBounds.Min) * 0.5F

        'Transform the corners.
        Dim worldCorners As Vector3() = LocalBounds.GetCorners()
        Vector3.Transform(worldCorners, Transform, worldCorners)
        Dim newMax As Vector3 = worldCorners(0)
        Dim newMin As Vector3 = worldCorners(0)
        For Each corner As Vector3 In worldCorners
            newMax = Vector3.Max(newMax, corner)
            newMin = Vector3.Min(newMin, corner)
        Next

        ' Sort the transformed corners into the new minimum and maximum
        If newMax.X > newMin.X Then
            WorldBounds.Max.X = newMax.X
            WorldBounds.Min.X = newMin.X
        Else
            WorldBounds.Max.X = newMin.X
            WorldBounds.Min.X = newMax.X
        End If

        If newMax.Y > newMin.Y Then
            WorldBounds.Max.Y = newMax.Y
            WorldBounds.Min.Y = newMin.Y
        Else
            WorldBounds.Max.Y = newMin.Y
            WorldBounds.Min.Y = newMax.Y
        End If

        If newMax.Z > newMin.Z Then
            WorldBounds.Max.Z = newMax.Z
            WorldBounds.Min.Z = newMin.Z
        Else
            WorldBounds.Max.Z = newMin.Z
            WorldBounds.Min.Z = newMax.Z
        End If

        'Notify the items that depend on this box's movement.
        If ChangedHandlers IsNot Nothing Then
            ChangedHandlers.Invoke(Me)
        End If

    End Sub

#End Region

End Class
