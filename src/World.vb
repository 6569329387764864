Imports Microsoft.Xna.Framework
Imports Microsoft.Xna.Framework.Audio
Imports Microsoft.Xna.Framework.Graphics

''' <summary>
''' The space simulation: every SpaceObject (Entities, and among them the Unsectored ones), the star
''' systems, the move orders, the collision tree, the effect pools, the Core at the origin, the
''' combat text, the two factions and the player. GameHost makes one and calls Advance once per
''' fixed step, Draw once per view and StartGame for a new game. Session is the current GameState;
''' before the first game it is an AxisLabelScene, which has no player, so it counts as ended.
''' </summary>
Friend NotInheritable Class World

    ''' <summary>
    ''' At most this many entities live at once; the Create functions return Nothing beyond it.
    ''' </summary>
    Private Const EntityCapacity As Integer = 2000
    ''' <summary>
    ''' Slots for star systems. SeekerUnits found new systems only while fewer than this many less
    ''' one exist, so a scripted system always finds a slot.
    ''' </summary>
    Private Const StarSystemCapacity As Integer = 16
    ''' <summary>
    ''' One vertex per fragment (Seeker) slot: ParticleManager's pool holds 1000.
    ''' </summary>
    Private Const FragmentCapacity As Integer = 1000
    ''' <summary>
    ''' Radius of the Core at the origin. The scripted systems sit 30000 out with half size 12500,
    ''' so their nearest faces keep 7500 clear of it.
    ''' </summary>
    Private Const CoreRadius As Single = 10000.0F

    Private _game As DebugDrawGame

    Friend Entities As OccupantIndex
    Friend Unsectored As OccupantIndex
    Friend DeathTracker As DeathCounter
    Friend Rules As GameRules
    Friend CollisionTree As BoundingVolumeTree
    Friend Fragments As ParticleManager
    Friend Vortices As SlotList(Of Vortex)
    Friend PendingOrders As List(Of MoveOrder)
    Friend ActiveOrders As List(Of MoveOrder)
    Friend StarSystems As RingBuffer(Of StarSystem)
    Friend Couriers As EntityList
    Friend Core As SparkEmitter
    Friend FragmentSprites As PointSpriteBatch
    Friend SpriteRenderer As InstancedSpriteRenderer
    Friend Particles As ParticleEmitter
    Friend CombatText As TextQueue
    Friend Distortion As DistortionRenderer
    Friend Random As Random
    Friend Listener As AudioListener
    ''' <summary>
    ''' The music's tracks, played one after another while the music option is on (SoundBank2.Update).
    ''' </summary>
    Friend Music As SoundBank2
    Friend Session As GameState

    Friend AiEnabled As Boolean = True
    Friend TargetSeekersEnabled As Boolean = True
    Friend HuntersEnabled As Boolean = True
    Friend OrbitersEnabled As Boolean = True
    Friend SeekerUnitsEnabled As Boolean = True
    Friend SpellsEnabled As Boolean = True

    Friend HostSpawn As SpawnInfo
    Friend PlayerSpawn As SpawnInfo

    ''' <summary>
    ''' Filled by Projectile.Create; every SpaceObject leaves it in OnRemoved.
    ''' </summary>
    Private _objects As List(Of SpaceObject)
    Private _player As PlayerShip
    Private _culler As FrustumCuller
    Private _frameCount As Integer
    Private _currentIndex As Integer
    ''' <summary>
    ''' The highest entity index met in the last step; the round-robin index wraps after it.
    ''' </summary>
    Private _highestIndex As Integer

    ''' <summary>
    ''' Loads the entity definitions and the shared models and textures of the entities, makes the
    ''' subsystems and factions, and starts the scene shown before the first game. Content goes
    ''' through game.Content, so the game must have loaded its content, and
    ''' ExceptionReporter.Game.Audio must exist. The host's faction has no colour, so its systems
    ''' get tints of their own and its units the tints of their kinds; the player's is cyan.
    ''' </summary>
    Friend Sub New(ByVal game As DebugDrawGame)
        _game = game

        SpawnData.LoadEntityTypes(game.Content)
        SpaceObject.ShieldModel = New InstancedModel2(game.Content, "Models/Shield")
        SpaceObject.ShieldGlowModel = New InstancedModel2(game.Content, "Models/ShieldGlow")
        SpaceObject.SelectionModel = New InstancedModel2(game.Content, "Models/Selection")
        StarSystem.StarSystemModel = New InstancedModel2(game.Content, "Models/StarSystem")
        Ship.LoadContent(game)
        Tether.Anchor.AnchorRenderer = New InstancedModel2(game.Content, "Models/TetherAnchor")
        Tether.Courier.CourierRenderer = New InstancedModel2(game.Content, "Models/Courier")
        Spark.SparkModel = New InstancedModel2(game.Content, "Models/Spark")
        SparkEmitter.Texture = game.Content.Load(Of Texture2D)("Textures/Spark")
        Orbiter.OrbitRing.LoadAssets(game, game.Content.Load(Of Texture2D)("Textures/OrbiterBeam"))

        Random = New Random()
        Listener = New AudioListener()
        ' The cues played at an emitter are heard from here; GameHost keeps it at the camera.
        ExceptionReporter.Game.Audio.GetListeners().Add(Listener)
        Music = New SoundBank2(Me)
        HostSpawn = New SpawnInfo()
        PlayerSpawn = New SpawnInfo(Color.Cyan)

        Particles = New ParticleEmitter(Me)
        Fragments = New ParticleManager(Me)
        FragmentSprites = New PointSpriteBatch(game, SparkEmitter.Texture, FragmentCapacity, True)
        SpriteRenderer = New InstancedSpriteRenderer(game, "Effects/InstancedSprite")
        Distortion = New DistortionRenderer(game)
        CombatText = New TextQueue()
        Couriers = New EntityList()
        Vortices = New SlotList(Of Vortex)()
        _culler = New FrustumCuller()
        Core = New SparkEmitter(Me, CoreRadius)
        Rules = New GameRules(Me)
        Reset()

        Session = New AxisLabelScene(Me)
        Session.Start()
    End Sub

    ''' <summary>
    ''' Empties the simulation for a new game: each entity is removed the way a dead one is, each
    ''' standing system is unregistered, and the pools and lists start over. The Core and its
    ''' sprites stay.
    ''' </summary>
    Private Sub Reset()
        If Entities IsNot Nothing Then
            Dim all As IList(Of SpaceObject) = Entities.GetAll()
            Dim remaining(all.Count - 1) As SpaceObject
            all.CopyTo(remaining, 0)
            For Each obj As SpaceObject In remaining
                obj.OnRemoved()
            Next
        End If
        If StarSystems IsNot Nothing Then
            For Each system As StarSystem In StarSystems.ToArray()
                If Not system.IsDestroyed() Then system.Unregister()
            Next
        End If

        Entities = New OccupantIndex(EntityCapacity)
        Unsectored = New OccupantIndex(0)
        StarSystems = New RingBuffer(Of StarSystem)(StarSystemCapacity)
        CollisionTree = New BoundingVolumeTree(Vector3.Zero)
        PendingOrders = New List(Of MoveOrder)
        ActiveOrders = New List(Of MoveOrder)
        DeathTracker = New DeathCounter()
        _objects = New List(Of SpaceObject)
        _player = Nothing
        _currentIndex = 0
        _highestIndex = 0

        Couriers.Clear()
        Particles.ResetPool()
        Fragments.ClearParticles()
        Vortices.Clear()
        CombatText.Clear()
    End Sub

    ''' <summary>
    ''' Starts a new game: the world is emptied and a TutorialScene becomes the Session before it
    ''' starts, so the steps its intro runs already belong to it. repeat picks the scene's second
    ''' opening (see TutorialScene).
    ''' </summary>
    Friend Sub StartGame(ByVal repeat As Boolean)
        Reset()
        Session = New TutorialScene(Me, repeat)
        Session.Start()
    End Sub

    ''' <summary>
    ''' One fixed step of everything, in this order: the frame counter and the round-robin index,
    ''' every entity, every star system (its tethers and shield), the couriers, the sparks, the
    ''' fragments, the sprites, the vortices and their ripples, the Core, the combat text, the music, then the Session.
    ''' </summary>
    Friend Sub Advance()
        _frameCount += 1
        _currentIndex += 1
        If _currentIndex > _highestIndex Then _currentIndex = 0
        SpaceObject.AdvanceSpin()

        ' The list is live: an entity that leaves it during its own update is not stepped past, and
        ' entities added during the step are updated in it too.
        Dim highest As Integer = 0
        Dim all As IList(Of SpaceObject) = Entities.GetAll()
        Dim index As Integer = 0
        Do While index < all.Count
            Dim obj As SpaceObject = all(index)
            obj.Update()
            If obj.GetWorldIndex() > highest Then highest = obj.GetWorldIndex()
            If index < all.Count AndAlso all(index) Is obj Then index += 1
        Loop
        _highestIndex = highest

        For Each system As StarSystem In StarSystems.ToArray()
            If Not system.IsDestroyed() Then system.ReleaseResources()
        Next

        ' A courier that runs off its path takes itself out of the list, so the walk goes backwards.
        For courier As Integer = Couriers.GetCount() - 1 To 0 Step -1
            Couriers.GetAt(courier).Advance()
        Next

        Particles.UpdateAll()
        Fragments.UpdateParticles()
        SpriteRenderer.UpdateAll()
        For Each vortex As Vortex In Vortices.GetValues()
            vortex.Update()
        Next
        Distortion.Update(_game.GetUpdateTime())
        Core.Update()
        CombatText.Tick()
        Music.Update()

        Session.OnUpdate()
    End Sub

    ''' <summary>
    ''' Draws the world as seen by camera. The models of the entities, sparks, tether anchors and
    ''' couriers go through the culler, opaque ones first, then the translucent ones back to front.
    ''' Last comes the Session's draw step, which times the scene's fades by drawn frames.
    ''' </summary>
    Friend Sub Draw(ByVal camera As Camera2)
        _culler.BeginFrame(camera, False)
        For Each obj As SpaceObject In Entities.GetAll()
            obj.Draw(_culler)
        Next
        For Each spark As Spark In Particles.GetActiveParticles()
            spark.Draw(_culler)
        Next
        For Each system As StarSystem In StarSystems
            For Each anchor As Tether.Anchor In system._components
                anchor.Draw(_culler)
            Next
        Next
        For courier As Integer = 0 To Couriers.GetCount() - 1
            Couriers.GetAt(courier).Draw(_culler)
        Next
        _culler.FlushNearQueue()
        _culler.FlushDistanceQueue()

        For Each obj As SpaceObject In _objects
            If TypeOf obj Is Projectile Then DirectCast(obj, Projectile).DrawBeams(_game, camera)
        Next
        For Each system As StarSystem In StarSystems
            If system._mapField IsNot Nothing Then system._mapField.Render(_game, camera)
        Next
        FragmentSprites.Draw(camera)
        SpriteRenderer.DrawAll(camera)
        For Each vortex As Vortex In Vortices.GetValues()
            vortex.DrawIndicator(camera, Distortion)
        Next

        Session.OnDraw()
    End Sub

    Friend Function GetFrameCount() As Integer
        Return _frameCount
    End Function

    ''' <summary>
    ''' The entity index whose turn it is for the searches that run on one entity per step
    ''' (SpaceObject.IsCurrentWorldIndex). It moves on by one each step and wraps after the highest
    ''' index in use.
    ''' </summary>
    Friend Function GetCurrentIndex() As Integer
        Return _currentIndex
    End Function

    ''' <summary>
    ''' The player's ship of this game, alive or dead; Nothing before SpawnPlayer.
    ''' </summary>
    Friend Function GetPlayer() As PlayerShip
        Return _player
    End Function

    Friend Function SpawnPlayer(ByVal position As Vector3, ByVal spawn As SpawnInfo) As PlayerShip
        _player = PlayerShip.Create(Me, position, spawn)
        Return _player
    End Function

    ''' <summary>
    ''' Sets sector to the standing star system that holds position, or Nothing when none does. The
    ''' current sector is kept while it still holds position. True when sector changed.
    ''' </summary>
    Friend Function LocateSector(ByRef sector As StarSystem, ByVal position As Vector3) As Boolean
        If sector IsNot Nothing AndAlso Not sector.IsDestroyed() AndAlso sector.ContainsPoint(position) Then Return False
        Dim previous As StarSystem = sector
        sector = Nothing
        For Each system As StarSystem In StarSystems
            If system.ContainsPoint(position) Then
                sector = system
                Exit For
            End If
        Next
        Return sector IsNot previous
    End Function

    ''' <summary>
    ''' Finds room for a box of the given size: a box overlapping no star system and not the Core.
    ''' The first try is at center; each further try is step farther out in a random direction,
    ''' up to maxTries tries and maxDistance from center. Nothing when no try is free. A free
    ''' center always comes back unchanged.
    ''' </summary>
    Friend Function CreateSpatial(ByVal size As Vector3, ByVal center As Vector3, ByVal maxDistance As Integer, ByVal [step] As Integer, ByVal maxTries As Integer) As SpatialObject
        Dim attempt As Long = 0
        Do While attempt < maxTries
            Dim distance As Double = attempt * CDbl([step])
            If distance > maxDistance Then Exit Do
            Dim candidate As Vector3 = center
            If attempt > 0 Then candidate += VectorMath.RandomDirection(Random) * CSng(distance)
            If IsFree(candidate, size) Then Return New SpatialObject(candidate, size)
            attempt += 1
        Loop
        Return Nothing
    End Function

    Private Function IsFree(ByVal center As Vector3, ByVal size As Vector3) As Boolean
        Dim box As New BoundingBox(center - size * 0.5F, center + size * 0.5F)
        If New BoundingSphere(Vector3.Zero, Core.GetRadius()).Intersects(box) Then Return False
        For Each system As StarSystem In StarSystems
            If box.Intersects(New BoundingBox(system.GetMinCorner(), system.GetMaxCorner())) Then Return False
        Next
        Return True
    End Function

    ''' <summary>
    ''' A carrier and the object it tows never collide with each other.
    ''' </summary>
    Friend Function IsExempt(ByVal first As SpaceObject, ByVal second As SpaceObject) As Boolean
        Return first.GetTether() Is second OrElse second.GetTether() Is first
    End Function

    Friend Function AreTouching(ByVal first As SpaceObject, ByVal second As SpaceObject) As Boolean
        Return first.OverlapsWith(second)
    End Function

    Friend Sub AddObject(ByVal obj As SpaceObject)
        _objects.Add(obj)
    End Sub

    ''' <summary>
    ''' An object never added is ignored.
    ''' </summary>
    Friend Sub RemoveObject(ByVal obj As SpaceObject)
        _objects.Remove(obj)
    End Sub

    ''' <summary>
    ''' Counts the deaths of each kind of entity in the current game.
    ''' </summary>
    Friend NotInheritable Class DeathCounter
        Private _counts As New Dictionary(Of EmitterConfig, Integer)

        Friend Sub Register(ByVal obj As SpaceObject)
            Dim count As Integer
            _counts.TryGetValue(obj.GetDefinitionData(), count)
            _counts(obj.GetDefinitionData()) = count + 1
        End Sub
    End Class

    ''' <summary>
    ''' Where the host's SeekerUnits go home to heal: the Core's bounds. GetBaseSpeed is the
    ''' distance from the origin within which they count as home, half the Core's radius, so a unit
    ''' that has arrived is inside the bounds' sphere (the Core's cube of side radius).
    ''' </summary>
    Friend NotInheritable Class GameRules
        Private _world As World

        Friend Sub New(ByVal owner As World)
            _world = owner
        End Sub

        Friend Function GetBaseSpeed() As Single
            Return _world.Core.GetRadius() * 0.5F
        End Function

        Friend Function GetHomeBase() As BoundsTransform
            Return _world.Core.GetBounds()
        End Function
    End Class
End Class
