' Supplies support code for the game: a camera-facing quad renderer, a grid path search over
' pooled nodes, a fixed-size particle emitter, a generic index-based object pool, keyboard edge
' detection and an instanced model with cached bounds. BillboardRenderer must be given a device
' through Initialize before any draw. After that, each draw method sizes and orients one shared
' unit quad and sends it through DrawPrimitive. ParticleEmitter is built on ObjectPool: each emit
' method checks the free count, acquires a slot and initializes its Spark, and UpdateAll returns
' finished sparks to the pool. PathSearch keeps its open and closed sets in module-level fields,
' so every search in the program shares them.
Imports Microsoft.Xna.Framework
Imports Microsoft.Xna.Framework.Input

Partial Friend NotInheritable Class BillboardRenderer
    Dim device As Graphics.GraphicsDevice
    Dim effect As Graphics.BasicEffect

    ''' <summary>
    ''' These hold the single quad built once by SetupVertices; every draw rebinds and reuses them.
    ''' </summary>
    Dim vb As Graphics.VertexBuffer
    Dim ib As Graphics.IndexBuffer
    Dim vd As Graphics.VertexDeclaration
    Public SortOrder As Integer

    ''' <summary>
    ''' Must run before any draw, because DrawPrimitive needs the device, the effect and the quad
    ''' buffers that are set up here.
    ''' </summary>
    Sub Initialize(ByVal gd As Graphics.GraphicsDevice, ByVal manager As Content.ContentManager)
        device = gd

        ' The effect is created without an effect pool, so its parameters are not shared with
        ' other effects.
        effect = New Graphics.BasicEffect(gd, Nothing)

        SetupVertices()
    End Sub
    ''' <summary>
    ''' Builds a 1×1 quad in the XY plane, centred on the origin and facing Vector3.Forward, and
    ''' uploads its four vertices and six indices to GPU buffers.
    ''' </summary>
    Private Sub SetupVertices()
        Dim indices(5) As Short
        Dim verts(3) As Graphics.VertexPositionNormalTexture
        ' Corners run from -0.5 to 0.5, so scaling by width and height gives exactly that size. u
        ' goes from 1 on the left to 0 on the right, which mirrors the texture horizontally. v is
        ' 1 at the bottom and 0 at the top.
        verts(0) = New Graphics.VertexPositionNormalTexture(New Vector3(-0.5F, -0.5F, 0), Vector3.Forward, New Vector2(1, 1))
        verts(1) = New Graphics.VertexPositionNormalTexture(New Vector3(0.5F, -0.5F, 0), Vector3.Forward, New Vector2(0, 1))
        verts(2) = New Graphics.VertexPositionNormalTexture(New Vector3(-0.5F, 0.5F, 0), Vector3.Forward, New Vector2(1, 0))
        verts(3) = New Graphics.VertexPositionNormalTexture(New Vector3(0.5F, 0.5F, 0), Vector3.Forward, New Vector2(0, 0))

        ' The two triangles (0,1,2) and (1,3,2) share the edge between vertices 1 and 2, and
        ' together they cover the quad.
        indices(0) = 0
        indices(1) = 1
        indices(2) = 2
        indices(3) = 1
        indices(4) = 3
        indices(5) = 2

        ' The buffer size is four vertices times the per-vertex size, which matches verts exactly.
        vb = New Graphics.VertexBuffer(device, 4 * Graphics.VertexPositionNormalTexture.SizeInBytes, Graphics.BufferUsage.None)
        vb.SetData(verts)

        vd = New Graphics.VertexDeclaration(device, Graphics.VertexPositionNormalTexture.VertexElements)

        ' Twelve bytes hold the six 16-bit indices at two bytes each.
        ib = New Graphics.IndexBuffer(device, 12, Graphics.BufferUsage.None, Graphics.IndexElementSize.SixteenBits)
        ib.SetData(indices)
    End Sub


    ''' <summary>
    ''' Draws the unshaded unit quad at pos, turned toward the camera, with decal as its texture and
    ''' alpha as its opacity.
    ''' </summary>
    Sub DrawTexturedBillboard(ByVal pos As Vector3,
                              ByVal view As Camera2,
                              ByVal decal As Graphics.Texture2D,
                              ByVal vMatrix As Matrix,
                              ByVal pMatrix As Matrix,
                              ByVal alpha As Single,
                              ByVal rotation As Single,
                              ByVal technique As String)

        Dim pass As Graphics.EffectPass = Nothing
        SafeTechnique(technique, pass)


        ' XNA multiplies row vectors from left to right, so vMatrix and then pMatrix act on the
        ' quad before the billboard matrix places it. No width or height scale is applied here.
        Dim world As Matrix = vMatrix * pMatrix * Matrix.CreateBillboard(pos, view.Forward(), view.Position(), view.Target())

        Dim transform As Matrix = world * view.View() * view.Projection()

        ' Effect settings persist between calls. TextureEnabled and the texture stay as set here
        ' for any later draw that doesn't change them.
        effect.TextureEnabled = True
        effect.Texture = decal
        effect.Alpha = alpha

        DrawPrimitive(world, view, pass)
    End Sub
    ''' <summary>
    ''' Draws a width×height quad at pos in color's RGB, with the effect's opacity set to 1.
    ''' </summary>
    Sub DrawColoredBillboard(ByVal pos As Vector3,
                             ByVal view As Camera2,
                             ByVal width As Single,
                             ByVal height As Single,
                             ByVal color As Graphics.Color,
                             ByVal alpha As Single,
                             ByVal technique As String)

        Dim pass As Graphics.EffectPass = Nothing
        SafeTechnique(technique, pass)


        ' Scaling comes first, so a width of 64 and a height of 32 put the corners at ±32 and ±16
        ' before the billboard matrix orients the quad.
        Dim world As Matrix = Matrix.CreateScale(width, height, 1) * Matrix.CreateBillboard(pos, view.Forward(), view.Position(), view.Target())

        Dim transform As Matrix = world * view.View() * view.Projection()

        effect.DiffuseColor = color.ToVector3

        effect.Alpha = 1

        DrawPrimitive(world, view, pass)
    End Sub
    ''' <summary>
    ''' Uses the texture's pixel size as the world size, so a 256×128 texture becomes a quad 256
    ''' units wide and 128 tall.
    ''' </summary>
    Sub DrawTextureBillboardSized(ByVal pos As Vector3, ByVal view As Camera2, ByVal decal As Graphics.Texture2D, ByVal alpha As Single, ByVal technique As String)
        DrawScaledTextureBillboard(pos, view, decal, decal.Width, decal.Height, alpha, technique)
    End Sub
    ''' <summary>
    ''' Draws a width×height textured quad. Alpha is not set here, so the quad keeps whatever alpha
    ''' the effect last had.
    ''' </summary>
    Sub DrawScaledTextureBillboard(ByVal pos As Vector3,
                                   ByVal view As Camera2,
                                   ByVal decal As Graphics.Texture2D,
                                   ByVal width As Single,
                                   ByVal height As Single,
                                   ByVal alpha As Single,
                                   ByVal technique As String)

        Dim pass As Graphics.EffectPass = Nothing
        SafeTechnique(technique, pass)


        Dim world As Matrix = Matrix.CreateScale(width, height, 1) * Matrix.CreateBillboard(pos, view.Forward(), view.Position(), view.Target())

        Dim transform As Matrix = world * view.View() * view.Projection()


        effect.TextureEnabled = True
        effect.Texture = decal

        DrawPrimitive(world, view, pass)
    End Sub

    ''' <summary>
    ''' Selects the named technique, or the first one when the name is Nothing or the effect has no
    ''' technique of that name, and gives back its first pass.
    ''' </summary>
    Private Sub SafeTechnique(ByVal technique As String, ByRef pass As Graphics.EffectPass)
        Dim selected As Graphics.EffectTechnique = Nothing
        If technique IsNot Nothing Then selected = effect.Techniques(technique)
        ' Only the first pass is returned, so a technique with more than one pass is drawn with
        ' pass 0 alone.
        If selected Is Nothing Then selected = effect.Techniques(0)
        effect.CurrentTechnique = selected
        pass = selected.Passes(0)
    End Sub

    ''' <summary>
    ''' Draws the unit quad once with the camera's view and projection.
    ''' </summary>
    Private Sub DrawPrimitive(ByVal world As Matrix, ByVal camera As Camera2, ByVal pass As Graphics.EffectPass)
        ' The matrices are set before effect.Begin, so they apply to this draw without a separate
        ' commit.
        effect.World = world
        effect.View = camera.View()
        effect.Projection = camera.Projection()
        ' The declaration, vertex stream and index buffer are bound again on every draw, because
        ' device state is shared with any other drawing done between calls.
        device.VertexDeclaration = vd
        device.Vertices(0).SetSource(vb, 0, Graphics.VertexPositionNormalTexture.SizeInBytes)
        device.Indices = ib
        effect.Begin()
        pass.Begin()
        ' The arguments are base vertex 0, minimum index 0, four vertices, start index 0 and two
        ' triangles, which together draw the whole quad.
        device.DrawIndexedPrimitives(Graphics.PrimitiveType.TriangleList, 0, 0, 4, 0, 2)
        pass.[End]()
        effect.[End]()
    End Sub
End Class


''' <summary>
''' open and close are module-level, so their contents last from call to call until removed or
''' cleared, and every caller sees the same sets.
''' </summary>
Friend Module PathSearch
    Private close As NodeSet = New NodeSet
    Private open As NodeSet = New NodeSet

    ''' <summary>
    ''' Gives a cost for a grid point. ListOp skips any point whose cost is zero or less.
    ''' </summary>
    Public Delegate Function CostFunction(ByVal current As Point) As Single

    ''' <summary>
    ''' Tries to add a node for current, with parent as its predecessor, to first. It returns that
    ''' node when current is the goal findPoint, and Nothing otherwise.
    ''' </summary>
    Private Function ListOp(ByVal first As NodeSet,
                            ByVal second As NodeSet,
                            ByVal heuristic As CostFunction,
                            ByVal parent As PathNode,
                            ByVal current As Point,
                            ByRef findPoint As Point) As PathNode

        If heuristic(current) > 0.0F Then
            Dim match = PathNode.Create(current, parent)

            ' A point already in open or close is not added again, so each grid position enters
            ' the search at most once.
            If Not open.Contains(match) AndAlso Not close.Contains(match) Then
                first.Add(match)

                If current = findPoint Then
                    Return match
                End If
            End If
        End If
        Return Nothing
    End Function


    ''' <summary>
    ''' Nodes are keyed by GetHash of their position, so a set holds at most one node per position.
    ''' </summary>
    Private NotInheritable Class NodeSet
        Private Items As Dictionary(Of Integer, PathNode) = New Dictionary(Of Integer, PathNode)
        Friend Sub Add(ByVal x As PathNode)

            ' Dictionary.Add throws ArgumentException if a node with the same position key is
            ' already in the set.
            Items.Add(GetHash(x), x)

        End Sub
        Friend Sub Remove(ByVal x As PathNode)

            Dim hash As Integer = GetHash(x)
            ' The key is taken before Release hands the node back to its pool.
            x.Release()

            Items.Remove(hash)

        End Sub
        Friend Sub Clear()

            ' Every node is released before the dictionary is emptied, so cleared nodes go back to
            ' the pool.
            For Each item In Items.Values
                item.Release()
            Next

            Items.Clear()

        End Sub
        Friend Function Contains(ByVal x As PathNode) As Boolean

            Return Items.ContainsKey(GetHash(x))

        End Function
        Friend Function NodeCount() As Integer

            Return Items.Count

        End Function
        ''' <summary>
        ''' Scans every node and removes and returns the one with the lowest DistanceEstimate to
        ''' here, meaning path cost so far plus grid distance.
        ''' </summary>
        Friend Function RemoveClosest(ByVal here As Point) As PathNode
            Dim nextDist = Single.MaxValue
            Dim bestNode As PathNode = Nothing

            For Each item In Items.Values
                Dim dist = item.DistanceEstimate(here)
                ' The comparison is strict, so on a tie the first node the dictionary enumerates
                ' is kept.
                If (dist < nextDist) Then
                    nextDist = dist
                    bestNode = item
                End If
            Next

            ' With no nodes in the set, bestNode stays Nothing and GetHash dereferences it.
            ' Callers should check NodeCount first.
            Remove(bestNode)

            Return bestNode

        End Function

        Private Shared Function GetHash(ByVal x As PathNode) As Integer
            ' Combines Y and X into one key. For example, position (3,2) gives 2×2147483+3 =
            ' 4294969.
            Return x.Position().Y * 2147483 + x.Position().X
        End Function
    End Class
    ''' <summary>
    ''' A pooled grid node that records its position and the node it was reached from. Following
    ''' _parent back gives the path.
    ''' </summary>
    Private NotInheritable Class PathNode
        Inherits PoolableObject

        Private _position As Point
        Private _parent As PathNode

        Friend Overloads Shared Function Create(ByVal n_here As Point, ByVal n_parent As PathNode) As PathNode
            ' Create receives an empty argument array, so both fields are assigned afterwards.
            Dim item = PoolableObject.Create(Of PathNode)(New Object() {})

            item._position = n_here
            item._parent = n_parent

            Return item
        End Function

        ''' <summary>
        ''' Adds the Manhattan distance to here onto PathCost. For example, a node at (1,2) reached
        ''' via (0,0)→(1,1)→(1,2) has cost 2.41, and with here at (4,0) the result is 2.41+3+2 =
        ''' 7.41.
        ''' </summary>
        Friend Function DistanceEstimate(ByVal here As Point) As Single
            Dim result = PathCost()
            If _position.X > here.X Then
                result += _position.X - here.X
            Else
                result += here.X - _position.X
            End If

            If _position.Y > here.Y Then
                result += _position.Y - here.Y
            Else
                result += here.Y - _position.Y
            End If

            Return result

        End Function
        ''' <summary>
        ''' Recomputes the cost on every call by walking the whole parent chain to the root, so the
        ''' time it takes grows with the path length.
        ''' </summary>
        Friend Function PathCost() As Single
            Dim result As Single = 0

            Dim current = Me
            While current IsNot Nothing And current._parent IsNot Nothing
                ' A step that changes both X and Y counts as diagonal and costs 1.41. Any other
                ' step costs 1.
                If (current._position.X <> current._parent._position.X) AndAlso (current._position.Y <> current._parent._position.Y) Then
                    result += 1.41F
                Else
                    result += 1
                End If
                current = current._parent
            End While

            Return result

        End Function

        Friend Function Position() As Point
            Return _position
        End Function
        Friend Function Parent() As PathNode
            Return _parent
        End Function
    End Class
End Module

''' <summary>
''' Starts sparks from a fixed pool of 1000 and recycles them once they stop being active.
''' </summary>
Friend NotInheritable Class ParticleEmitter


    Private _world As World
    Private pool As ObjectPool(Of Spark) = New ObjectPool(Of Spark)(1000)


    Friend Sub New(ByVal owner As World)
        _world = owner

    End Sub

    Friend Function Emit(ByVal location As Vector3,
                         ByVal speed As Single,
                         ByVal color As Graphics.Color,
                         ByVal [loop] As Boolean,
                         ByVal kind As Integer) As Spark
        ' Acquire dequeues a free index, and Queue.Dequeue throws when the queue is empty. When
        ' every slot is in use, this returns Nothing instead.
        If pool.GetFreeCount() <= 0 Then
            Return Nothing
        Else
            Dim item = pool.Acquire()

            ' The direction is random, taken from the world's shared Random, and speed sets how
            ' fast the spark moves along it.
            item.Value.Emit(_world, location, VectorMath.RandomDirection(_world.Random), speed, color, [loop], kind)

            Return item.Value

        End If
    End Function

    ''' <summary>
    ''' Calls Emit count times and ignores the results. Once the pool runs out, the remaining emits
    ''' do nothing, and a count of zero or less emits nothing.
    ''' </summary>
    Friend Sub EmitMany(ByVal count As Integer,
                        ByVal location As Vector3,
                        ByVal speed As Single,
                        ByVal color As Graphics.Color,
                        ByVal [loop] As Boolean,
                        ByVal kind As Integer)
        For i As Integer = 0 To count - 1
            Emit(location, speed, color, [loop], kind)
        Next
    End Sub

    Friend Function EmitDirected(ByVal location As Vector3,
                                 ByVal velocity As Vector3,
                                 ByVal speed As Single,
                                 ByVal color As Graphics.Color,
                                 ByVal [loop] As Boolean,
                                 ByVal kind As Integer) As Spark
        If pool.GetFreeCount() <= 0 Then
            Return Nothing
        Else
            Dim item = pool.Acquire()

            item.Value.Emit(_world, location, velocity, speed, color, [loop], kind)

            Return item.Value

        End If
    End Function
    ''' <summary>
    ''' Starts the spark through EmitAttracted with an explicit scale and no attractor.
    ''' </summary>
    Friend Function EmitWithScale(ByVal location As Vector3,
                                  ByVal velocity As Vector3,
                                  ByVal speed As Single,
                                  ByVal scale As Single,
                                  ByVal color As Graphics.Color,
                                  ByVal [loop] As Boolean,
                                  ByVal kind As Integer) As Spark
        If pool.GetFreeCount() <= 0 Then
            Return Nothing
        Else
            Dim item = pool.Acquire()

            item.Value.EmitAttracted(_world, location, velocity, speed, scale, color, [loop], kind, Nothing)

            Return item.Value

        End If
    End Function
    ''' <summary>
    ''' Starts the spark through EmitAttractedAuto with no attractor.
    ''' </summary>
    Friend Function EmitWithDrift(ByVal location As Vector3,
                                  ByVal velocity As Vector3,
                                  ByVal speed As Single,
                                  ByVal color As Graphics.Color,
                                  ByVal [loop] As Boolean,
                                  ByVal kind As Integer) As Spark
        If pool.GetFreeCount() <= 0 Then
            Return Nothing
        Else
            Dim item = pool.Acquire()

            item.Value.EmitAttractedAuto(_world, location, velocity, speed, color, [loop], kind, Nothing)

            Return item.Value

        End If
    End Function
    ''' <summary>
    ''' Same as EmitWithDrift, but passes the caller's attractor through.
    ''' </summary>
    Friend Function EmitWithOptions(ByVal location As Vector3,
                                    ByVal velocity As Vector3,
                                    ByVal speed As Single,
                                    ByVal color As Graphics.Color,
                                    ByVal [loop] As Boolean,
                                    ByVal kind As Integer,
                                    ByVal attractor As Attractor) As Spark
        If pool.GetFreeCount() <= 0 Then
            Return Nothing
        Else
            Dim item = pool.Acquire()

            item.Value.EmitAttractedAuto(_world, location, velocity, speed, color, [loop], kind, attractor)

            Return item.Value

        End If
    End Function

    ''' <summary>
    ''' Updates each acquired spark once and releases any that are no longer active afterwards.
    ''' Releasing only clears the current slot's flag, so the iteration still reaches the later
    ''' slots.
    ''' </summary>
    Friend Sub UpdateAll()
        For Each p In pool.GetSlots()
            p.Value.Update()
            If (Not p.Value.IsActive()) Then
                pool.Release(p)
            End If
        Next
    End Sub

    ''' <summary>
    ''' Lazy: it yields the sparks that are active when enumeration reaches each slot.
    ''' </summary>
    Friend Iterator Function GetActiveParticles() As IEnumerable(Of Spark)
        For Each p In pool.GetSlots()
            Yield p.Value
        Next
    End Function
    ''' <summary>
    ''' Marks every slot free without clearing the sparks, so each spark keeps its old state until
    ''' it is emitted again.
    ''' </summary>
    Friend Sub ResetPool()
        pool.Reset()
    End Sub
    Friend Function GetCapacity() As Integer
        Return pool.GetCapacity()
    End Function
    Friend Function GetActiveCount() As Integer
        Return pool.GetActiveCount()
    End Function


End Class
''' <summary>
''' Preallocates a fixed number of T instances and hands them out by slot index, so no allocation
''' happens after construction.
''' </summary>
Friend NotInheritable Class ObjectPool(Of T As New)
    Implements IEnumerable(Of T)

    Private items() As Slot
    ''' <summary>
    ''' tracker(i) is True while slot i is handed out. avail holds the indices whose flag is False,
    ''' in the order they were freed.
    ''' </summary>
    Private tracker() As Boolean
    Private avail As Queue(Of Integer)

    ''' <summary>
    ''' Slot is a structure, so Acquire and the iterators hand out copies of the array entry.
    ''' Setting Value on a copy does not change the pool until SetSlotValue stores it.
    ''' </summary>
    Public Structure Slot
        Friend _index As Integer
        Public Value As T

        Public Function GetIndex() As Integer
            Return _index
        End Function
    End Structure

    ''' <summary>
    ''' Throws for a count of zero or less. Otherwise it fills every slot with a new T and queues
    ''' indices 0 to count-1 as free.
    ''' </summary>
    Public Sub New(ByVal count As Integer)
        If count <= 0 Then
            Throw New ArgumentOutOfRangeException("Count must be a positive value.")
        Else
            ReDim items(count - 1)
            ReDim tracker(count - 1)
            avail = New Queue(Of Integer)(count)


            For i As Integer = 0 To count - 1

                items(i) = New Slot
                items(i)._index = i
                items(i).Value = New T
                tracker(i) = False

                avail.Enqueue(i)

            Next
        End If

    End Sub

    Public Function GetFreeCount() As Integer
        Return avail.Count
    End Function
    ''' <summary>
    ''' The active count is the capacity minus the free count. For example, 1000 slots with 997 free
    ''' means 3 are active.
    ''' </summary>
    Public Function GetActiveCount() As Integer
        Return items.Length - avail.Count
    End Function
    Public Function GetCapacity() As Integer
        Return items.Length
    End Function


    ''' <summary>
    ''' Rebuilds the free queue in index order 0 to n-1 and clears every flag. The stored values are
    ''' left as they are.
    ''' </summary>
    Public Sub Reset()
        avail.Clear()

        For i As Integer = 0 To items.Length - 1
            tracker(i) = False
            avail.Enqueue(i)
        Next
    End Sub

    ''' <summary>
    ''' Takes the slot that has been free the longest. This throws when none are free, so call
    ''' GetFreeCount first.
    ''' </summary>
    Public Function Acquire() As Slot
        Dim result = avail.Dequeue

        tracker(result) = True

        Return items(result)
    End Function
    ''' <summary>
    ''' Rejects a slot whose index is outside the pool, and rejects a slot that is already free, so
    ''' one slot can't be queued twice.
    ''' </summary>
    Public Sub Release(ByVal x As Slot)
        If x._index < 0 OrElse x._index > items.Length Then
            Throw New ArgumentException("Cannot return an object to an pacer in which it is not assigned.")
        ElseIf Not tracker(x._index) Then
            Throw New InvalidOperationException("Cannot return an object already at the end of the queue.")
        Else
            tracker(x._index) = False
            avail.Enqueue(x._index)
        End If
    End Sub
    ''' <summary>
    ''' Writes the copy's Value back into the pool's own slot at the same index.
    ''' </summary>
    Public Sub SetSlotValue(ByVal x As Slot)
        If x._index < 0 OrElse x._index > items.Length Then
            Throw New ArgumentException("Cannot return an object to an pacer in which it is not assigned.")
        Else
            items(x._index).Value = x.Value
        End If
    End Sub

    ''' <summary>
    ''' Copies acquired values into target from start onward, in index order, stopping when target
    ''' is full. It returns the number copied. For example, with a target length of 5, start at 3
    ''' and 4 active slots, it copies 2 and returns 2.
    ''' </summary>
    Public Function CopyActiveTo(ByVal target() As T, ByVal start As Integer) As Integer
        Dim index As Integer = start
        For Each entry In items
            If tracker(entry._index) Then
                target(index) = entry.Value
                index += 1
                If index = target.Length Then
                    Return index - start
                End If
            End If
        Next
        Return index - start
    End Function

    ''' <summary>
    ''' Yields acquired values in slot-index order and checks each flag only when the iteration
    ''' reaches that slot.
    ''' </summary>
    Public Iterator Function GetItemEnumerator() As IEnumerator(Of T)
        For index As Integer = 0 To items.Length - 1
            If tracker(items(index)._index) Then
                Yield items(index).Value
            End If
        Next
    End Function

    Public Iterator Function GetSlots() As IEnumerable(Of Slot)
        For index As Integer = 0 To items.Length - 1
            If tracker(items(index)._index) Then
                Yield items(index)
            End If
        Next
    End Function

    Public Iterator Function GetActiveItems() As IEnumerable(Of T)
        For index As Integer = 0 To items.Length - 1
            If tracker(items(index)._index) Then
                Yield items(index).Value
            End If
        Next
    End Function

    ''' <summary>
    ''' Yields every slot, both acquired and free, in array order.
    ''' </summary>
    Public Iterator Function GetActiveSlots() As IEnumerable(Of Slot)
        For Each entry In items
            Yield entry
        Next
    End Function

    ''' <summary>
    ''' For Each over the pool goes through GetItemEnumerator, so it sees only acquired values.
    ''' </summary>
    Private Function IEnumerable_GetEnumerator() As IEnumerator(Of T) Implements IEnumerable(Of T).GetEnumerator
        Return GetItemEnumerator()
    End Function
    Private Function IEnumerable_GetEnumerator1() As IEnumerator Implements IEnumerable.GetEnumerator
        Return GetItemEnumerator()
    End Function
End Class

''' <summary>
''' A member-less attribute that can be applied only to fields.
''' </summary>
<AttributeUsage(AttributeTargets.Field)>
Friend NotInheritable Class MarkerAttribute
    Inherits Attribute

End Class

''' <summary>
''' A game state that enters AxisLabelStep when initialized. AddItem can link a numbered entity to
''' the entity numbered one lower.
''' </summary>
Friend NotInheritable Class AxisLabelScene
    Inherits GameState

    Friend Sub New(ByVal gwManager As World)
        MyBase.New(gwManager)
    End Sub

    Friend Overrides Sub Initialize()
        SetState(New AxisLabelStep)
    End Sub
    Private Function AddItem(ByVal id As Integer) As StarSystem
        ' The entity is named after id and placed in a random direction from
        ' VectorMath.RandomDirection, scaled by 100000.
        Dim result = AddEntity(id.ToString(), 25000, VectorMath.RandomDirection(GetWorld().Random) * 100000.0F, 1500000, GetWorld().HostSpawn, True, id)
        ' The Tether joins the entity named id-1 to the new one. For example, id 5 links entity
        ' "4" to entity "5", so ids are expected to be added in sequence.
        Dim row = New Tether(GetEntity((id - 1).ToString()), result, Graphics.Color.White, 1024, 0)
        Return result
    End Function

    Private NotInheritable Class AxisLabelStep
        Inherits GameState.StateBehavior

        Friend Overrides Sub OnEnter()
            ' Places three entities 30000 units out along +X, -Y and -Z, with ids 8, 9 and 10.
            GetOwner().AddEntity("SpiderSpear", 25000, New Vector3(30000, 0, 0), 1500000, GetOwner().GetWorld().HostSpawn, True, 8)
            GetOwner().AddEntity("Titanflesh", 25000, New Vector3(0, -30000, 0), 1500000, GetOwner().GetWorld().HostSpawn, True, 9)
            GetOwner().AddEntity("TimeCrystal", 25000, New Vector3(0, 0, -30000), 1500000, GetOwner().GetWorld().HostSpawn, True, 10)
            ' The base OnEnter runs only after the three entities exist.
            MyBase.OnEnter()
        End Sub
    End Class
End Class

''' <summary>
''' Carries one PacketBuffer to event handlers, which read it back through GetEntity.
''' </summary>
Friend NotInheritable Class EntityEventArgs
    Inherits EventArgs

    Private _entity As PacketBuffer

    Public Sub New(ByVal entity As PacketBuffer)
        _entity = entity
    End Sub

    Public Function GetEntity() As PacketBuffer
        Return _entity
    End Function
End Class

''' <summary>
''' Keeps the two most recent keyboard states so that a key going down can be told apart from a key
''' being held.
''' </summary>
Public NotInheritable Class KeyboardTracker
    Public _currentState As KeyboardState
    Public _previousState As KeyboardState

    ''' <summary>
    ''' Update and UpdateValue do the same thing: each shifts the current state into previous. Call
    ''' only one of them, once per frame, or a press is compared against the wrong frame.
    ''' </summary>
    Sub Update(ByRef ks As KeyboardState)
        _previousState = _currentState
        _currentState = ks
    End Sub
    Sub UpdateValue(ByVal ks As KeyboardState)
        _previousState = _currentState
        _currentState = ks
    End Sub
    ''' <summary>
    ''' True only on the update where the key was up before and is down now. It is False while the
    ''' key stays held.
    ''' </summary>
    Function WasKeyPressed(ByVal keyVar As Keys) As Boolean
        Return _previousState.IsKeyUp(keyVar) AndAlso _currentState.IsKeyDown(keyVar)
    End Function
End Class

''' <summary>
''' Loads an instanced model set to shader instancing and caches its bounding box and bounding
''' sphere.
''' </summary>
Friend NotInheritable Class InstancedModel
    Public _model As InstancedModel3
    Dim bounds As BoundingBox
    Dim bsphere As BoundingSphere
    Sub New(ByVal manager As Content.ContentManager, ByVal location As String)
        Dim folder = IO.Path.GetDirectoryName(location)
        Dim file = IO.Path.GetFileName(location)
        ' The file is loaded from the Conc_shdr folder inside its own folder. For example,
        ' "Models\ship" loads "Models//Conc_shdr//ship".
        _model = manager.Load(Of InstancedModel3)(folder & "//Conc_shdr//" & file)
        _model.SetMode(InstancingPolicy.ShaderInstancing)

        ' The bounds are computed once at load, so the getters return these cached values.
        bounds = _model.Bounds()
        bsphere = BoundingSphere.CreateFromBoundingBox(bounds)
    End Sub

    Function GetBounds() As BoundingBox
        Return bounds
    End Function
    Function GetBoundingSphere() As BoundingSphere
        Return bsphere
    End Function
End Class
