' Part of the stand-in for the XNA Framework 3.1 (which does not run here): Microsoft.Xna.Framework.BoundingBox.
Namespace Microsoft.Xna.Framework

    ''' <summary>An axis-aligned box from Min to Max (bounds included).</summary>
    Public Structure BoundingBox

        Public Min As Vector3
        Public Max As Vector3

        Public Sub New(min As Vector3, max As Vector3)
            Me.Min = min
            Me.Max = max
        End Sub

        Public Shared Function CreateFromPoints(points As System.Collections.Generic.IEnumerable(Of Vector3)) As BoundingBox
            If points Is Nothing Then Throw New System.ArgumentNullException(NameOf(points))
            Dim any As Boolean = False
            Dim lo As New Vector3(Single.MaxValue, Single.MaxValue, Single.MaxValue)
            Dim hi As New Vector3(Single.MinValue, Single.MinValue, Single.MinValue)
            For Each p As Vector3 In points
                any = True
                lo = New Vector3(System.Math.Min(lo.X, p.X), System.Math.Min(lo.Y, p.Y), System.Math.Min(lo.Z, p.Z))
                hi = New Vector3(System.Math.Max(hi.X, p.X), System.Math.Max(hi.Y, p.Y), System.Math.Max(hi.Z, p.Z))
            Next
            If Not any Then Throw New System.ArgumentException("No points were given.", NameOf(points))
            Return New BoundingBox(lo, hi)
        End Function

        Public Shared Function CreateMerged(original As BoundingBox, additional As BoundingBox) As BoundingBox
            Return New BoundingBox(
                New Vector3(System.Math.Min(original.Min.X, additional.Min.X), System.Math.Min(original.Min.Y, additional.Min.Y),
                            System.Math.Min(original.Min.Z, additional.Min.Z)),
                New Vector3(System.Math.Max(original.Max.X, additional.Max.X), System.Math.Max(original.Max.Y, additional.Max.Y),
                            System.Math.Max(original.Max.Z, additional.Max.Z)))
        End Function

        ''' <summary>
        ''' The eight corners: 0..3 on the Max.Z face and 4..7 on the Min.Z face, each face in the order
        ''' (Min.X, Max.Y), (Max.X, Max.Y), (Max.X, Min.Y), (Min.X, Min.Y).
        ''' </summary>
        Public Function GetCorners() As Vector3()
            Return New Vector3() {
                New Vector3(Min.X, Max.Y, Max.Z), New Vector3(Max.X, Max.Y, Max.Z),
                New Vector3(Max.X, Min.Y, Max.Z), New Vector3(Min.X, Min.Y, Max.Z),
                New Vector3(Min.X, Max.Y, Min.Z), New Vector3(Max.X, Max.Y, Min.Z),
                New Vector3(Max.X, Min.Y, Min.Z), New Vector3(Min.X, Min.Y, Min.Z)}
        End Function

        Public Function Contains(point As Vector3) As ContainmentType
            If point.X < Min.X OrElse point.X > Max.X OrElse point.Y < Min.Y OrElse point.Y > Max.Y OrElse
               point.Z < Min.Z OrElse point.Z > Max.Z Then Return ContainmentType.Disjoint
            Return ContainmentType.Contains
        End Function

        Public Function Intersects(box As BoundingBox) As Boolean
            Return Not (box.Max.X < Min.X OrElse box.Min.X > Max.X OrElse box.Max.Y < Min.Y OrElse box.Min.Y > Max.Y OrElse
                        box.Max.Z < Min.Z OrElse box.Min.Z > Max.Z)
        End Function

        Public Sub Intersects(ByRef box As BoundingBox, ByRef result As Boolean)
            result = Intersects(box)
        End Sub

        ''' <summary>Distance along the ray to where it enters the box (0 when it starts inside); Nothing on a miss.</summary>
        Public Function Intersects(ray As Ray) As Single?
            Dim tNear As Double = Double.NegativeInfinity
            Dim tFar As Double = Double.PositiveInfinity
            If Not Slab(ray.Position.X, ray.Direction.X, Min.X, Max.X, tNear, tFar) Then Return Nothing
            If Not Slab(ray.Position.Y, ray.Direction.Y, Min.Y, Max.Y, tNear, tFar) Then Return Nothing
            If Not Slab(ray.Position.Z, ray.Direction.Z, Min.Z, Max.Z, tNear, tFar) Then Return Nothing
            If tFar < 0 Then Return Nothing
            Return CSng(System.Math.Max(tNear, 0))
        End Function

        ''' <summary>Narrows [tNear, tFar] to where the ray is between lo and hi on one axis; False when empty.</summary>
        Private Shared Function Slab(origin As Single, direction As Single, lo As Single, hi As Single,
                                     ByRef tNear As Double, ByRef tFar As Double) As Boolean
            If System.Math.Abs(direction) < 0.000001F Then
                Return origin >= lo AndAlso origin <= hi
            End If
            Dim t1 As Double = (CDbl(lo) - origin) / direction
            Dim t2 As Double = (CDbl(hi) - origin) / direction
            If t1 > t2 Then
                Dim t As Double = t1 : t1 = t2 : t2 = t
            End If
            If t1 > tNear Then tNear = t1
            If t2 < tFar Then tFar = t2
            Return tNear <= tFar
        End Function

    End Structure

End Namespace
