''' <summary>
''' One tile of a TileMap, at a column and row. Its texture stays Nothing until one is given, and
''' TerrainChunk.RenderOverlay leaves such tiles out.
''' </summary>
Friend NotInheritable Class GridCell
    Private _map As TileMap
    Private _column As Integer
    Private _row As Integer
    Private _texture As CachedTexture

    Friend Sub New(ByVal map As TileMap, ByVal column As Integer, ByVal row As Integer)
        _map = map
        _column = column
        _row = row
    End Sub

    Friend Function GetColumn() As Integer
        Return _column
    End Function

    Friend Function GetRow() As Integer
        Return _row
    End Function

    ''' <summary>
    ''' A texture with faded edges, drawn larger than the cell so that neighbouring tiles blend.
    ''' </summary>
    Friend Function GetTileTexture() As CachedTexture
        Return _texture
    End Function
End Class
