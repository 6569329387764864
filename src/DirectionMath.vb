' Builds the rotation that takes Vector3.Forward onto a unit direction, using the acos-derived
' angle about their cross product.
Imports Microsoft.Xna.Framework

Friend Module DirectionMath
    Public Function CreateRotation(ByVal target As Vector3) As Matrix
        Dim diff As Single = CSng(Math.Acos(Vector3.Dot(Vector3.Forward, target)))
        Dim axis As Vector3 = Vector3.Normalize(Vector3.Cross(Vector3.Forward, target))
        If Single.IsNaN(axis.X) Then axis = Vector3.Left
        Return Matrix.CreateFromAxisAngle(axis, diff)
    End Function
End Module
