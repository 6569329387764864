Imports Microsoft.Xna.Framework
Imports Microsoft.Xna.Framework.Graphics

''' <summary>
''' A segment from a start point to an end point, grown by a radius into a capsule, with a tint.
''' Debug lines, dots and outlines are drawn as lists of these, and ObstacleAvoidanceRenderer
''' slides points around them. Start equal to end gives a circle.
''' </summary>
Public NotInheritable Class CircleObstacle
    Private _start As Vector2
    Private _end As Vector2
    Private _radius As Single
    Private _tint As Color

    ''' <summary>
    ''' A bare segment: radius 0 and a white tint, for lists drawn with one thickness and colour.
    ''' </summary>
    Public Sub New(ByVal startPoint As Vector2, ByVal endPoint As Vector2)
        Me.New(startPoint, endPoint, 0.0F, Color.White)
    End Sub

    Public Sub New(ByVal startPoint As Vector2, ByVal endPoint As Vector2, ByVal radius As Single, ByVal tint As Color)
        _start = startPoint
        _end = endPoint
        _radius = radius
        _tint = tint
    End Sub

    Public ReadOnly Property Radius As Single
        Get
            Return _radius
        End Get
    End Property

    Public ReadOnly Property Tint As Color
        Get
            Return _tint
        End Get
    End Property

    ''' <summary>
    ''' The midpoint of the segment.
    ''' </summary>
    Public Function GetCenter() As Vector2
        Return New Vector2((_start.X + _end.X) * 0.5F, (_start.Y + _end.Y) * 0.5F)
    End Function

    ''' <summary>
    ''' The heading from start to end, Atan2(dy, dx) in radians: 0 along +X, π/2 along +Y. A
    ''' segment of zero length gives 0.
    ''' </summary>
    Public Function GetAngle() As Single
        Return CSng(Math.Atan2(CDbl(_end.Y - _start.Y), CDbl(_end.X - _start.X)))
    End Function

    ''' <summary>
    ''' The segment's own frame: X turned to GetAngle, origin at GetCenter, in the Z = 0 plane.
    ''' </summary>
    Public Function GetTransform() As Matrix
        Dim center As Vector2 = GetCenter()
        Return Matrix.CreateRotationZ(GetAngle()) * Matrix.CreateTranslation(center.X, center.Y, 0.0F)
    End Function

    ''' <summary>
    ''' The point of the segment closest to point: its foot on the segment, clamped to the ends.
    ''' </summary>
    Public Sub GetNearestPoint(ByVal point As Vector2, ByRef nearest As Vector2)
        Dim along As Vector2 = _end - _start
        Dim lengthSquared As Single = Vector2.Dot(along, along)
        If lengthSquared = 0.0F Then
            nearest = _start
            Return
        End If
        Dim t As Single = MathHelper.Clamp(Vector2.Dot(point - _start, along) / lengthSquared, 0.0F, 1.0F)
        nearest = _start + along * t
    End Sub

    ''' <summary>
    ''' The squared distance from point to the segment (not to the capsule's edge).
    ''' </summary>
    Public Function DistanceSquaredTo(ByVal point As Vector2) As Single
        Dim nearest As Vector2
        GetNearestPoint(point, nearest)
        Return Vector2.DistanceSquared(point, nearest)
    End Function

    ''' <summary>
    ''' Moving from fromPoint toward toPoint (t = 0 at fromPoint, 1 at toPoint), t is where the
    ''' moving point first comes within reach of the segment: 0 when fromPoint is already within
    ''' reach, above 1 when that happens past toPoint, and -1 when it never happens.
    ''' </summary>
    Public Sub FindIntersection(ByVal fromPoint As Vector2, ByVal toPoint As Vector2, ByVal reach As Single, ByRef t As Single)
        t = -1.0F
        If DistanceSquaredTo(fromPoint) <= reach * reach Then
            t = 0.0F
            Return
        End If
        Dim motion As Vector2 = toPoint - fromPoint
        If Vector2.Dot(motion, motion) = 0.0F Then Return

        ' The capsule is the two end circles and the band between them; the first entry into the
        ' capsule is the earliest entry into any of the three.
        EarliestEntry(t, CircleEntry(fromPoint, motion, _start, reach))
        EarliestEntry(t, CircleEntry(fromPoint, motion, _end, reach))
        EarliestEntry(t, BandEntry(fromPoint, motion, reach))
    End Sub

    Private Shared Sub EarliestEntry(ByRef t As Single, ByVal candidate As Single)
        If candidate < 0.0F Then Return
        If t < 0.0F OrElse candidate < t Then t = candidate
    End Sub

    ''' <summary>
    ''' The smaller root of |fromPoint + motion·s − center|² = reach², or -1 when the line misses
    ''' the circle or meets it only behind fromPoint.
    ''' </summary>
    Private Shared Function CircleEntry(ByVal fromPoint As Vector2, ByVal motion As Vector2, ByVal center As Vector2, ByVal reach As Single) As Single
        Dim offset As Vector2 = fromPoint - center
        Dim a As Double = Vector2.Dot(motion, motion)
        Dim b As Double = 2.0 * Vector2.Dot(offset, motion)
        Dim c As Double = Vector2.Dot(offset, offset) - CDbl(reach) * reach
        Dim discriminant As Double = b * b - 4.0 * a * c
        If discriminant < 0.0 Then Return -1.0F
        Dim s As Double = (-b - Math.Sqrt(discriminant)) / (2.0 * a)
        If s < 0.0 Then Return -1.0F
        Return CSng(s)
    End Function

    ''' <summary>
    ''' Entry into the band of points within reach of the segment's line whose foot falls between
    ''' the ends: the rectangle of the capsule, found by clipping the motion against its four sides.
    ''' </summary>
    Private Function BandEntry(ByVal fromPoint As Vector2, ByVal motion As Vector2, ByVal reach As Single) As Single
        Dim along As Vector2 = _end - _start
        Dim length As Single = CSng(Math.Sqrt(Vector2.Dot(along, along)))
        If length = 0.0F Then Return -1.0F
        Dim axis As Vector2 = along * (1.0F / length)
        Dim normal As New Vector2(-axis.Y, axis.X)
        Dim relative As Vector2 = fromPoint - _start

        ' The motion in the segment's frame: u along the segment (0 to length), v across it
        ' (-reach to reach).
        Dim u0 As Double = Vector2.Dot(relative, axis)
        Dim du As Double = Vector2.Dot(motion, axis)
        Dim v0 As Double = Vector2.Dot(relative, normal)
        Dim dv As Double = Vector2.Dot(motion, normal)

        Dim enter As Double = Double.NegativeInfinity
        Dim leave As Double = Double.PositiveInfinity
        If Not ClipSlab(u0, du, 0.0, length, enter, leave) Then Return -1.0F
        If Not ClipSlab(v0, dv, -reach, reach, enter, leave) Then Return -1.0F
        If enter > leave OrElse enter < 0.0 Then Return -1.0F
        Return CSng(enter)
    End Function

    ''' <summary>
    ''' Narrows [enter, leave] to the parameters where start + delta·s lies in [low, high]. False
    ''' when motion parallel to the slab stays outside it.
    ''' </summary>
    Private Shared Function ClipSlab(ByVal start As Double, ByVal delta As Double, ByVal low As Double, ByVal high As Double, ByRef enter As Double, ByRef leave As Double) As Boolean
        If delta = 0.0 Then Return start >= low AndAlso start <= high
        Dim first As Double = (low - start) / delta
        Dim second As Double = (high - start) / delta
        If first > second Then
            Dim swap As Double = first
            first = second
            second = swap
        End If
        If first > enter Then enter = first
        If second < leave Then leave = second
        Return True
    End Function
End Class
