''' <summary>
''' Value-type triangle with three vertices and a cached unit normal, recomputed from GetPlane
''' whenever a vertex is set. RayDistance is a self-contained ray test with an optional back-face
''' cull that returns the raw ray parameter. The shared IntersectRayTriangle runs the same
''' edge-and-determinant test without culling and rejects hits behind the ray. The instance ray
''' method and the point methods all route through it, the point methods casting from the point
''' against the plane normal. As a Structure, a setter changes only the copy it is called on.
''' </summary>
Friend Structure Triangle
	Private m_P1 As Microsoft.Xna.Framework.Vector3
	Private m_P2 As Microsoft.Xna.Framework.Vector3
	Private m_P3 As Microsoft.Xna.Framework.Vector3
	Private m_Normal As Microsoft.Xna.Framework.Vector3

	Public Sub New(points() As Microsoft.Xna.Framework.Vector3)
		' Placeholder so every field is assigned; UpdateNormal overwrites it.
		m_Normal = Microsoft.Xna.Framework.Vector3.Up
		' points needs at least three elements; any after the third are ignored.
		m_P1 = points(0)
		m_P2 = points(1)
		m_P3 = points(2)
		UpdateNormal()
	End Sub

	Public Sub New(p1 As Microsoft.Xna.Framework.Vector3, p2 As Microsoft.Xna.Framework.Vector3, p3 As Microsoft.Xna.Framework.Vector3)
		m_Normal = Microsoft.Xna.Framework.Vector3.Up
		m_P1 = p1
		m_P2 = p2
		m_P3 = p3
		UpdateNormal()
	End Sub

	Public Function ToArray() As Microsoft.Xna.Framework.Vector3()
		Dim tArray(2) As Microsoft.Xna.Framework.Vector3
		tArray(0) = m_P1
		tArray(1) = m_P2
		tArray(2) = m_P3

		Return tArray
	End Function

	Public Function GetVertexA() As Microsoft.Xna.Framework.Vector3
		Return m_P1
	End Function
	Public Sub SetVertexA(p1 As Microsoft.Xna.Framework.Vector3)
		m_P1 = p1
		UpdateNormal()
	End Sub

	Public Function GetVertexB() As Microsoft.Xna.Framework.Vector3
		Return m_P2
	End Function
	Public Sub SetVertexB(p2 As Microsoft.Xna.Framework.Vector3)
		m_P2 = p2
		UpdateNormal()
	End Sub

	Public Function GetVertexC() As Microsoft.Xna.Framework.Vector3
		Return m_P3
	End Function
	Public Sub SetVertexC(p3 As Microsoft.Xna.Framework.Vector3)
		m_P3 = p3
		UpdateNormal()
	End Sub

	Public Function GetVertex(index As Integer) As Microsoft.Xna.Framework.Vector3
		Select Case index
			Case 0
				Return m_P1
			Case 1
				Return m_P2
			Case 2
				Return m_P3
		End Select
		Throw New IndexOutOfRangeException()
	End Function
	Public Sub SetVertex(index As Integer, value As Microsoft.Xna.Framework.Vector3)
		Select Case index
			Case 0
				SetVertexA(value)
			Case 1
				SetVertexB(value)
			Case 2
				SetVertexC(value)
			Case Else
				Throw New IndexOutOfRangeException()
		End Select
	End Sub

	Public Function GetNormal() As Microsoft.Xna.Framework.Vector3
		Return m_Normal
	End Function

	Private Sub UpdateNormal()
		' GetPlane lists the vertices in reverse, so P1 (0,0,0), P2 (1,0,0), P3 (0,0,1) give a
		' normal of Up.
		m_Normal = GetPlane().Normal
	End Sub

	Public Function RayDistance(ray As Microsoft.Xna.Framework.Ray, cull As Boolean) As Single?
		' An absolute threshold, though the determinant scales with edge lengths and the
		' direction's length.
		Const EPSILON As Single = CSng(0.00001)
		' Find Triangle Intersection
		Dim fDet As Single
		Dim t As Single
		Dim u As Single
		Dim v As Single

		Dim E1 As Microsoft.Xna.Framework.Vector3 = m_P2 - m_P1
		Dim E2 As Microsoft.Xna.Framework.Vector3 = m_P3 - m_P1
		Dim P As Microsoft.Xna.Framework.Vector3 = Microsoft.Xna.Framework.Vector3.Cross(ray.Direction, E2)
		fDet = Microsoft.Xna.Framework.Vector3.Dot(E1, P)

		Dim T1 As Microsoft.Xna.Framework.Vector3
		Dim Q As Microsoft.Xna.Framework.Vector3

		If (cull) Then
			' Backfacing
			If (fDet < EPSILON) Then
				Return Nothing
			End If
			T1 = ray.Position - m_P1
			u = Microsoft.Xna.Framework.Vector3.Dot(T1, P)
			' Compared with the unscaled determinant, so the division happens only for hits.
			If ((u < 0.0F) OrElse (u > fDet)) Then
				Return Nothing
			End If

			Q = Microsoft.Xna.Framework.Vector3.Cross(T1, E1)
			v = Microsoft.Xna.Framework.Vector3.Dot(ray.Direction, Q)
			If ((v < 0.0F) OrElse ((u + v) > fDet)) Then
				Return Nothing
			End If

			t = Microsoft.Xna.Framework.Vector3.Dot(E2, Q)

			Dim fInvDet As Single = 1 / fDet
			t *= fInvDet
			u *= fInvDet
			v *= fInvDet
		Else
			' Non backfacing
			If ((fDet > -EPSILON) AndAlso (fDet < EPSILON)) Then
				Return Nothing
			End If

			Dim fInvDet As Single = 1 / fDet
			T1 = ray.Position - m_P1
			u = Microsoft.Xna.Framework.Vector3.Dot(T1, P) * fInvDet
			' Here u and v are scaled first, then compared with 0 and 1.
			If ((u < 0.0F) OrElse (u > 1.0F)) Then
				Return Nothing
			End If

			Q = Microsoft.Xna.Framework.Vector3.Cross(T1, E1)
			v = Microsoft.Xna.Framework.Vector3.Dot(ray.Direction, Q) * fInvDet
			If ((v < 0.0F) OrElse ((u + v) > 1.0F)) Then
				Return Nothing
			End If
			t = Microsoft.Xna.Framework.Vector3.Dot(E2, Q) * fInvDet
		End If

		' Returned even when negative, with the triangle behind the ray origin, and in units of
		' the direction's length.
		Return t
	End Function

	Public Sub IntersectPoint(ByRef ray As Microsoft.Xna.Framework.Vector3, ByRef result As Single?)
		IntersectPointTriangle(ray, m_P1, m_P2, m_P3, result)
	End Sub

	Public Shared Sub IntersectPointTriangle(ByRef ray As Microsoft.Xna.Framework.Vector3, ByRef vert0 As Microsoft.Xna.Framework.Vector3, ByRef vert1 As Microsoft.Xna.Framework.Vector3, ByRef vert2 As Microsoft.Xna.Framework.Vector3, ByRef result As Single?)
		Dim tPlane As New Microsoft.Xna.Framework.Plane(vert0, vert1, vert2)
		' The plane is built in vertex order, so the cast runs along GetNormal for the instance's
		' own vertices; a point 5 below the Up-normal example gives 5, and a point above gives no
		' hit.
		Dim tRay As New Microsoft.Xna.Framework.Ray(ray, tPlane.Normal * -1.0F)
		IntersectRayTriangle(tRay, vert0, vert1, vert2, result)
	End Sub

	Public Sub IntersectPointDetailed(ByRef ray As Microsoft.Xna.Framework.Vector3, ByRef result As Single?, ByRef intersection As Microsoft.Xna.Framework.Vector3?)
		IntersectPointTriangleDetailed(ray, m_P1, m_P2, m_P3, result, intersection)
	End Sub

	Public Shared Sub IntersectPointTriangleDetailed(ByRef ray As Microsoft.Xna.Framework.Vector3, ByRef vert0 As Microsoft.Xna.Framework.Vector3, ByRef vert1 As Microsoft.Xna.Framework.Vector3, ByRef vert2 As Microsoft.Xna.Framework.Vector3, ByRef result As Single?, ByRef intersection As Microsoft.Xna.Framework.Vector3?)
		Dim tPlane As New Microsoft.Xna.Framework.Plane(vert0, vert1, vert2)
		Dim tRay As New Microsoft.Xna.Framework.Ray(ray, tPlane.Normal * -1.0F)
		IntersectRayTriangle(tRay, vert0, vert1, vert2, result)
		If (result.HasValue) Then
			' The cast direction is unit length, so this point lies result units from the start.
			intersection = tRay.Position + tRay.Direction * result
		Else
			result = Nothing
			intersection = Nothing
		End If
	End Sub

	Public Sub IntersectRay(ByRef ray As Microsoft.Xna.Framework.Ray, ByRef result As Single?)
		IntersectRayTriangle(ray, m_P1, m_P2, m_P3, result)
	End Sub

	Public Shared Sub IntersectRayTriangle(ByRef ray As Microsoft.Xna.Framework.Ray, ByRef vert0 As Microsoft.Xna.Framework.Vector3, ByRef vert1 As Microsoft.Xna.Framework.Vector3, ByRef vert2 As Microsoft.Xna.Framework.Vector3, ByRef result As Single?)
		' Based on Fast, Minimum Storage Ray-Triangle Intersection by Tomas Moller and Ben Trumbore

		' Compute vectors along two edges of the triangle.
		Dim edge1 As Microsoft.Xna.Framework.Vector3
		Dim edge2 As Microsoft.Xna.Framework.Vector3

		Microsoft.Xna.Framework.Vector3.Subtract(vert1, vert0, edge1)
		Microsoft.Xna.Framework.Vector3.Subtract(vert2, vert0, edge2)

		' Compute the determinant.
		Dim directionCrossEdge2 As Microsoft.Xna.Framework.Vector3
		Microsoft.Xna.Framework.Vector3.Cross(ray.Direction, edge2, directionCrossEdge2)

		Dim determinant As Single
		Microsoft.Xna.Framework.Vector3.Dot(edge1, directionCrossEdge2, determinant)

		' If the ray is parallel to the triangle plane, there is no collision.
		If ((determinant > -Single.Epsilon) AndAlso (determinant < Single.Epsilon)) Then
			result = Nothing
			Return
		End If

		Dim inverseDet As Single = 1 / determinant

		' Calculate the U parameter of the intersection point.
		Dim distanceVector As Microsoft.Xna.Framework.Vector3
		Microsoft.Xna.Framework.Vector3.Subtract(ray.Position, vert0, distanceVector)

		Dim triangleU As Single
		Microsoft.Xna.Framework.Vector3.Dot(distanceVector, directionCrossEdge2, triangleU)
		triangleU *= inverseDet

		' Make sure it is inside the triangle.
		If (triangleU < 0 OrElse triangleU > 1) Then
			result = Nothing
			Return
		End If

		' Calculate the V parameter of the intersection point.
		Dim distanceCrossEdge1 As Microsoft.Xna.Framework.Vector3
		Microsoft.Xna.Framework.Vector3.Cross(distanceVector, edge1, distanceCrossEdge1)

		Dim triangleV As Single
		Microsoft.Xna.Framework.Vector3.Dot(ray.Direction, distanceCrossEdge1, triangleV)
		triangleV *= inverseDet

		' Make sure it is inside the triangle.
		If (triangleV < 0 OrElse (triangleU + triangleV) > 1) Then
			result = Nothing
			Return
		End If

		' Compute the distance along the ray to the triangle.
		Dim rayDistance As Single
		Microsoft.Xna.Framework.Vector3.Dot(edge2, distanceCrossEdge1, rayDistance)
		' In units of the direction's length, which is the true distance only for a unit
		' direction.
		rayDistance *= inverseDet

		' Is the triangle behind the ray origin?
		If (rayDistance < 0) Then
			' Zero passes, so a start point on the triangle hits at distance 0.
			result = Nothing
			Return
		End If

		result = rayDistance
	End Sub


	Public Function GetPlane() As Microsoft.Xna.Framework.Plane
		' Reversed relative to P1, P2, P3, which flips the normal compared with a plane built in
		' vertex order.
		Return New Microsoft.Xna.Framework.Plane(m_P3, m_P2, m_P1)
	End Function

End Structure
