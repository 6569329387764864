Imports Microsoft.Xna.Framework

Friend Module PointMath
    ''' <summary>
    ''' Straight-line distance between two integer points; (0,0) to (3,4) gives 5.
    ''' </summary>
    Public Function Distance(ByVal first As Point, ByVal second As Point) As Double
        ' Converting to Double before subtracting keeps far-apart coordinates from overflowing
        ' Integer arithmetic.
        Dim deltaX As Double = CDbl(second.X) - CDbl(first.X)
        Dim deltaY As Double = CDbl(second.Y) - CDbl(first.Y)
        Return Math.Sqrt(deltaX * deltaX + deltaY * deltaY)
    End Function
End Module
