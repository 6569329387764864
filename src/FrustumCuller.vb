Imports Microsoft.Xna.Framework
Imports Microsoft.Xna.Framework.Graphics

''' <summary>
''' Culls model draws against the camera frustum and queues them for instanced rendering,
''' sorting translucent draws by distance.
''' </summary>
Friend NotInheritable Class FrustumCuller
    ''' <summary>
    ''' Pooled draw record. CompareTo compares the other's distance to this one's, so List.Sort puts
    ''' the farthest draw first and translucent draws run back to front.
    ''' </summary>
    Private NotInheritable Class PendingDraw
        Inherits PoolableObject
        Implements IComparable(Of PendingDraw)
        Friend Instances As InstancingBatch
        Friend World As Matrix
        Friend Tint As Color
        Friend Layer As Single
        Friend DistanceSquared As Single

        Private Function CompareTo(other As PendingDraw) As Integer Implements IComparable(Of PendingDraw).CompareTo
            Return other.DistanceSquared.CompareTo(Me.DistanceSquared)
        End Function
    End Class

    Private cam As Camera2
    Private preserveOrder As Boolean
    Private frustum As BoundingFrustum

    Private opaqueCommands As New List(Of PendingDraw)
    Private translucentCommands As New List(Of PendingDraw)

    Private instanceQueue As New InstanceQueue

    Public Sub New()
    End Sub

    ''' <summary>
    ''' Begins a batch to be rendered with the given parameters.
    ''' </summary>
    Friend Sub BeginFrame(cam As Camera2, preserveOrder As Boolean)
        Me.cam = cam
        Me.frustum = Me.cam.GetFrustum()
        Me.preserveOrder = preserveOrder

        ' Throws when commands from the previous frame are still queued, meaning a flush was
        ' skipped.
        If opaqueCommands.Count > 0 OrElse translucentCommands.Count > 0 Then Throw New InvalidOperationException("Mismatched batch Begin() and End() calls.")
    End Sub

    ''' <summary>
    ''' Sends a request to render the given model at the given position with the given parameters.
    ''' </summary>
    Friend Function QueuePoint(position As Vector3, batch As InstancingBatch, world As Matrix, tint As Color, translucent As Boolean, alphaTest As Boolean) As Boolean
        ' A bare point is given a 256-unit sphere, so an object whose centre is just outside the
        ' view still passes the frustum test.
        Return QueueSphere(New BoundingSphere(position, 256.0F), batch, world, tint, translucent, alphaTest)
    End Function

    ''' <summary>
    ''' Sends a request to render the given model with the given parameters.
    ''' </summary>
    Friend Function QueueSphere(objSphere As BoundingSphere, batch As InstancingBatch, world As Matrix, tint As Color, translucent As Boolean, alphaTest As Boolean) As Boolean
        ' When alphaTest matches preserveOrder the draw keeps full detail 1.0. Otherwise it gets
        ' 0.25, which routes it to the distance-sorted queue.
        If alphaTest = preserveOrder Then
            Return QueueItem(objSphere, batch, world, tint, translucent, 1.0F)
        Else
            Return QueueItem(objSphere, batch, world, tint, translucent, 0.25F)
        End If
    End Function

    ''' <summary>
    ''' Sends a request to render the given model with the given parameters. 'detail' can be used to specify the
    ''' desired model detail at a given alpha value.
    ''' </summary>
    Friend Function QueueItem(objSphere As BoundingSphere, batch As InstancingBatch, world As Matrix, tint As Color, translucent As Boolean, detail As Single) As Boolean
        If cam Is Nothing Then Throw New InvalidOperationException("Mismatched batch Begin() and End() calls.")

        ' A draw is rejected only when both the sphere and its centre are outside. False tells the
        ' caller it was culled.
        If frustum.Contains(objSphere) = ContainmentType.Disjoint AndAlso frustum.Contains(objSphere.Center) = ContainmentType.Disjoint Then Return False

        'Translucent and low detail draws are sorted by distance
        If detail < 1 OrElse translucent Then
            Dim command As PendingDraw = PoolableObject.Create(Of PendingDraw)(New Object() {})
            command.Instances = batch
            command.World = world
            command.Tint = tint
            command.Layer = detail
            ' Squared distance gives the same order as true distance without a square root.
            command.DistanceSquared = Vector3.DistanceSquared(cam.Forward(), objSphere.Center)

            translucentCommands.Add(command)
        Else
            If preserveOrder Then
                Dim command As PendingDraw = PoolableObject.Create(Of PendingDraw)(New Object() {})
                command.Instances = batch
                command.World = world
                command.Tint = tint
                command.Layer = detail
                command.DistanceSquared = 0

                opaqueCommands.Add(command)
            Else
                ' Without preserveOrder, opaque draws go straight to the instance queue and are
                ' drawn by the DrawQueued call in FlushNearQueue.
                instanceQueue.Enqueue(batch, world, tint)
            End If
        End If

        Return True
    End Function

    ''' <summary>
    ''' Ends the batch by flushing all opaque data to the instance queue.
    ''' </summary>
    Friend Sub FlushNearQueue()
        If preserveOrder Then
            For i = 0 To opaqueCommands.Count - 1
                instanceQueue.Enqueue(opaqueCommands(i).Instances, opaqueCommands(i).World, opaqueCommands(i).Tint)
                ' Release runs only after this record's fields have been handed to Render.
                opaqueCommands(i).Release()
            Next i
            opaqueCommands.Clear()
        End If

        ' All opaque draws are drawn together as layer 1.
        instanceQueue.DrawQueued(cam, 1)

        ' cam stays set while translucent commands wait for FlushDistanceQueue. Once it is
        ' cleared, QueueItem throws until the next BeginFrame.
        If opaqueCommands.Count = 0 AndAlso translucentCommands.Count = 0 Then cam = Nothing
    End Sub

    ''' <summary>
    ''' Draws the distance-sorted draws, flushing the queue at each change of layer.
    ''' </summary>
    Friend Sub FlushDistanceQueue()
        ' Starting from an empty instance queue means each DrawQueued below draws only the run of
        ' commands that precedes it.
        instanceQueue.Clear()
        translucentCommands.Sort()

        For i = 0 To translucentCommands.Count - 1
            instanceQueue.Enqueue(translucentCommands(i).Instances, translucentCommands(i).World, translucentCommands(i).Tint)
            ' A run of consecutive commands with the same layer is drawn in one call. For sorted
            ' layers 0.25, 0.25, 1.0 this makes two DrawQueued calls.
            If i = translucentCommands.Count - 1 OrElse translucentCommands(i).Layer <> translucentCommands(i + 1).Layer Then
                instanceQueue.DrawQueued(cam, translucentCommands(i).Layer)
            End If
            translucentCommands(i).Release()
        Next i
        translucentCommands.Clear()

        instanceQueue.Clear()

        If opaqueCommands.Count = 0 AndAlso translucentCommands.Count = 0 Then cam = Nothing
    End Sub
End Class
