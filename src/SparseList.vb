''' <summary>
''' Fixed-size array of optional slots that tracks the highest occupied slot, a lower bound on the
''' lowest occupied slot, and the first free slot. SetItem updates all three on every write, so
''' MaxIndex, MinIndex, HasFree and FirstFree answer without scanning.
''' </summary>
Friend NotInheritable Class SparseList(Of T0)
    Private array() As T0 = New T0() {}
    Private index As Integer = -1
    Private indexStart As Integer = 0
    Private firstOpenIndex As Integer = -1

    Public Sub New(ByVal size As Integer)
        ReDim array(size - 1)
        firstOpenIndex = 0
    End Sub

    Public Function UpperBound() As Integer
        Return array.GetUpperBound(0)
    End Function

    Public Function GetItem(ByVal slot As Integer) As T0
        Return array(slot)
    End Function

    Public Sub SetItem(ByVal slot As Integer, ByVal value As T0)
        array(slot) = value
        ' Example: in a size-4 list with slots 0 and 1 set, FirstFree is 2 and MaxIndex is 1;
        ' clearing slot 0 moves FirstFree to 0 and MinIndex to 1.
        If value Is Nothing Then
            Do While index > -1
                If array(index) Is Nothing Then index -= 1 Else Exit Do
            Loop
            Do While indexStart < array.Length
                If array(indexStart) Is Nothing Then indexStart += 1 Else Exit Do
            Loop
            firstOpenIndex = Math.Min(slot, firstOpenIndex)
        Else
            index = Math.Max(slot, index)
            indexStart = Math.Min(slot, indexStart)
            ' Filling the current first free slot walks forward to the next empty one, reaching
            ' array.Length when the array is full, which makes HasFree return False.
            Do While firstOpenIndex < array.Length
                If array(firstOpenIndex) Is Nothing Then Exit Do
                firstOpenIndex += 1
            Loop
        End If
    End Sub

    Public Sub Clear()
        For slot = 0 To UpperBound()
            SetItem(slot, Nothing)
        Next
    End Sub

    Public Function MaxIndex() As Integer
        Return index
    End Function

    Public Function MinIndex() As Integer
        Return indexStart
    End Function

    Public Function HasFree() As Boolean
        Return firstOpenIndex < array.Length
    End Function

    Public Function FirstFree() As Integer
        Return firstOpenIndex
    End Function

    Public Function CountOccupied() As Integer
        Dim count As Integer = 0
        ' Only MinIndex through MaxIndex is scanned; after Clear, MaxIndex is -1, so the count is
        ' 0.
        For slot = MinIndex() To MaxIndex()
            If GetItem(slot) IsNot Nothing Then count += 1
        Next
        Return count
    End Function
End Class
