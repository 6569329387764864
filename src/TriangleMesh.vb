' Holds a triangle mesh as a flat vertex array in local coordinates and answers box and ray
' queries against it under one current transform. ApplyTransform transforms the vertices and
' rebuilds a bounding volume tree of TriangleEntry leaves, and every query reads that tree. Ray
' queries turn the segment into a padded box, box queries pass the box straight through, and
' QueryTriangles gathers candidate triangles from the tree's leaves. The ray and box tests then
' check those candidates exactly, and SweepBoxDistance repeats box tests while stepping a box
' along a direction.
Option Strict On
Option Explicit On
Option Infer On

Imports Microsoft.Xna.Framework

Friend NotInheritable Class TriangleMesh
  Private _kdTree As BoundingVolumeTree
  Private _center As Vector3
  Private _tris() As Vector3
  ''' <summary>
  ''' This starts as a zero-scale matrix, which is not equal to identity. That way the constructor's
  ''' ApplyTransform(Matrix.Identity) call passes the equality check and actually builds the tree.
  ''' </summary>
  Private _transform As Matrix = Matrix.CreateScale(0)

  Public Sub New(ByVal center As Vector3, ByVal tris As IList(Of Vector3))
    _kdTree = New BoundingVolumeTree(center)
    _center = center
    ' Every three consecutive vertices form one triangle, so ApplyTransform needs the count to be
    ' a multiple of three for its i + 2 reads.
    _tris = tris.ToArray()

    ApplyTransform(Matrix.Identity)
  End Sub

  Public Function GetVertices() As Vector3()
    ' This returns the stored field itself, holding local coordinates without the current
    ' transform.
    Return _tris
  End Function

  Public Sub ApplyTransform(ByVal transform As Matrix)
    ' Returns early when the matrix is unchanged, because the rebuilt tree would be identical.
    If _transform = transform Then Return
    _transform = transform

    Dim workTris(_tris.Length - 1) As Vector3
    ' The transformed vertices go into a scratch array, so _tris stays local. Each new transform
    ' is applied to the originals rather than stacking on the last one.
    Vector3.Transform(_tris, transform, workTris)

    ' A fresh tree replaces the old one, so no entries from the previous transform remain.
    _kdTree = New BoundingVolumeTree(_center)

    For i As Integer = 0 To workTris.Length - 1 Step 3
      _kdTree.Insert(New TriangleEntry(New Triangle(workTris(i), workTris(i + 1), workTris(i + 2))))
    Next
  End Sub

  Public Function GetTrianglesAlongRay(ByVal ray As Ray, ByVal distance As Single) As List(Of Triangle)
    Return GetTrianglesInRaySegment(ray, distance)
  End Function
  Public Function GetTrianglesInRaySegment(ByRef ray As Ray, ByRef distance As Single) As List(Of Triangle)
    Dim points(1) As Vector3
    points(0) = ray.Position
    points(1) = ray.Position + ray.Direction * distance
    ' This box encloses the segment from the ray origin to origin plus direction times distance.
    ' For example, origin (0,0,0), direction (1,0,0) and distance 5 give X 0..5 with flat Y and Z.
    Dim bounds As BoundingBox = BoundingBox.CreateFromPoints(points)
    ' Each flat axis is widened by 0.1 on both sides. In the example, Y and Z become -0.1..0.1, so
    ' the tree is queried with a real volume.
    If bounds.Min.X = bounds.Max.X Then
      bounds.Min.X -= 0.1F
      bounds.Max.X += 0.1F
    End If
    If bounds.Min.Y = bounds.Max.Y Then
      bounds.Min.Y -= 0.1F
      bounds.Max.Y += 0.1F
    End If
    If bounds.Min.Z = bounds.Max.Z Then
      bounds.Min.Z -= 0.1F
      bounds.Max.Z += 0.1F
    End If

    Return QueryTriangles(bounds)
  End Function
  Public Function GetTrianglesInBox(ByVal bounds As BoundingBox) As List(Of Triangle)
    Return QueryTriangles(bounds)
  End Function
  ''' <summary>
  ''' The result holds triangles whose leaf boxes the tree returns, not exact hits, so callers still
  ''' test each one.
  ''' </summary>
  Public Function QueryTriangles(ByRef bounds As BoundingBox) As List(Of Triangle)
    Dim foundNodes As List(Of BoundingVolumeTree.Node) = _kdTree.Query(bounds)
    Dim foundTris As List(Of BoundingVolumeTree.LeafNode) = _kdTree.GetLeaves(foundNodes)

    Dim tris As New List(Of Triangle)(foundTris.Count)
    For i As Integer = 0 To foundTris.Count - 1
      ' The cast holds because ApplyTransform inserts only TriangleEntry leaves.
      tris.Add(CType(CObj(foundTris(i)), TriangleEntry)._triangle)
    Next

    Return tris
  End Function

  Public Function IntersectsRay(ByVal ray As Ray, ByVal distance As Single) As Boolean
    Dim yes As Boolean
    TestRay(ray, distance, yes)
    Return yes
  End Function
  Public Sub TestRay(ByRef ray As Ray, ByRef distance As Single, ByRef yes As Boolean)
    Dim tris As List(Of Triangle) = GetTrianglesInRaySegment(ray, distance)
    For i As Integer = 0 To tris.Count - 1
      Dim tri As Triangle = tris(i)
      Dim dist As Nullable(Of Single)
      Call tri.IntersectRay(ray, dist)
      ' Any hit within distance settles the answer, so the loop stops at the first one rather than
      ' looking for the nearest.
      If dist.HasValue AndAlso dist.Value <= distance AndAlso dist.HasValue Then yes = True : Return
    Next
    yes = False
  End Sub
  Public Sub IntersectsBox(ByRef bounds As BoundingBox, ByRef yes As Boolean)
    yes = False
    Dim tris As List(Of Triangle) = QueryTriangles(bounds)
    For i As Integer = 0 To tris.Count - 1
      Dim tri As Triangle = tris(i)
      ' IntersectsVolume sets yes itself. An empty candidate list leaves the earlier False in
      ' place.
      BoundingBoxHelper.IntersectsVolume(bounds, tri, yes)
      If yes Then Return
    Next i
  End Sub
  ''' <summary>
  ''' blocked gets 0 if the box already overlaps, the travelled amount along timeVec before contact,
  ''' or Nothing if the full distance is clear. dest is the step size at which refinement stops.
  ''' </summary>
  Public Sub SweepBoxDistance(ByRef bounds As BoundingBox, ByVal timeVec As Vector3, ByVal distance As Single, ByVal dest As Single, ByRef blocked As Nullable(Of Single))
    blocked = Nothing
    Dim yes As Boolean
    IntersectsBox(bounds, yes)
    If yes Then blocked = 0.0F : Return
    Dim size As Vector3 = bounds.Max - bounds.Min
    ' An axis with no motion should not limit the step, so its extent is replaced by distance. For
    ' example, a 2x4x6 box moving along X over 10 gives size (2,10,10) and a first step of 2.
    If timeVec.X = 0 Then size.X = distance
    If timeVec.Y = 0 Then size.Y = distance
    If timeVec.Z = 0 Then size.Z = distance
    Dim workBounds As BoundingBox = bounds
    Dim resolution As Single = Math.Min(Math.Min(size.X, size.Y), size.Z)
    Dim traversed As Single
    Dim counter As Integer
    Do
      counter += 1
      Dim avail As Single = distance - traversed
      ' The last step is clipped to what remains, so traversed never exceeds distance.
      If resolution > avail Then resolution = avail
      traversed += resolution
      BoundingBoxHelper.Translate(workBounds, timeVec * resolution)
      IntersectsBox(workBounds, yes)
      If yes Then
        traversed -= resolution
        BoundingBoxHelper.Translate(workBounds, timeVec * -resolution)
        ' On contact the step is undone and halved, giving step sizes of 2, 1, 0.5 and so on. The
        ' last clear position is reported once the step is no larger than dest.
        resolution /= 2
        If Not (resolution <= dest) Then
          Continue Do
        Else
          blocked = traversed
          Return
        End If
      ElseIf traversed >= distance Then
        blocked = Nothing
        Return
      End If
    Loop
  End Sub

  Public Function GetRayDistance(ByVal ray As Ray, ByVal distance As Single) As Nullable(Of Single)
    Dim result As Nullable(Of Single)
    FindRayDistance(ray, distance, result)
    Return result
  End Function
  Public Sub FindRayDistance(ByRef ray As Ray, ByRef distance As Single, ByRef result As Nullable(Of Single))
    Dim hit As Nullable(Of Triangle)
    Call FindClosestTriangleRef(ray, distance, hit, result)
  End Sub
  Public Sub FindClosestTriangle(ByVal ray As Ray, ByVal distance As Single, ByRef resultTri As Nullable(Of Triangle), ByRef resultDist As Nullable(Of Single))
    Call FindClosestTriangleRef(ray, distance, resultTri, resultDist)
  End Sub
  ''' <summary>
  ''' Keeps the nearest hit within distance. On a tie the earlier triangle wins, because only a
  ''' strictly smaller distance replaces it.
  ''' </summary>
  Public Sub FindClosestTriangleRef(ByRef ray As Ray, ByRef distance As Single, ByRef resultTri As Nullable(Of Triangle), ByRef resultDist As Nullable(Of Single))
    Dim tris As List(Of Triangle) = GetTrianglesInRaySegment(ray, distance)

    resultDist = Nothing
    resultTri = Nothing

    For i As Integer = 0 To tris.Count - 1
      Dim tri As Triangle = tris(i)

      Dim ret As Nullable(Of Single)
      tri.IntersectRay(ray, ret)
      If ret.HasValue AndAlso ret.Value <= distance Then
        If resultDist.HasValue Then
          If Not (ret.Value < resultDist.Value) Then Continue For
        End If
        resultDist = ret.Value
        resultTri = tris(i)
      End If
    Next
  End Sub

  Public Sub DrawTriangleEdges(ByVal game As DebugDrawGame, ByVal camera As Camera2)
    Dim workTris(_tris.Length - 1) As Vector3
    ' The transform is recomputed from _tris and _transform, so this draws the same geometry the
    ' tree holds, with each triangle's three edges as red arrows.
    Vector3.Transform(_tris, _transform, workTris)

    For i As Integer = 0 To workTris.Length - 1 Step 3
      Call game.DrawWorldArrowBetween(workTris(i), workTris(i + 1), 1, Graphics.Color.Red, camera)
      Call game.DrawWorldArrowBetween(workTris(i + 2), workTris(i + 1), 1, Graphics.Color.Red, camera)
      Call game.DrawWorldArrowBetween(workTris(i + 2), workTris(i), 1, Graphics.Color.Red, camera)
    Next i
  End Sub

  ''' <summary>
  ''' A tree leaf holding one triangle, bounded by the box around its three corners.
  ''' </summary>
  Private NotInheritable Class TriangleEntry
    Inherits BoundingVolumeTree.LeafNode
    Friend _triangle As Triangle
    Friend Sub New(ByRef tri As Triangle)
      MyBase.New(BoundingBox.CreateFromPoints(tri.ToArray()))
      Me._triangle = tri
    End Sub
  End Class
End Class
