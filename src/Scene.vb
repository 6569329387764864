Imports Microsoft.Xna.Framework
Imports Microsoft.Xna.Framework.Graphics

''' <summary>
''' The terrain of a TileMap: its elevation layout, cut into TerrainChunks that are drawn with one
''' BasicEffect.
''' </summary>
Friend NotInheritable Class Scene
    Public TerrainEffect As BasicEffect
    Private _map As TileMap
    Private _layout As GridLayout
    Private _chunks As New List(Of TerrainChunk)

    ''' <summary>
    ''' Cells per chunk side, so a chunk has at most 17 by 17 vertices and stays far below the
    ''' 16-bit index limit that TerrainChunk.BuildIndices has.
    ''' </summary>
    Private Const ChunkCells As Integer = 16

    Friend Sub New(ByVal map As TileMap, ByVal layout As GridLayout)
        _map = map
        _layout = layout
        TerrainEffect = New BasicEffect(map.Context.GraphicsDevice, Nothing)
        TerrainEffect.TextureEnabled = True
    End Sub

    Friend Function GetWidth() As Single
        Return _layout.GetWidth() * _map.GetCellWidth()
    End Function

    Friend Function GetDepth() As Single
        Return _layout.GetDepth() * _map.GetCellHeight()
    End Function

    Friend Function GetLayout() As GridLayout
        Return _layout
    End Function

    ''' <summary>
    ''' Chunks whose overlay is out of date render it first. RenderOverlay clears the back buffer, so
    ''' this must come before anything else is drawn in the frame. gameTime is not used.
    ''' </summary>
    Friend Sub Draw(ByVal gameTime As GameTime, ByVal camera As Camera2)
        For Each chunk As TerrainChunk In _chunks
            If chunk.IsDirty() Then chunk.RenderOverlay()
        Next
        TerrainEffect.View = camera.View()
        TerrainEffect.Projection = camera.Projection()
        Dim frustum As BoundingFrustum = camera.GetFrustum()
        For Each chunk As TerrainChunk In _chunks
            If frustum.Intersects(chunk.GetBounds()) Then chunk.Draw(TerrainEffect, camera)
        Next
    End Sub

    ''' <summary>
    ''' Cuts the layout into new chunks. Neighbouring chunks share their edge vertices: with 40
    ''' columns the chunks take vertex columns 0-16, 16-32 and 32-39.
    ''' </summary>
    Friend Sub Rebuild()
        _chunks.Clear()
        For left As Integer = 0 To _layout.GetWidth() - 2 Step ChunkCells
            For top As Integer = 0 To _layout.GetDepth() - 2 Step ChunkCells
                Dim chunk As New TerrainChunk(_map)
                chunk.Build(Matrix.Identity, left, top, Math.Min(left + ChunkCells, _layout.GetWidth() - 1), Math.Min(top + ChunkCells, _layout.GetDepth() - 1))
                _chunks.Add(chunk)
            Next
        Next
    End Sub
End Class
