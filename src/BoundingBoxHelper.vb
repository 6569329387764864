Imports Microsoft.Xna.Framework

#Disable Warning BC42376 ' XML comment cannot be used on a construct unless the language element is accessible from outside the assembly.
#Disable Warning BC42301 ' XML comment block must be immediately preceding the language element to which it applies.
Friend Module BoundingBoxHelper

#Region "BoundingBox Helpers"

    ''' <summary>
    ''' Adds the ammount by which to translate the Mesh to it's origin.
    ''' </summary>
    ''' <param name="Box"></param>
    ''' <param name="deltaV"></param>
    Public Sub Translate(ByRef Box As BoundingBox, ByVal deltaV As Vector3)
        Box.Min += deltaV
        Box.Max += deltaV
    End Sub
    ''' <summary>
    ''' Converts a Scale, about center, to a BoundingBox.
    ''' </summary>
    ''' <param name="Center"></param>
    ''' <param name="Scale"></param>
    ''' <param name="Result"></param>
    Public Sub CreateFromSphere(ByRef Center As Vector3, ByRef Scale As Single, ByRef Result As BoundingBox)
        ' Scale is the half-extent, e.g. Center (0,0,0) with Scale 2 gives Min (-2,-2,-2) and Max
        ' (2,2,2).
        Dim increment As Vector3 = New Vector3(Scale, Scale, Scale)
        Result.Min = Center - increment
        Result.Max = Center + increment
    End Sub
    ''' <summary>
    ''' Sets Result to True if a corner of the triangle lies in the box or an edge of the box crosses the triangle.
    ''' </summary>
    ''' <param name="Box"></param>
    ''' <param name="Tri"></param>
    ''' <param name="Result"></param>
    Public Sub IntersectsVolume(ByRef Box As BoundingBox, ByRef Tri As Triangle, ByRef Result As Boolean)
        Result = False
        ' Contains reports Intersects for a point on the boundary, so touching vertices count as
        ' inside.
        If Box.Contains(Tri.GetVertexA()) <> ContainmentType.Disjoint Then
            Result = True
            Return
        End If
        If Box.Contains(Tri.GetVertexB()) <> ContainmentType.Disjoint Then
            Result = True
            Return
        End If
        If Box.Contains(Tri.GetVertexC()) <> ContainmentType.Disjoint Then
            Result = True
            Return
        End If

        Dim corners As Vector3() = Box.GetCorners()
        Dim edge As Ray = New Ray()
        ' All 28 pairs of the 8 corners are tested, which covers face and body diagonals as well
        ' as the 12 edges.
        For i As Integer = 0 To corners.Length - 1
            For j As Integer = i + 1 To corners.Length - 1
                edge.Position = corners(i)
                edge.Direction = VectorMath.Direction(corners(i), corners(j))
                Dim distance As Nullable(Of Single) = Nothing
                Tri.IntersectRay(edge, distance)
                ' The hit counts only when its distance along the ray is within the
                ' corner-to-corner length.
                If distance.HasValue AndAlso distance.Value * distance.Value <= Vector3.DistanceSquared(corners(i), corners(j)) Then
                    Result = True
                    Return
                End If
            Next
        Next
    End Sub
    ''' <summary>
    ''' Use to Scale a BoundingBox. Performs the same as Height/Width scale, where the center is center. (Not from point A to point B.)
    ''' </summary>
    ''' <param name="bBox"></param>
    ''' <param name="Scale"></param>
    Public Sub Inflate(ByRef bBox As BoundingBox, ByVal Scale As Single)
        ' Example: width 4 with Scale 1.5 gives a half-width of 2 times 0.5, so 1 is added on each
        ' side and the width becomes 6. Scale 1 changes nothing, below 1 shrinks, and below 0
        ' swaps Min and Max.
        Dim aggrandizement As Vector3 = (bBox.Max - bBox.Min) * 0.5F
        aggrandizement *= Scale - 1
        bBox.Max += aggrandizement
        bBox.Min -= aggrandizement
    End Sub
#End Region

#Region "Vector Helpers"
    ''' <summary>
    ''' Returns a random point inside the given box.
    ''' </summary>
    ''' <returns></returns>
    Public Function RandomPointInside(ByVal r As Random, ByVal v As BoundingBox) As Vector3
        Dim Difference As Vector3 = v.Max - v.Min
        ' NextDouble returns values in [0,1), so points lie on or above Min and below Max.
        Return New Vector3(CSng(r.NextDouble()) * Difference.X + v.Min.X, CSng(r.NextDouble()) * Difference.Y + v.Min.Y, CSng(r.NextDouble()) * Difference.Z + v.Min.Z)
    End Function
#End Region

End Module
#Enable Warning BC42301 ' XML comment block must be immediately preceding the language element to which it applies.
#Enable Warning BC42376 ' XML comment cannot be used on a construct unless the language element is accessible from outside the assembly.
