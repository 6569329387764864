''' <summary>
''' The elevations behind a Scene, one per column and row, all 0 until set. TerrainChunk builds one
''' vertex per entry, so a layout of w columns spans w - 1 cells.
''' </summary>
Friend NotInheritable Class GridLayout
    Private _width As Integer
    Private _depth As Integer
    Private _elevations(,) As Single

    Friend Sub New(ByVal columns As Integer, ByVal rows As Integer)
        _width = columns
        _depth = rows
        _elevations = New Single(columns - 1, rows - 1) {}
    End Sub

    Friend Function GetWidth() As Integer
        Return _width
    End Function

    Friend Function GetDepth() As Integer
        Return _depth
    End Function

    Friend Function GetElevation(ByVal x As Integer, ByVal z As Integer) As Single
        Return _elevations(x, z)
    End Function
End Class
