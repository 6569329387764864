Imports Microsoft.Xna.Framework

''' <summary>
''' Bounding sphere that keeps an untransformed sphere, a transformation matrix
''' and the transformed sphere that results from them.
''' </summary>
Friend Structure BoundSphereVolume
#Region "Fields"

    ''' <summary>
    ''' Private untransformed center and radius.
    ''' </summary>
    Private _sphere As BoundingSphere

    ''' <summary>
    ''' Private copy of the transformed sphere.
    ''' </summary>
    Private _transformedSphere As BoundingSphere

    ''' <summary>
    ''' Private transformation matrix.
    ''' </summary>
    Private _transform As Matrix

#End Region ' Fields

#Region "Public Methods"

    ''' <summary>
    ''' Constructor.
    ''' </summary>
    ''' <param name="center">position.</param>
    ''' <param name="radius">radius.</param>
    ''' <param name="transform">Transformation matrix.</param>
    Private Sub New(ByVal center As Vector3, ByVal radius As Single, ByVal transform As Matrix)
        ' As a structure, every copy has its own state, so setters on a returned copy leave the
        ' original unchanged. _sphere must be set before SetTransform, which derives the
        ' transformed sphere from it.
        _sphere = New BoundingSphere(center, radius)
        _transformedSphere = New BoundingSphere()
        _transform = Matrix.Identity

        ' Use the setter so the transformation is applied
        SetTransform(transform)
    End Sub

    ''' <summary>
    ''' Create a BoundSphereVolume out of a start and end point, taking the center between them and using the distance between as its radius
    ''' </summary>
    Public Shared Function FromPoints(start As Vector3, [end] As Vector3) As BoundSphereVolume
        Dim points(1) As Vector3
        points(0) = start
        points(1) = [end]
        Dim tmpSphere As BoundingSphere = BoundingSphere.CreateFromPoints(points)
        ' Uses an identity transform, so the world sphere equals the one XNA builds from the two
        ' points.
        Return New BoundSphereVolume(tmpSphere.Center, tmpSphere.Radius, Matrix.Identity)
    End Function

    ''' <summary>
    ''' Creates BoundSphereVolume out of XNA BoundingBox
    ''' </summary>
    ''' <param name="box">BoundingBox to create the BoundSphereVolume from.
    ''' </param>
    ''' <returns>BoundSphereVolume object.</returns>
    Public Shared Function FromBox(box As BoundingBox) As BoundSphereVolume
        Dim sphere As BoundingSphere = BoundingSphere.CreateFromBoundingBox(box)
        ' Encloses the box with an identity transform.
        Return New BoundSphereVolume(sphere.Center, sphere.Radius, Matrix.Identity)
    End Function

    ''' <summary>
    ''' Creates a BoundSphereVolume from a XNA BoundingSphere
    ''' </summary>
    ''' <param name="sphere">BoundingSphere to create the BoundSphereVolume
    ''' from.</param>
    ''' <returns>BoundSphereVolume object.</returns>
    Public Shared Function FromSphere(sphere As BoundingSphere) As BoundSphereVolume
        Return New BoundSphereVolume(sphere.Center, sphere.Radius, Matrix.Identity)
    End Function

    ''' <summary>
    ''' Compares the BoundSphereVolume to another BoundSphereVolume to
    ''' determine whether they are equal.
    ''' </summary>
    ''' <remarks>
    ''' Compares the transformed spheres and the transforms.
    ''' </remarks>
    ''' <param name="other">The BoundSphereVolume which is being compared with.</param>
    ''' <returns>True if is equal; false if it isn't.</returns>
    Public Function Matches(other As BoundSphereVolume) As Boolean
        ' Uses exact float comparison of the world sphere and the transform. The untransformed
        ' sphere is not compared.
        Return _transformedSphere.Equals(other._transformedSphere) AndAlso _transform = other._transform
    End Function

    ''' <inherit/>
    Public Overrides Function GetHashCode() As Integer
        ' The transform is not part of the hash.
        Return _transformedSphere.GetHashCode() + _sphere.Center.GetHashCode() + _sphere.Radius.GetHashCode()
    End Function

    ''' <inherit/>
    Public Overrides Function ToString() As String
        ' Shows the transformed values, formatted with the current culture.
        Return String.Format(System.Globalization.CultureInfo.CurrentCulture, "Center:{0} Radius:{1}", _transformedSphere.Center.ToString(), _transformedSphere.Radius.ToString(System.Globalization.CultureInfo.CurrentCulture))
    End Function

#End Region 'Methods

#Region "Accessors"

    ''' <summary>
    ''' Gets the untransformed center of the sphere.
    ''' </summary>
    Public Function GetCenter() As Vector3
        Return _sphere.Center
    End Function

    ''' <summary>
    ''' Sets the untransformed center of the sphere. Automatically
    ''' applies the current transform to the center.
    ''' </summary>
    Public Sub SetCenter(value As Vector3)
        _sphere.Center = value
        ' Recomputed at once, so the world sphere never lags behind the local one.
        SetTransformedSphere()
    End Sub

    ''' <summary>
    ''' Gets the untransformed radius of the sphere.
    ''' </summary>
    Public Function GetRadius() As Single
        Return _sphere.Radius
    End Function

    ''' <summary>
    ''' Sets the untransformed radius of the sphere. Automatically applies
    ''' the current transform.
    ''' </summary>
    Public Sub SetRadius(value As Single)
        _sphere.Radius = value
        SetTransformedSphere()
    End Sub

    ''' <summary>
    ''' Gets the center of the transformed sphere.
    ''' </summary>
    Public Function GetWorldCenter() As Vector3
        Return _transformedSphere.Center
    End Function

    ''' <summary>
    ''' Gets the radius of the transformed sphere.
    ''' </summary>
    Public Function GetWorldRadius() As Single
        Return _transformedSphere.Radius
    End Function

#End Region 'Accessors

#Region "Collision Passthroughs"

#Region "Sphere"

    ''' <summary>
    ''' Tests, to see whether the BoundSphereVolume intersects or overlaps with
    ''' another BoundSphereVolume.
    ''' </summary>
    ''' <remarks>
    ''' This method only uses the transformed spheres for the test.
    ''' </remarks>
    ''' <param name="sphere">The BoundSphereVolume for the intersection test.
    ''' </param>
    ''' <returns>Returns true if the objects overlap, otherwise returns false.
    ''' </returns>
    Public Function Overlaps(sphere As BoundSphereVolume) As Boolean
        ' Touching spheres count as overlapping. Squared distances avoid a square root: radii 3
        ' and 4 with centers 7 apart give 49 <= 49, which is True.
        Dim radius As Single = GetWorldRadius() + sphere.GetWorldRadius()

        Return Vector3.DistanceSquared(GetWorldCenter(), sphere.GetWorldCenter()) <= radius * radius
    End Function

#End Region ' Sphere

#Region "Box"

    ''' <summary>
    ''' Tests, to see whether the BoundSphereVolume intersects or overlaps with
    ''' a BoundingBox.
    ''' </summary>
    ''' <remarks>
    ''' This method only uses the transformed sphere for the test.
    ''' </remarks>
    ''' <param name="box">The BoundingBox for the intersection test.</param>
    ''' <returns>Returns true if the objects overlap, otherwise returns false.
    ''' </returns>
    Public Function Intersects(box As BoundingBox) As Boolean
        Return _transformedSphere.Intersects(box)
    End Function

    ''' <summary>
    ''' Tests, to see whether the BoundSphereVolume intersects or overlaps with
    ''' a BoundingBox.
    ''' </summary>
    ''' <remarks>
    ''' This method only uses the transformed sphere for the test.
    ''' </remarks>
    ''' <param name="box">The BoundingBox for the intersection test.</param>
    ''' <param name="result">Sets this to true if they intersect, otherwise sets
    ''' this to false.</param>
    Public Sub IntersectsBox(ByRef box As BoundingBox, ByRef result As Boolean)
        ' ByRef avoids copying the box, and result receives the outcome.
        _transformedSphere.Intersects(box, result)
    End Sub

#End Region ' Box

#Region "Ray"

    ''' <summary>
    ''' Tests, to see whether the BoundSphereVolume intersects a Ray.
    ''' </summary>
    ''' <remarks>
    ''' This method only uses the transformed sphere for the test.
    ''' </remarks>
    ''' <param name="ray">The Ray for the intersection test.</param>
    ''' <returns>Returns the distance between the ray origin and the intersection
    ''' point or null if there is no intersection.</returns>
    Public Function IntersectsRay(ray As Ray) As Single?
        ' Returns Nothing when the ray misses.
        Return _transformedSphere.Intersects(ray)
    End Function

    ''' <summary>
    ''' Tests, to see whether the BoundSphereVolume intersects a Ray.
    ''' </summary>
    ''' <remarks>
    ''' This method only uses the transformed sphere for the test.
    ''' </remarks>
    ''' <param name="ray">The Ray for the intersection test.</param>
    ''' <param name="distance">Returns the distance between the ray origin and the intersection
    ''' point or null if there is no intersection.</param>
    Public Sub IntersectsRayDistance(ByRef ray As Ray, ByRef distance As Single?)
        _transformedSphere.Intersects(ray, distance)
    End Sub

#End Region ' Ray

#End Region ' Collision Passthroughs

#Region "Transform"

    ''' <summary>
    ''' Gets the transform.
    ''' </summary>
    Public Function GetTransform() As Matrix
        Return _transform
    End Function

    ''' <summary>
    ''' Sets the transform and applies it to the untransformed sphere.
    ''' </summary>
    Public Sub SetTransform(value As Matrix)
        _transform = value
        ' Each change recomputes the world sphere from the untransformed one, so transforms do not
        ' accumulate.
        SetTransformedSphere()
    End Sub

    ''' <summary>
    ''' Creates a BoundingSphere from the transformed sphere.
    ''' </summary>
    Public Function ToBoundingSphere() As BoundingSphere
        ' Returns a new value, so changing it leaves this volume unchanged.
        Return New BoundingSphere(_transformedSphere.Center, _transformedSphere.Radius)
    End Function

#End Region ' Transform

#Region "Private Methods"

    ''' <summary>
    ''' Apply the transformation to the sphere and put it in the transformed sphere.
    ''' </summary>
    Private Sub SetTransformedSphere()
        ' Do the transform
        If _transform = Matrix.Identity Then
            ' HACK: This is just here for speed purposes and nothing more
            _transformedSphere.Center = _sphere.Center
            ' The identity test is exact, so any other matrix, even one close to identity, takes
            ' the full path below.
            _transformedSphere.Radius = _sphere.Radius
        Else
            ' The center transform includes translation. TransformNormal below ignores it, so only
            ' rotation and scale affect the radius.
            _transformedSphere.Center = Vector3.Transform(_sphere.Center, _transform)
            ' During the loop Radius holds a squared length. It is only a real radius after the
            ' square root.
            _transformedSphere.Radius = 0F

            ' Rotate the radius directions and keep the largest squared length
            For x As Single = -1 To 1
                For y As Single = -1 To 1
                    For z As Single = -1 To 1
                        ' x, y and z each take -1, 0 and 1, giving 27 vectors including diagonals
                        ' such as (1, 1, 1). Only the six unit axis vectors are kept, so a pure
                        ' rotation leaves the radius equal to the untransformed radius.
                        Dim radiusPosition As Vector3 = Vector3.TransformNormal(New Vector3(x, y, z), _transform)
                        Dim length As Single = radiusPosition.LengthSquared()

                        If length > _transformedSphere.Radius AndAlso Math.Abs(x) + Math.Abs(y) + Math.Abs(z) = 1.0F Then
                            _transformedSphere.Radius = length
                        End If
                    Next
                Next
            Next

            ' Do the square root once (after the for loop), to minimize the amount of
            ' square roots (if done in the for loop) for minor speed increase.
            _transformedSphere.Radius = CSng(Math.Sqrt(CDbl(_transformedSphere.Radius))) * _sphere.Radius
        End If
    End Sub

#End Region ' Private Methods
End Structure
