' Draws many textured point sprites, grouped by texture. Each texture gets one TextureBatch, which
' holds a packed InstanceVertex array and the list of pooled BatchedSprite objects; the sprite at
' list position k owns vertex k and reads and writes it through its _index. Spawning goes from
' renderer to batch to PoolableObject.Create, whose Initialize hook binds the sprite to its slot.
' UpdateAll ticks every sprite and DrawAll renders each batch as a point list. Removal shifts
' later vertices and indices down so the array stays packed.
Imports Microsoft.Xna.Framework
Imports Microsoft.Xna.Framework.Graphics

Friend NotInheritable Class InstancedSpriteRenderer

    Private _game As DebugDrawGame
    ''' <summary>
    ''' Shared by every renderer: each TextureBatch reads these in Draw, and each new renderer
    ''' overwrites them for all existing ones.
    ''' </summary>
    Private Shared _vertexDeclaration As VertexDeclaration
    Private Shared _effect As Effect
    ''' <summary>
    ''' One Random for all sprites of this renderer, handed out through BatchedSprite.GetRandom.
    ''' </summary>
    Friend _random As New Random()

    ''' <summary>
    ''' The dictionary finds a texture's batch, and the list keeps the batches in creation order for
    ''' updating, drawing and clearing. Each new batch goes into both, and neither ever drops one.
    ''' </summary>
    Private billBoardDictionary As New Dictionary(Of Texture2D, TextureBatch)
    Private billBoardList As New List(Of TextureBatch)

    Public Sub New(ByVal game As DebugDrawGame, ByVal effectName As String)
        _game = game
        _effect = game.Content.Load(Of Effect)(effectName)
        _vertexDeclaration = New VertexDeclaration(game.GraphicsDevice, InstanceVertex.Elements)
    End Sub

    Public Sub Spawn(Of T As {New, BatchedSprite})(ByVal text As Texture2D, _
            ByVal pos As Vector3, ByVal extraConstructorData As Object())
        SpawnInBatch(Of T)(1, text, pos, extraConstructorData)
    End Sub

    Public Sub SpawnInBatch(Of T As {New, BatchedSprite})(ByVal amount As Integer, _
            ByVal text As Texture2D, ByVal pos As Vector3, ByVal extraConstructorData As Object())
        Dim bb As TextureBatch

        ' The first spawn with a texture creates its batch. Later spawns with the same texture
        ' object reuse it.
        If billBoardDictionary.TryGetValue(text, bb) = False Then
            bb = New TextureBatch(_game, Me, text)
            billBoardDictionary.Add(text, bb)
            billBoardList.Add(bb)
        End If

        bb.SpawnMany(Of T)(amount, pos, extraConstructorData)
    End Sub

    Public Sub UpdateAll()
        Dim q As Integer = 0
        ' Count is read on every pass, so a batch created during this loop, such as by a sprite
        ' spawning with a new texture, is also updated in this call.
        Do While q < billBoardList.Count
            billBoardList.Item(q).UpdateInstances()
            q += 1
        Loop
    End Sub

    Public Sub DrawAll(ByVal cam As Camera2)
        Dim q As Integer = 0
        Do While q < billBoardList.Count
            billBoardList.Item(q).Draw(cam)
            q += 1
        Loop
    End Sub

    Public Sub ClearAll()
        Dim q As Integer = 0
        Do While q < billBoardList.Count
            billBoardList.Item(q).RemoveAll()
            q += 1
        Loop
    End Sub

    Public Class BatchedSprite
        Inherits PoolableObject

        Private _batch As TextureBatch
        Friend _index As Integer = -1

        ''' <summary>
        ''' args comes from TextureBatch.AddInstance as batch, slot index, position, then the
        ''' caller's own arguments. _batch and _index must be set first because the setters write
        ''' through them. White and scale 64 are applied before Configure, so a subclass can
        ''' override them.
        ''' </summary>
        Protected NotOverridable Overrides Sub Initialize(ByRef succeeded As Boolean, ByVal args As Object())
            _batch = DirectCast(args(0), TextureBatch)
            _index = DirectCast(args(1), Integer)
            SetPosition(DirectCast(args(2), Vector3))
            SetColor(Color.White)
            _batch._vertices(_index).SetScale(64.0F)
            Configure(DirectCast(args(3), Object()))
        End Sub

        ''' <summary>
        ''' After release the sprite is detached and IsActive returns False. The accessors below
        ''' need an attached batch, so they are only valid while the sprite is active.
        ''' </summary>
        Protected NotOverridable Overrides Sub OnReleased()
            _batch = Nothing
            _index = -1
        End Sub

        Public Function IsActive() As Boolean
            Return Not _batch Is Nothing
        End Function

        Public Overridable Sub Configure(ByVal args As Object())
        End Sub

        Public Overridable Sub Tick()
        End Sub

        ''' <summary>
        ''' OnRemoving runs while the sprite is still attached, so an override can still read its
        ''' position or colour. RemoveAt then shifts later sprites and releases this one.
        ''' </summary>
        Public Sub Remove()
            OnRemoving()
            _batch.RemoveAt(_index)
        End Sub

        Public Overridable Sub OnRemoving()
        End Sub

        Public Function GetPosition() As Vector3
            Return _batch._vertices(_index).Position
        End Function

        Public Sub SetPosition(ByVal value As Vector3)
            _batch._vertices(_index).Position = value
        End Sub

        Public Function GetColor() As Color
            Return _batch._vertices(_index).Color
        End Function

        Public Sub SetColor(ByVal value As Color)
            _batch._vertices(_index).Color = value
        End Sub

        Public Function GetScale() As Single
            Return _batch._vertices(_index).GetScale()
        End Function

        Public Sub SetScale(ByVal value As Single)
            _batch._vertices(_index).SetScale(value)
        End Sub

        Public Function GetRandom() As Random
            Return _batch._owner._random
        End Function

        Public Function GetTexture() As Texture2D
            Return _batch._texture
        End Function

        ''' <summary>
        ''' The child is spawned before Remove because GetPosition needs the batch. If the texture
        ''' is this sprite's own, the child is appended and then moves down one slot when this
        ''' sprite is removed.
        ''' </summary>
        Public Sub SpawnChild(Of T As {New, BatchedSprite})(ByVal texture As Texture2D, ByVal args As Object())
            _batch._owner.Spawn(Of T)(texture, GetPosition(), args)
            Remove()
        End Sub

        Public Function GetRenderer() As InstancedSpriteRenderer
            Return _batch._owner
        End Function

    End Class

    Private NotInheritable Class TextureBatch

        Private _game As DebugDrawGame
        Friend _owner As InstancedSpriteRenderer
        Friend _texture As Texture2D
        ''' <summary>
        ''' Starts empty. Its length is capacity, not the sprite count, and only the first
        ''' _sprites.Count entries are drawn.
        ''' </summary>
        Friend _vertices As InstanceVertex() = New InstanceVertex(-1) {}
        Private _sprites As New List(Of BatchedSprite)

        Friend Sub New(ByVal game As DebugDrawGame, ByVal owner As InstancedSpriteRenderer, ByVal texture As Texture2D)
            Init(game, owner, texture)
        End Sub

        Private Sub Init(ByVal game As DebugDrawGame, ByVal owner As InstancedSpriteRenderer, ByVal texture As Texture2D)
            _game = game
            _owner = owner
            _texture = texture
        End Sub

        Public Sub AddInstance(Of T As {New, BatchedSprite})(ByVal pos As Vector3, ByVal args As Object())
            ' The new sprite takes the next slot. Capacity grows before Create because Initialize
            ' writes position, colour and scale into _vertices(index), overwriting whatever a
            ' removed sprite left there.
            Dim index As Integer = _sprites.Count
            EnsureCapacity(index + 1)
            Dim initArgs(3) As Object
            initArgs(0) = Me
            initArgs(1) = index
            initArgs(2) = pos
            initArgs(3) = args
            Dim sprite As BatchedSprite = DirectCast(PoolableObject.Create(Of T)(initArgs), BatchedSprite)
            _sprites.Add(sprite)
        End Sub

        Public Sub SpawnMany(Of T As {New, BatchedSprite})(ByVal amount As Integer, ByVal pos As Vector3, ByVal args As Object())
            For i As Integer = 0 To amount - 1
                AddInstance(Of T)(pos, args)
            Next
        End Sub

        Friend Sub RemoveAt(ByVal index As Integer)
            ' Keeps the array packed. Example: with 5 sprites, removing index 1 renumbers sprites
            ' 2 to 4 as 1 to 3 and copies their 3 vertices one place down. Removing the last index
            ' needs no shift.
            If index < _sprites.Count - 1 Then
                For i As Integer = index + 1 To _sprites.Count - 1
                    _sprites(i)._index -= 1
                Next
                Array.Copy(_vertices, index + 1, _vertices, index, _sprites.Count - index - 1)
            End If
            _sprites(index).Release()
            _sprites.RemoveAt(index)
        End Sub

        Friend Sub RemoveAll()
            ' Removes from the end, so no shifting is needed. This path calls Release but never
            ' OnRemoving.
            While _sprites.Count > 0
                RemoveAt(_sprites.Count - 1)
            End While
        End Sub

        Private Sub EnsureCapacity(ByVal required As Integer)
            If _vertices.Length >= required Then
                Return
            End If
            ' Doubles the length, starting from 4 when empty: 0, 4, 8, 16 and so on. One step is
            ' enough because AddInstance asks for only one more slot at a time.
            Dim newSize As Integer = _vertices.Length * 2
            If newSize = 0 Then
                newSize = 4
            End If
            Dim larger(newSize - 1) As InstanceVertex
            Array.Copy(_vertices, larger, _vertices.Length)
            _vertices = larger
        End Sub

        Public Sub UpdateInstances()
            ' Walks backwards, so a sprite that removes itself in Tick only shifts entries already
            ' ticked. Sprites appended during the loop wait for the next update.
            For i As Integer = _sprites.Count - 1 To 0 Step -1
                _sprites(i).Tick()
            Next
        End Sub

        Public Sub Draw(ByVal camera As Camera2)
            If _sprites.Count = 0 Then
                Return
            End If

            Dim oldPointSpriteEnable As Boolean = _game.GraphicsDevice.RenderState.PointSpriteEnable
            Dim oldPointSize As Single = _game.GraphicsDevice.RenderState.PointSize
            Dim oldAlphaBlendEnable As Boolean = _game.GraphicsDevice.RenderState.AlphaBlendEnable
            Dim oldDestinationBlend As Blend = _game.GraphicsDevice.RenderState.DestinationBlend
            Dim oldDepthBufferWriteEnable As Boolean = _game.GraphicsDevice.RenderState.DepthBufferWriteEnable

            ' The alpha test with reference 0 and Greater drops fully transparent pixels, and
            ' blending mixes source alpha over inverse source alpha. Depth writes are off, so
            ' overlapping sprites don't block each other through the depth buffer.
            _game.GraphicsDevice.RenderState.AlphaTestEnable = True
            _game.GraphicsDevice.RenderState.SourceBlend = Blend.SourceAlpha
            _game.GraphicsDevice.RenderState.AlphaSourceBlend = Blend.SourceAlpha
            _game.GraphicsDevice.RenderState.ReferenceAlpha = 0
            _game.GraphicsDevice.RenderState.AlphaBlendOperation = BlendFunction.Add
            _game.GraphicsDevice.RenderState.AlphaFunction = CompareFunction.Greater
            _game.GraphicsDevice.RenderState.AlphaDestinationBlend = Blend.Zero
            _game.GraphicsDevice.RenderState.AlphaSourceBlend = Blend.One
            _game.GraphicsDevice.RenderState.PointSpriteEnable = True
            _game.GraphicsDevice.RenderState.AlphaBlendEnable = True
            _game.GraphicsDevice.RenderState.DestinationBlend = Blend.InverseSourceAlpha
            _game.GraphicsDevice.RenderState.DepthBufferWriteEnable = False
            _game.GraphicsDevice.VertexDeclaration = InstancedSpriteRenderer._vertexDeclaration

            ' View times projection, in that order, because XNA matrices transform row vectors.
            Dim viewProjection As Matrix = camera.View() * camera.Projection()
            InstancedSpriteRenderer._effect.Parameters("").SetValue(camera.Projection())
            InstancedSpriteRenderer._effect.Parameters("").SetValue(_game.GraphicsDevice.Viewport.Height)
            InstancedSpriteRenderer._effect.Parameters("").SetValue(viewProjection)
            InstancedSpriteRenderer._effect.Parameters("").SetValue(_texture)

            InstancedSpriteRenderer._effect.Begin()
            ' Every pass draws the same live range of _vertices. The split below changes only how
            ' many calls that takes.
            For p As Integer = 0 To InstancedSpriteRenderer._effect.CurrentTechnique.Passes.Count - 1
                InstancedSpriteRenderer._effect.CurrentTechnique.Passes(p).Begin()
                ' This tests the array capacity, and at least three sprites so no range is empty.
                ' The three ranges cover all sprites without overlap. Example: 10000 sprites draw
                ' 3333 from 0, 3333 from 3333, and 3334 from 6666.
                If _vertices.Length >= 15000 AndAlso _sprites.Count >= 3 Then
                    _game.GraphicsDevice.DrawUserPrimitives(Of InstanceVertex)(PrimitiveType.PointList, _vertices, 0, _sprites.Count \ 3)
                    _game.GraphicsDevice.DrawUserPrimitives(Of InstanceVertex)(PrimitiveType.PointList, _vertices, _sprites.Count \ 3, _sprites.Count \ 3)
                    _game.GraphicsDevice.DrawUserPrimitives(Of InstanceVertex)(PrimitiveType.PointList, _vertices, 2 * _sprites.Count \ 3, _sprites.Count - 2 * _sprites.Count \ 3)
                Else
                    _game.GraphicsDevice.DrawUserPrimitives(Of InstanceVertex)(PrimitiveType.PointList, _vertices, 0, _sprites.Count)
                End If
                InstancedSpriteRenderer._effect.CurrentTechnique.Passes(p).End()
            Next
            InstancedSpriteRenderer._effect.End()

            ' Puts back the saved states, so later drawing doesn't inherit point sprites, blending
            ' or disabled depth writes.
            _game.GraphicsDevice.RenderState.PointSpriteEnable = oldPointSpriteEnable
            _game.GraphicsDevice.RenderState.AlphaBlendEnable = oldAlphaBlendEnable
            _game.GraphicsDevice.RenderState.DestinationBlend = oldDestinationBlend
            _game.GraphicsDevice.RenderState.DepthBufferWriteEnable = oldDepthBufferWriteEnable
        End Sub

    End Class

    ''' <summary>
    ''' One sprite's vertex: a 12-byte position, a 4-byte colour and a 16-byte scale vector, 32
    ''' bytes in all, matching GetStride and the offsets in Elements.
    ''' </summary>
    Friend Structure InstanceVertex

        Public Position As Vector3
        Public Color As Color
        Public ScaleData As Vector4

        Public Sub New(ByVal pos As Vector3, ByVal clr As Color, ByVal size As Single)
            Me.Position = pos
            Me.Color = clr
            ScaleData = New Vector4(size, size, size, size)
        End Sub

        ''' <summary>
        ''' ScaleData reaches the shader as texture coordinate 0 at byte offset 16, after the
        ''' position at 0 and the colour at 12.
        ''' </summary>
        Public Shared ReadOnly Elements As VertexElement() = New VertexElement() { _
                    New VertexElement(0, _
                                      0, _
                                      VertexElementFormat.Vector3, _
                                      VertexElementMethod.Default, _
                                      VertexElementUsage.Position, 0), _
                    New VertexElement(0, _
                                      12, _
                                      VertexElementFormat.Color, _
                                      VertexElementMethod.Default, _
                                      VertexElementUsage.Color, 0), _
                    New VertexElement(0, _
                                      16, _
                                      VertexElementFormat.Vector4, _
                                      VertexElementMethod.Default, _
                                      VertexElementUsage.TextureCoordinate, 0)}

        Public Function GetScale() As Single
            Return ScaleData.X
        End Function

        ''' <summary>
        ''' Writes the same size into all four components. GetScale reads only X.
        ''' </summary>
        Public Sub SetScale(ByVal value As Single)
            ScaleData.X = value
            ScaleData.Y = value
            ScaleData.Z = value
            ScaleData.W = value
        End Sub

        Public Shared Function GetStride() As Integer
            Return 32
        End Function

        Public Shared Operator <>(ByVal left As InstanceVertex, ByVal right As InstanceVertex) As Boolean
            Return Not left = right
        End Operator

        ''' <summary>
        ''' Equality compares every field. The hash ORs the component hashes, so equal vertices
        ''' always get equal hashes.
        ''' </summary>
        Public Shared Operator =(ByVal left As InstanceVertex, ByVal right As InstanceVertex) As Boolean
            Return left.Position = right.Position AndAlso left.Color = right.Color AndAlso left.ScaleData = right.ScaleData
        End Operator

        Public Overrides Function Equals(ByVal obj As Object) As Boolean
            Return TypeOf obj Is InstanceVertex AndAlso Me = DirectCast(obj, InstanceVertex)
        End Function

        Public Overrides Function GetHashCode() As Integer
            Return Position.GetHashCode() Or _
                Color.GetHashCode() Or _
                GetScale().GetHashCode() Or _
                ScaleData.GetHashCode()
        End Function

        Public Overrides Function ToString() As String
            ToString = Position.ToString()
        End Function

    End Structure

End Class
