' Part of the stand-in for the XNA Framework 3.1 (which does not run here): Microsoft.Xna.Framework.Ray.
Namespace Microsoft.Xna.Framework

    ''' <summary>
    ''' The half line Position + t * Direction, t >= 0. Intersection distances are that t (so they are in world units
    ''' only when Direction has length 1); Nothing means no hit.
    ''' </summary>
    Public Structure Ray

        Public Position As Vector3
        Public Direction As Vector3

        Public Sub New(position As Vector3, direction As Vector3)
            Me.Position = position
            Me.Direction = direction
        End Sub

        Public Function Intersects(box As BoundingBox) As Single?
            Return box.Intersects(Me)
        End Function

        ''' <summary>Where the ray meets the plane; Nothing when parallel to it or when the plane is behind.</summary>
        Public Sub Intersects(ByRef plane As Plane, ByRef result As Single?)
            Dim denominator As Single = Vector3.Dot(plane.Normal, Direction)
            If System.Math.Abs(denominator) < 0.00001F Then
                result = Nothing
                Return
            End If
            Dim t As Single = -plane.DotCoordinate(Position) / denominator
            If t < 0 Then
                result = Nothing
            Else
                result = t
            End If
        End Sub

    End Structure

End Namespace
