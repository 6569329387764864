' Turns a rectangle of tile-map cells into a textured triangle mesh in GPU buffers, plus an
' overlay texture painted from the tiles' own textures. Build must run before Draw or
' GetTriangleVertices. It fixes the cell window, fills vertices (finding the height range on the
' way), uploads vertex and index buffers, then moves the bounds to world space. RenderOverlay
' paints tiles onto the back buffer, resolves it into the texture Draw binds, and clears the flag
' MarkDirty sets.
Imports Microsoft.Xna.Framework
Imports Microsoft.Xna.Framework.Graphics

Friend NotInheritable Class TerrainChunk
    Private _map As TileMap
    Private _bounds As BoundingBox
    Private _vertices As VertexPositionNormalTexture()
    Private _indices As Short()
    Private _vertexBuffer As VertexBuffer
    Private _indexBuffer As IndexBuffer
    Private _width As Integer
    Private _height As Integer
    Private _left As Integer
    Private _top As Integer
    Private _texture As Texture2D
    Private _resolveTexture As ResolveTexture2D
    ''' <summary>
    ''' A new chunk reports dirty until its first RenderOverlay.
    ''' </summary>
    Private _dirty As Boolean = True
    Private _minimapDirty As Boolean = True

    Public Sub New(ByVal aMap As TileMap)
        _map = aMap
        _bounds = New BoundingBox()

    End Sub

    Public Function GetBounds() As BoundingBox
        Return _bounds

    End Function

    Friend Function Contains(ByVal aCell As GridCell) As Boolean
        ' Half-open test: a column is inside for _left up to _left + _width - 1.
        Dim result As Boolean = aCell.GetColumn() >= _left AndAlso aCell.GetRow() >= _top AndAlso aCell.GetColumn() < _left + _width AndAlso aCell.GetRow() < _top + _height
        Return result

    End Function

    Friend Function ContainsCell(ByVal aX As Integer, ByVal aZ As Integer) As Boolean
        ' Unlike Contains, the upper bounds here are inclusive: with _left 0 and _width 16, x 16
        ' passes here but not in Contains.
        Dim result As Boolean = aX >= _left AndAlso aZ >= _top AndAlso aX <= _left + _width AndAlso Not (aZ > _top + _height)
        Return result

    End Function

    Public Sub Build(ByVal aWorld As Matrix, ByVal aMinX As Integer, ByVal aMinZ As Integer, ByVal aMaxX As Integer, ByVal aMaxZ As Integer)
        ' aMaxX and aMaxZ are inclusive, so 0 to 16 gives 17 vertex columns and 16 quads. X and Z
        ' bounds are set in map space here, BuildVertices adds the Y range, and only then are both
        ' corners transformed by aWorld; Max X lies one cell past the last vertex column.
        _width = aMaxX - aMinX + 1
        _height = aMaxZ - aMinZ + 1
        _left = aMinX
        _top = aMinZ
        _bounds.Min.X = aMinX * _map.GetCellWidth()
        _bounds.Min.Z = aMinZ * _map.GetCellHeight()
        _bounds.Max.X = (aMinX + _width) * _map.GetCellWidth()
        _bounds.Max.Z = (aMinZ + _height) * _map.GetCellHeight()
        BuildVertices()
        _vertexBuffer = New VertexBuffer(_map.Context.GraphicsDevice, VertexPositionNormalTexture.SizeInBytes * _vertices.Length, BufferUsage.WriteOnly)
        _vertexBuffer.SetData(Of VertexPositionNormalTexture)(_vertices)
        BuildIndices()
        ' Two bytes per 16-bit index. Indices go through CShort, which overflows once _width *
        ' _height exceeds 32768.
        _indexBuffer = New IndexBuffer(_map.Context.GraphicsDevice, 2 * _indices.Length, BufferUsage.WriteOnly, IndexElementSize.SixteenBits)
        _indexBuffer.SetData(Of Short)(_indices)
        _bounds.Min = Vector3.Transform(_bounds.Min, aWorld)
        _bounds.Max = Vector3.Transform(_bounds.Max, aWorld)

    End Sub

    Private Function GetQuadsX() As Integer
        Return _width - 1

    End Function

    Private Function GetQuadsZ() As Integer
        Return _height - 1

    End Function

    ''' <summary>
    ''' Vertices run row by row, z outer and x inner, so cell (x, z) sits at (z - _top) * _width +
    ''' (x - _left), the layout BuildIndices assumes. X and Z are jittered per cell by _map.Bounds
    ''' but elevation is not, and texture coordinates reach (_width - 1) / _width, never 1.
    ''' </summary>
    Private Sub BuildVertices()
        Dim index As Integer = 0
        ' Starting at the extremes makes the first elevation both min and max.
        _bounds.Min.Y = Single.MaxValue
        _bounds.Max.Y = Single.MinValue
        _vertices = New VertexPositionNormalTexture(_width * _height - 1) {}
        For z As Integer = _top To _top + _height - 1
            For x As Integer = _left To _left + _width - 1
                Dim elevation As Single = _map.GetScene().GetLayout().GetElevation(x, z)
                If elevation < _bounds.Min.Y Then
                    _bounds.Min.Y = elevation
                End If
                If elevation > _bounds.Max.Y Then
                    _bounds.Max.Y = elevation
                End If
                Dim position As New Vector3(x * _map.GetCellWidth() + _map.Bounds.RandomX(x, z), elevation, z * _map.GetCellHeight() + _map.Bounds.RandomY(x, z))
                Dim normal As Vector3
                CalculateNormal(_map.GetScene().GetLayout(), x, z, normal)
                _vertices(index) = New VertexPositionNormalTexture(position, normal, New Vector2(CSng(x - _left) / CSng(_width), CSng(z - _top) / CSng(_height)))
                index += 1
                ' Logs a message when a vertex lands exactly on the origin.
                If position = Vector3.Zero Then
                    Console.WriteLine(StringResolver.Lookup(1016173086))
                End If
            Next
        Next

    End Sub

    ''' <summary>
    ''' Each quad gets two triangles, (top-left, top-right, bottom-left) and (top-right,
    ''' bottom-right, bottom-left); with _width 3 the first quad yields 0, 1, 3 and 1, 4, 3.
    ''' </summary>
    Private Sub BuildIndices()
        _indices = New Short(6 * GetQuadsX() * GetQuadsZ() - 1) {}
        Dim index As Integer = 0
        For z As Integer = 0 To GetQuadsZ() - 1
            For x As Integer = 0 To GetQuadsX() - 1
                _indices(index) = CShort(z * _width + x)
                index += 1
                _indices(index) = CShort(z * _width + x + 1)
                index += 1
                _indices(index) = CShort((z + 1) * _width + x)
                index += 1
                _indices(index) = CShort(z * _width + x + 1)
                index += 1
                _indices(index) = CShort((z + 1) * _width + x + 1)
                index += 1
                _indices(index) = CShort((z + 1) * _width + x)
                index += 1
            Next
        Next

    End Sub

    ''' <summary>
    ''' Averages the cross products of up to four corner triangles around the cell, using grid
    ''' indices for X and Z rather than jittered, cell-sized positions; a quadrant counts only when
    ''' both its neighbours lie inside the layout. On flat ground each term is (0, -1, 0), so the
    ''' result is (0, -1, 0); on slopes the average is not rescaled to unit length.
    ''' </summary>
    Private Sub CalculateNormal(ByVal aLayout As GridLayout, ByVal aX As Integer, ByVal aZ As Integer, ByRef aNormal As Vector3)
        Dim layoutWidth As Integer = aLayout.GetWidth()
        Dim layoutDepth As Integer = aLayout.GetDepth()
        Dim sum As Vector3 = Vector3.Zero
        Dim count As Integer = 0
        Dim hasBack As Boolean = False
        Dim hasFront As Boolean = False
        Dim hasLeft As Boolean = False
        Dim hasRight As Boolean = False
        Dim center As New Vector3(CSng(aX), aLayout.GetElevation(aX, aZ), CSng(aZ))
        If aX > 0 Then
            hasLeft = True
        End If
        If aX < layoutWidth - 1 Then
            hasRight = True
        End If
        If aZ > 0 Then
            hasBack = True
        End If
        If aZ < layoutDepth - 1 Then
            hasFront = True
        End If
        Dim neighbourA, neighbourB, edgeA, edgeB, cross As Vector3
        If hasBack Then
            If hasLeft Then
                neighbourA = New Vector3(CSng(aX - 1), aLayout.GetElevation(aX - 1, aZ), CSng(aZ))
                neighbourB = New Vector3(CSng(aX - 1), aLayout.GetElevation(aX - 1, aZ - 1), CSng(aZ - 1))
                edgeA = neighbourA - center
                edgeB = neighbourB - neighbourA
                cross = Vector3.Cross(edgeA, edgeB)
                sum += cross
                count += 1
            End If
        End If
        If hasBack Then
            If hasRight Then
                neighbourA = New Vector3(CSng(aX), aLayout.GetElevation(aX, aZ - 1), CSng(aZ - 1))
                neighbourB = New Vector3(CSng(aX + 1), aLayout.GetElevation(aX + 1, aZ - 1), CSng(aZ - 1))
                edgeA = neighbourA - center
                edgeB = neighbourB - neighbourA
                cross = Vector3.Cross(edgeA, edgeB)
                sum += cross
                count += 1
            End If
        End If
        If hasFront Then
            If hasRight Then
                neighbourA = New Vector3(CSng(aX + 1), aLayout.GetElevation(aX + 1, aZ), CSng(aZ))
                neighbourB = New Vector3(CSng(aX + 1), aLayout.GetElevation(aX + 1, aZ + 1), CSng(aZ + 1))
                edgeA = neighbourA - center
                edgeB = neighbourB - neighbourA
                cross = Vector3.Cross(edgeA, edgeB)
                sum += cross
                count += 1
            End If
        End If
        If hasFront Then
            If hasLeft Then
                neighbourA = New Vector3(CSng(aX), aLayout.GetElevation(aX, aZ + 1), CSng(aZ + 1))
                neighbourB = New Vector3(CSng(aX - 1), aLayout.GetElevation(aX - 1, aZ + 1), CSng(aZ + 1))
                edgeA = neighbourA - center
                edgeB = neighbourB - neighbourA
                cross = Vector3.Cross(edgeA, edgeB)
                sum += cross
                count += 1
            End If
        End If
        aNormal = sum / CSng(count)

    End Sub

    ''' <summary>
    ''' Binds this chunk's buffers in each effect pass and draws _indices.Length \ 3 triangles, two
    ''' per quad.
    ''' </summary>
    Public Sub Draw(ByVal aEffect As BasicEffect, ByVal aCamera As Camera2)
        aEffect.Texture = _texture
        aEffect.Begin(SaveStateMode.None)
        For Each pass As EffectPass In aEffect.CurrentTechnique.Passes
            pass.Begin()
            aCamera.Host().GraphicsDevice.Vertices(0).SetSource(_vertexBuffer, 0, VertexPositionNormalTexture.SizeInBytes)
            aCamera.Host().GraphicsDevice.Indices = _indexBuffer
            aCamera.Host().GraphicsDevice.DrawIndexedPrimitives(PrimitiveType.TriangleList, 0, 0, _vertices.Length, 0, _indices.Length \ 3)
            pass.End()
        Next
        aEffect.End()

    End Sub

    Friend Function GetTriangleVertices() As List(Of Vector3)
        ' Expands the index list into positions, three consecutive entries per triangle, in map
        ' space and not transformed by aWorld.
        Dim result As New List(Of Vector3)(_indices.Length)
        For i As Integer = 0 To _indices.Length - 1
            result.Add(_vertices(_indices(i)).Position)
        Next
        Return result

    End Function

    Public Sub MarkDirty()
        _dirty = True

    End Sub

    Public Function IsDirty() As Boolean
        Return _dirty

    End Function

    ''' <summary>
    ''' Uses the back buffer as a scratch canvas that is cleared, drawn with tiles in a grid of
    ''' _width by _height screen cells, then resolved into _texture. Each tile is stretched to 2.333
    ''' cells and shifted back a third of a cell so that neighbours overlap. With a 1024-pixel back
    ''' buffer and _width 16 a cell is 64 pixels, so the tile at local x 2 starts at 106 and is 149
    ''' wide.
    ''' </summary>
    Public Sub RenderOverlay()
        Dim host As DebugDrawGame = _map.Context
        Dim cellSize As New Vector2(CSng(host.GetBackBufferWidth()) / CSng(_width), CSng(host.GetBackBufferHeight()) / CSng(_height))
        Dim recreate As Boolean = False
        ' The resolve target is made once, at the back buffer's size and format at that moment.
        If _resolveTexture Is Nothing Then
            recreate = True
        End If
        If recreate Then
            If _resolveTexture IsNot Nothing Then
                _resolveTexture.Dispose()
            End If
            _resolveTexture = New ResolveTexture2D(host.GraphicsDevice, host.GetBackBufferWidth(), host.GetBackBufferHeight(), 1, _map.Context.GraphicsDevice.PresentationParameters.BackBufferFormat)
        End If
        host.GraphicsDevice.Clear(Color.Black)
        host.ShapeBatch.Begin(SpriteBlendMode.AlphaBlend, SpriteSortMode.Deferred, SaveStateMode.SaveState)
        ' Starting one cell before _left and _top includes the left and top neighbours, whose
        ' stretched tiles reach into this chunk.
        For x As Integer = _left - 1 To _left + _width - 1
            For z As Integer = _top - 1 To _top + _height - 1
                If _map.IsInside(x, z) AndAlso _map.GetTile(x, z).GetTileTexture() IsNot Nothing Then
                    Dim localX As Integer = x - _left
                    Dim localZ As Integer = z - _top
                    Dim destination As New Rectangle(CInt(Fix(localX * cellSize.X - cellSize.X * 0.333F)), CInt(Fix(localZ * cellSize.Y - cellSize.Y * 0.333F)), CInt(Fix(cellSize.X * 2.333F)), CInt(Fix(cellSize.Y * 2.333F)))
                    host.ShapeBatch.Draw(_map.GetTile(x, z).GetTileTexture().GetTexture(), destination, Color.White)
                End If
            Next
        Next
        host.ShapeBatch.End()
        Alneren.XNA.Graphics.CModel.SetAlphaRenderState(host.GraphicsDevice)
        host.GraphicsDevice.ResolveBackBuffer(_resolveTexture, 0)
        _texture = _resolveTexture
        ' The resolved texture is made opaque before Draw uses it, and the chunk then stops
        ' reporting dirty.
        TextureTools.MakeOpaque(_texture)
        _dirty = False

    End Sub

    Friend Sub MarkMinimapDirty()
        _minimapDirty = True

    End Sub

    Private NotInheritable Class HashCodeComparer
        Implements IComparer(Of GridCell)

        Private Function Compare(ByVal aFirst As GridCell, ByVal aSecond As GridCell) As Integer Implements IComparer(Of GridCell).Compare
            ' Orders cells by their tile texture's hash code, so a sort puts cells with equal hash
            ' codes next to each other.
            Return aFirst.GetTileTexture().GetHashCode().CompareTo(aSecond.GetTileTexture().GetHashCode())

        End Function

    End Class

End Class
