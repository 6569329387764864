Imports Microsoft.Xna.Framework
Imports Microsoft.Xna.Framework.Graphics

''' <summary>
''' Hands out Seeker particles from a pool of 1000 slots and drives them each frame. Every Add
''' method returns Nothing when no slot is free. Otherwise it acquires a slot and attaches its
''' Seeker to the world under that slot's index, either following a target or shaped by an emitter
''' config. UpdateParticles advances each active slot and frees expired ones. ClearParticles stops
''' and frees them all, then resets the pool.
''' </summary>
Friend NotInheritable Class ParticleManager

    Private _world As World
    Private _counter As Integer
    Private _pool As ObjectPool(Of Seeker) = New ObjectPool(Of Seeker)(1000)
    Private _inUse As List(Of ObjectPool(Of Seeker).Slot) = New List(Of ObjectPool(Of Seeker).Slot)(3)

    Friend Sub New(ByVal assignTo As World)
        _world = assignTo
    End Sub

    Friend Function AddParticle(ByVal shapeRay As Vector3, ByVal radius As Single, ByVal ColorString As Color, ByVal ParticleLifeSpan As Integer, ByVal target As SpaceObject) As Seeker
        If _pool.GetFreeCount() <= 0 Then
            Return Nothing
        End If

        Dim entry = _pool.Acquire()

        ' A plain particle starts at shapeRay with a random direction drawn from the world's
        ' Random and has no owner.
        entry.Value.AttachToTarget(_world, entry.GetIndex(), shapeRay, VectorMath.RandomDirection(_world.Random), radius, Nothing, ColorString, ParticleLifeSpan, target)

        Return entry.Value
    End Function

    Friend Function AddParticle(ByVal shapeRay As Vector3, ByVal radius As Single, ByVal ColorString As Color, ByVal ParticleLifeSpan As Integer, ByVal config As EmitterConfig) As Seeker
        If _pool.GetFreeCount() <= 0 Then
            Return Nothing
        End If

        Dim entry = _pool.Acquire()

        entry.Value.Attach(_world, entry.GetIndex(), shapeRay, VectorMath.RandomDirection(_world.Random), radius, Nothing, ColorString, ParticleLifeSpan, config)

        Return entry.Value
    End Function


    ''' <summary>
    ''' On an empty pool with a config, the owner's AdjustHealth is called with the lifespan and an
    ''' out-of-particles message, so owner must not be Nothing in that case; without a config the
    ''' call just returns Nothing.
    ''' </summary>
    Friend Function AddTrail(ByVal Position As Vector3, ByVal Velocity As Vector3, ByVal radius As Single, ByVal owner As SpaceObject, ByVal ColorString As Color, ByVal ParticleLifeSpan As Integer, ByVal config As EmitterConfig) As Seeker
        If _pool.GetFreeCount() <= 0 Then
            If config IsNot Nothing Then
                owner.AdjustHealth(ParticleLifeSpan, "Out of particles!")
            End If
            Return Nothing
        End If

        Dim entry = _pool.Acquire()

        entry.Value.Attach(_world, entry.GetIndex(), Position, Velocity, radius, owner, ColorString, ParticleLifeSpan, config)

        Return entry.Value
    End Function

    ''' <summary>
    ''' Same as the config overload, except the owner's AdjustHealth is called only when a target
    ''' was given and the pool is empty.
    ''' </summary>
    Friend Function AddTrail(ByVal Position As Vector3, ByVal Velocity As Vector3, ByVal radius As Single, ByVal owner As SpaceObject, ByVal ColorString As Color, ByVal ParticleLifeSpan As Integer, ByVal target As SpaceObject) As Seeker
        If _pool.GetFreeCount() <= 0 Then
            If target IsNot Nothing Then
                owner.AdjustHealth(ParticleLifeSpan, "Out of particles!")
            End If
            Return Nothing
        End If

        Dim entry = _pool.Acquire()

        entry.Value.AttachToTarget(_world, entry.GetIndex(), Position, Velocity, radius, owner, ColorString, ParticleLifeSpan, target)

        Return entry.Value
    End Function

    ''' <summary>
    ''' An expired Seeker's slot returns to the pool in the same frame it was last updated, so
    ''' GetFreeCount rises at once.
    ''' </summary>
    Friend Sub UpdateParticles()
        For Each node As ObjectPool(Of Seeker).Slot In _pool.GetSlots()
            node.Value.Update()

            'Remove it from the list of in-use particles if it has expired
            If node.Value.IsActive() = False Then
                _pool.Release(node)
            End If
        Next
    End Sub

    Friend Iterator Function GetParticles() As IEnumerable(Of Seeker)
        ' Yields the particle of each active slot.
        For Each node As ObjectPool(Of Seeker).Slot In _pool.GetSlots()
            Yield node.Value
        Next
    End Function


    ''' <summary>
    ''' Every active Seeker is stopped before its slot is released, and Reset then restores the pool
    ''' as a whole.
    ''' </summary>
    Friend Sub ClearParticles()
        For Each node As ObjectPool(Of Seeker).Slot In _pool.GetSlots()
            'these are all the active slots in the pool.
            node.Value.Stop()
            _pool.Release(node)
        Next
        ' then reset the pool.
        _pool.Reset()
    End Sub

    Friend Function GetAvailableCount() As Integer
        Return _pool.GetFreeCount()
    End Function

    Friend Function GetActiveCount() As Integer
        Return _pool.GetActiveCount()
    End Function

End Class
