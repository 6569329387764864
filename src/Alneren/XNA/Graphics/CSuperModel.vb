' Picking against a model's triangle list in local space. Both queries invert the world transform
' and move the ray or point into local space. They then scan the vertex array three vertices at a
' time, keep the smallest result, and map the winning geometry back to world space with the
' original transform. IntersectRay is a shortcut that drops the triangle.
Imports System.Runtime.InteropServices
Imports Microsoft.Xna.Framework

Namespace Alneren.XNA.Graphics
    Friend NotInheritable Class CSuperModel
        Inherits TaggedModel(Of CSuperModelTag)

    #Region "Methods"

        Public Sub New(ByVal content As Microsoft.Xna.Framework.Content.ContentManager, ByVal assetname As String)
            MyBase.New(content, assetname)
        End Sub

    #End Region

        Public Function IntersectRay(ByRef pRay As Ray, ByRef pTransform As Matrix) As Nullable(Of Single)
            Dim KNOWN_HIT As Nullable(Of Triangle)
            Return IntersectRayDetailed(pRay, pTransform, KNOWN_HIT)
        End Function

        Public Function IntersectRayDetailed(ByRef pRay As Ray, ByRef pTransform As Matrix, <Out()> ByRef pKnownHit As Nullable(Of Triangle)) As Nullable(Of Single)
            pKnownHit = Nothing

            Dim triangleverticetransformed0 As Vector3 = Vector3.Zero
            Dim triangleverticetransformed1 As Vector3 = Vector3.Zero
            Dim triangleverticetransformed2 As Vector3 = Vector3.Zero

            ' The transform must be invertible (for example, no zero scale), or the local-space
            ' ray and point are meaningless.
            Dim inverse_transform As Matrix = Matrix.Invert(pTransform)

            pRay.Position = Vector3.Transform(pRay.Position, inverse_transform)
            ' TransformNormal applies rotation and scale but not translation, which is what a
            ' direction vector needs.
            pRay.Direction = Vector3.TransformNormal(pRay.Direction, inverse_transform)

            '' Check whether the bounding box is hit.
            Dim boundingboxintersected As Nullable(Of Single) = BoundingRadius.Intersects(pRay)
            ' Skips the triangle scan whenever the BoundingRadius sphere reports no intersection.
            If Not boundingboxintersected.HasValue Then
                Return Nothing
            End If

            Dim intersected As Nullable(Of Single) = Nothing
            Dim vertices() As Vector3 = CollisionData.Vertices
            ' Each consecutive triple is one triangle. The array length must be a multiple of 3,
            ' or the last step indexes past the end.
            For i As Integer = 0 To vertices.Length - 1 Step 3
                Dim possiblehit As Nullable(Of Single)
                Triangle.IntersectRayTriangle(pRay, _
                             vertices(i), _
                             vertices(i + 1), _
                             vertices(i + 2), _
                             possiblehit)
                If possiblehit.HasValue Then
                    ' Only a strictly closer hit replaces the current one. Hits at 5, 3 and 3 keep
                    ' the first 3, so ties go to the earlier triangle.
                    If intersected.HasValue _
                            AndAlso Not (possiblehit < intersected) Then Continue For

                    intersected = possiblehit

                    ' Transform the three vertexes in the winning triangle into
                    ' their final world space positions.  The output clicked point
                    ' will be in world space.
                    Vector3.Transform(vertices(i), pTransform, triangleverticetransformed0)
                    Vector3.Transform(vertices(i + 1), pTransform, triangleverticetransformed1)
                    Vector3.Transform(vertices(i + 2), pTransform, triangleverticetransformed2)
                End If
            Next
            pKnownHit = New Triangle(triangleverticetransformed0, triangleverticetransformed1, triangleverticetransformed2)
            Return intersected
        End Function

        ''' <summary>
        ''' Finds the triangle point nearest to pPosition, returned in world space.
        ''' </summary>
        Public Sub PickNearest(ByRef pPosition As Vector3, ByRef pTransform As Matrix, <Out()> ByRef pDistance As Nullable(Of Single), <Out()> ByRef pPoint As Nullable(Of Vector3))

            '' Look up inverse matrix so we can convert the position into the
            '' local coordinate system we use for the picking test.
            Dim inversetransform As Matrix = Matrix.Invert(pTransform)
            Dim ray_pos_inds As Vector3 = Vector3.Transform(pPosition, inversetransform)

            ' Both outputs start as Nothing and stay that way if no triangle yields a value.
            pDistance = Nothing
            pPoint = Nothing
            Dim vertices() As Vector3 = CollisionData.Vertices
            For index As Integer = 0 To vertices.Length - 1 Step 3
                Dim col As Nullable(Of Single)
                Dim closestPoint As Nullable(Of Vector3)
                ' col comes from local-space inputs, so pDistance is in local units while pPoint
                ' is mapped back to world space. The two differ in scale when pTransform scales.
                Triangle.IntersectPointTriangleDetailed(ray_pos_inds, vertices(index), vertices(index + 1), vertices(index + 2), col, closestPoint)
                If col.HasValue Then
                    ' The first value is always taken; later values only replace it when strictly
                    ' smaller.
                    If Not pDistance.HasValue OrElse col.Value < pDistance.Value Then
                        pDistance = col.Value
                        pPoint = Vector3.Transform(closestPoint.Value, pTransform)
                    End If
                End If
            Next
        End Sub

    End Class
End Namespace
