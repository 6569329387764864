' Holds a 3x3 single-precision matrix in a two-dimensional array. It can be built from a uniform
' scale, from the upper-left 3x3 of an XNA Matrix, or by copying another Matrix3x3, and it offers
' checked element access and row or column extraction as Vector3. The array is a reference, so
' plain assignment of the structure shares the same storage, while the copy constructor allocates
' its own.
Imports Microsoft.Xna.Framework

Friend Structure Matrix3x3
    Private m As Single(,)

    ''' <summary>
    ''' Off-diagonal entries stay 0 because a new array is zero-filled, so New Matrix3x3(2) gives 2
    ''' on the diagonal.
    ''' </summary>
    Public Sub New(ByVal scale As Single)
        m = New Single(2, 2) {}
        m(0, 0) = scale
        m(1, 1) = scale
        m(2, 2) = scale
    End Sub

    Public Sub New(ByVal source As Matrix)
        m = New Single(2, 2) {}

        m(0, 0) = source.M11
        m(0, 1) = source.M12
        m(0, 2) = source.M13

        m(1, 0) = source.M21
        m(1, 1) = source.M22
        m(1, 2) = source.M23

        m(2, 0) = source.M31
        m(2, 1) = source.M32
        m(2, 2) = source.M33
    End Sub

    Public Sub New(ByVal other As Matrix3x3)
        m = New Single(2, 2) {}

        m(0, 0) = other.GetElement(0, 0)
        m(0, 1) = other.GetElement(0, 1)
        m(0, 2) = other.GetElement(0, 2)

        m(1, 0) = other.GetElement(1, 0)
        m(1, 1) = other.GetElement(1, 1)
        m(1, 2) = other.GetElement(1, 2)

        m(2, 0) = other.GetElement(2, 0)
        m(2, 1) = other.GetElement(2, 1)
        m(2, 2) = other.GetElement(2, 2)
    End Sub

    ''' <summary>
    ''' Only the upper bound is checked here; negative indices still fail on the array access.
    ''' </summary>
    Public Function GetElement(ByVal rowIndex As Integer, ByVal columnIndex As Integer) As Single
        If rowIndex > 2 OrElse columnIndex > 2 Then
            Throw New IndexOutOfRangeException()
        End If
        Return m(rowIndex, columnIndex)
    End Function

    Public Sub SetElement(ByVal rowIndex As Integer, ByVal columnIndex As Integer, ByVal value As Single)
        If rowIndex > 2 OrElse columnIndex > 2 Then
            Throw New IndexOutOfRangeException()
        End If
        m(rowIndex, columnIndex) = value
    End Sub

    Public Function GetRow(ByVal rowIndex As Integer) As Vector3
        Return New Vector3(m(rowIndex, 0), m(rowIndex, 1), m(rowIndex, 2))
    End Function

    Public Function GetColumn(ByVal columnIndex As Integer) As Vector3
        Return New Vector3(m(0, columnIndex), m(1, columnIndex), m(2, columnIndex))
    End Function
End Structure
