Imports Microsoft.Xna.Framework

Friend Module GeometryHelper
    ''' <summary>
    ''' A new matrix holding the absolute value of every element, as the separating axis test
    ''' needs for projecting half extents.
    ''' </summary>
    Public Function AbsoluteElements(ByVal source As Matrix3x3) As Matrix3x3
        Dim result As Matrix3x3 = New Matrix3x3(source)
        For row As Integer = 0 To 2
            For column As Integer = 0 To 2
                result.SetElement(row, column, Math.Abs(source.GetElement(row, column)))
            Next
        Next
        Return result
    End Function
End Module
