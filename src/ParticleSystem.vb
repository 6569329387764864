' Runs a frame-driven particle simulation. Emit queues an Emitter for an EmissionInfo, and
' UpdateAndDraw advances every active emitter, which creates Particles through AddParticle; it
' then moves, bounces, fades and draws each live particle and removes the expired ones. All
' randomness comes from the one shared _random generator, and each particle reads its ranges from
' an EmitterSettings. A removed or evicted particle fires its settings' SpawnInfo back into Emit,
' so effects can chain. Timing uses wall-clock Date.Now rather than a passed frame time.
Imports System.Runtime.CompilerServices
Imports Microsoft.Xna.Framework
Imports Microsoft.Xna.Framework.Graphics

''' <summary>Manages particle effects.</summary>
Friend NotInheritable Class ParticleSystem

#Region "Constructors"
    Public Sub New(ByVal renderer As DebugDrawGame)
        _renderer = renderer
    End Sub
#End Region

#Region "Private Fields"
    ''' <summary>
    ''' Drawing target used by particles of a TexturedEmitter.
    ''' </summary>
    Protected _renderer As DebugDrawGame
    ''' <summary>
    ''' Counts particles removed through RemoveParticleAt; reset when it reaches _collectInterval
    ''' and a collection is forced.
    ''' </summary>
    Private _effectsRemovedSinceLastGarbageCollection As Integer
    ''' <summary>
    ''' Multicast delegate that is Nothing while no handler is attached, which Emit checks before
    ''' invoking.
    ''' </summary>
    Private _spawnHandler As EmissionHandler
#End Region

#Region "Random Generation"
    ''' <summary>
    ''' Shared by every particle and emitter of this system for all random choices.
    ''' </summary>
    Public _random As New Random

    ''' <summary>
    ''' Maps NextDouble's [0,1) onto [minimum, maximum); for example, minimum 2, maximum 6 and a
    ''' draw of 0.25 give 0.25*4+2 = 3.
    ''' </summary>
    Public Shared Function NextFloat(ByVal generator As Random, ByVal minimum As Single, ByVal maximum As Single) As Single
        Return CSng(generator.NextDouble()) * (maximum - minimum) + minimum
    End Function

    ''' <summary>
    ''' Rounds a scaled draw, so both ends are reachable but half as likely as inner values: for 0
    ''' to 2, draws below 0.25 give 0, draws from 0.25 to under 0.75 give 1, and draws from 0.75
    ''' give 2.
    ''' </summary>
    Public Shared Function NextInt(ByVal generator As Random, ByVal minimum As Integer, ByVal maximum As Integer) As Integer
        Return CInt(Math.Round(generator.NextDouble() * (maximum - minimum), 0) + minimum)
    End Function
#End Region

#Region "Create/Remove Particle Effects"
    ''' <summary>
    ''' Emitters still running; UpdateAndDraw drops each one once its EndTime passes.
    ''' </summary>
    Private _effectClasses As New List(Of Emitter)

    ''' <summary>
    ''' Synchronized locks this instance, so adds and removes cannot interleave while the delegate
    ''' chain is rebuilt.
    ''' </summary>
    <MethodImpl(MethodImplOptions.Synchronized)>
    Public Sub AddSpawnHandler(ByVal handler As EmissionHandler)
        _spawnHandler = DirectCast([Delegate].Combine(_spawnHandler, handler), EmissionHandler)
    End Sub

    <MethodImpl(MethodImplOptions.Synchronized)>
    Public Sub RemoveSpawnHandler(ByVal handler As EmissionHandler)
        ' Removing a handler that is not attached leaves the chain unchanged; removing the last
        ' one yields Nothing.
        _spawnHandler = DirectCast([Delegate].Remove(_spawnHandler, handler), EmissionHandler)
    End Sub
#End Region

#Region "Create/Remove Particles"
    ''' <summary>
    ''' Holds live and expired particles; AddParticle keeps the count at or below _maxParticles.
    ''' </summary>
    Private _particles As New List(Of Particle)
#End Region

#Region "Settings"
    ''' <summary>
    ''' Number of particle removals between forced garbage collections.
    ''' </summary>
    Public _collectInterval As Integer = 50
    Public _maxParticles As Integer = 500
#End Region

#Region "Update"
    Public Sub UpdateAndDraw(ByVal camera As Camera2)
        'Update effects

        For i As Integer = _effectClasses.Count - 1 To 0 Step -1
            ' Walking backwards keeps RemoveAt from skipping an entry. Emitters added during this
            ' loop by evictions land past the starting index, so they first run next frame.
            If _effectClasses(i).IsActive Then
                _effectClasses(i).EmitParticles()
            Else
                _effectClasses.RemoveAt(i)
            End If
        Next

        'Collect garbage
        If _effectsRemovedSinceLastGarbageCollection >= _collectInterval Then
            ' The counter is reset before collecting, and the check runs once per frame, so many
            ' removals in one frame still trigger a single collection.
            _effectsRemovedSinceLastGarbageCollection = 0

            GC.Collect()
        End If

        'Update particles
        For i As Integer = _particles.Count - 1 To 0 Step -1
            ' Reverse order lets RemoveParticleAt delete in place; the death emissions it fires
            ' add emitters, not particles, so this loop's indices stay valid.
            If _particles(i).IsAlive Then
                _particles(i).UpdateAndDraw(camera)
            Else
                RemoveParticleAt(i)
            End If
        Next
    End Sub
#End Region

#Region "Public Methods"
    Public Sub Emit(ByVal position As Vector3, ByVal info As EmissionInfo)

        ' The emitter starts timing now, so its first batch is sized by the time until the next
        ' UpdateAndDraw.
        _effectClasses.Add(New Emitter(Me, position, info))

        ' Handlers see every emission, including ones fired by particle deaths.
        If _spawnHandler IsNot Nothing Then
            _spawnHandler.Invoke(info)
        End If
    End Sub
#End Region

#Region "Add/Remove Particle"
    Public Sub AddParticle(ByVal value As Particle)
        ' At the cap a slot is reused instead of growing the list: the first expired particle wins
        ' at once, otherwise the oldest by GetAge.
        If _particles.Count >= _maxParticles Then
            'Remove eligable particle

            Dim mostEligableParticle As Integer = -1

            For i As Integer = 0 To _particles.Count - 1

                'Expired particles are replaced first
                If _particles(i).IsAlive = False Then
                    mostEligableParticle = i
                    Exit For
                End If

                'First eligable particle
                If mostEligableParticle = -1 Then
                    mostEligableParticle = i

                    'Rank particle by highest age
                ElseIf mostEligableParticle <> -1 AndAlso _
                        _particles(mostEligableParticle).GetAge < _particles(i).GetAge Then
                    mostEligableParticle = i
                End If

            Next

            ' This stays -1 only when the list is empty under a cap of zero or less, and the new
            ' particle is then dropped.
            If mostEligableParticle <> -1 Then
                ' The evicted particle still fires its death emission, but unlike RemoveParticleAt
                ' it does not count toward the collection interval.
                _particles(mostEligableParticle).FireDeathEmission()

                _particles(mostEligableParticle) = value
                Return
            End If
        Else
            _particles.Add(value)
        End If
    End Sub
    ''' <summary>
    ''' The death emission fires before removal, so the new emitter starts at the particle's last
    ''' position.
    ''' </summary>
    Public Sub RemoveParticleAt(ByVal index As Integer)
        _particles(index).FireDeathEmission()

        _particles.RemoveAt(index)
        _effectsRemovedSinceLastGarbageCollection += 1
    End Sub
#End Region

#Region "Classes"

    Public NotInheritable Class Particle

        ''' <summary>
        ''' Index into the TexturedEmitter's Textures, chosen once at creation.
        ''' </summary>
        Public _textureIndex As Integer
        Public _alpha As Single

        ''' <summary>
        ''' Wall-clock time of the last completed update; each update moves by the gap since then.
        ''' </summary>
        Private _lastUpdateTime As DateTime
        ''' <summary>
        ''' Creation time, the basis of GetAge.
        ''' </summary>
        Private _time As DateTime
        Public _deathTime As DateTime

        Public _velocity As Vector3
        Public _acceleration As Vector3
        Public _position As Vector3
        Private _boundsMinimum As Vector3
        Private _boundsMaximum As Vector3

        Private _parentSpawner As ParticleSystem
        Private _parent As EmitterSettings
        Private _rotation As Vector3 = New Vector3(0, 0, 0)
        Private _scaleFactor As Vector3 = New Vector3(1, 1, 1)

        ''' <summary>
        ''' Draws every per-particle value once from the parent's ranges. Lifetime is a whole number
        ''' of milliseconds between the bounds, so 1 s to 2 s gives 1000 to 2000 ms; later updates
        ''' only integrate motion, fade, and vary scale and rotation.
        ''' </summary>
        Public Sub New(ByVal parentSpawner As ParticleSystem, ByVal parent As EmitterSettings, ByVal sourcePosition As Vector3)
            _parentSpawner = parentSpawner
            _parent = parent
            _lastUpdateTime = DateTime.Now
            _time = DateTime.Now
            _position = sourcePosition

            'Alpha
            _alpha = NextFloat(_parentSpawner._random, parent.MinAlpha, parent.MaxAlpha)
            'Life span
            Me._deathTime = Date.Now + New TimeSpan(0, 0, 0, 0, NextInt(_parentSpawner._random, CInt(Fix(parent.MinLifetime.TotalMilliseconds)), CInt(Fix(parent.MaxLifetime.TotalMilliseconds))))

            'Heading
            Dim direction As Vector3 = parent.GenerateDirection(_parentSpawner._random)
            ' Speed scales the heading. In omnidirectional mode the heading is not unit length, so
            ' the actual speed can reach about 1.73 times the drawn value.
            _velocity = direction * NextFloat(_parentSpawner._random, parent.MinSpeed, parent.MaxSpeed)
            'Forces
            _acceleration = New Vector3(NextFloat(_parentSpawner._random, parent.MinAcceleration.X, parent.MaxAcceleration.X), _
                                        NextFloat(_parentSpawner._random, parent.MinAcceleration.Y, parent.MaxAcceleration.Y), _
                                        NextFloat(_parentSpawner._random, parent.MinAcceleration.Z, parent.MaxAcceleration.Z))

            'Bounds
            Select Case parent.PositionMode
                ' Relative bounds move with the spawn point: an origin X of 100 and a MinBounds X
                ' of -10 give a floor of 90. Absolute mode uses the bounds as world coordinates.
                Case EmitterSettings.PositionType.Relative
                    _boundsMinimum = sourcePosition + parent.MinBounds
                    _boundsMaximum = sourcePosition + parent.MaxBounds
                Case Else
                    _boundsMinimum = parent.MinBounds
                    _boundsMaximum = parent.MaxBounds
            End Select

            'Texture
            If TypeOf parent Is TexturedEmitter Then
                Dim which As TexturedEmitter = DirectCast(parent, TexturedEmitter)
                ' The upper bound is the last valid index, and NextInt includes it, so every
                ' texture can be picked.
                _textureIndex = NextInt(_parentSpawner._random, 0, which.Textures.GetUpperBound(0))

                Dim uniformScale As Single = NextFloat(_parentSpawner._random, which.MinSize, which.MaxSize)
                ' Only X and Y take the drawn size at creation; Z starts at 1.
                _scaleFactor = New Vector3(uniformScale, uniformScale, 1)
                Return
            End If

            _scaleFactor = New Vector3(1, 1, 1)

        End Sub

        ''' <summary>
        ''' Advances by real elapsed time rather than a fixed step, so movement per second does not
        ''' depend on frame rate.
        ''' </summary>
        Public Sub UpdateAndDraw(ByVal camera As Camera2)

            'Die if past lifespan
            If IsAlive() = False Then
                Return
            End If

            'Calculate time difference
            Dim timeDifference As TimeSpan = Date.Now - Me._lastUpdateTime
            Dim deltaSeconds As Single = CSng(timeDifference.TotalSeconds)

            ' A zero or negative gap skips the whole frame, drawing included, and leaves
            ' _lastUpdateTime unchanged so that time is used on the next call.
            If deltaSeconds <= 0 Then
                Return
            End If

            'Apply acceleration and velocity
            Me._velocity += _acceleration * deltaSeconds
            ' Velocity is updated before position: with acceleration 10 and a 0.1 s gap, velocity
            ' grows by 1 and position moves by the new velocity times 0.1.
            Me._position += Me._velocity * deltaSeconds

            'Enforce bounds
            If Me._position.X < _boundsMinimum.X Then
                ' Hitting a bound clamps that axis and reverses its speed at 80%, so an X velocity
                ' of -10 at the floor becomes 8.
                Me._position.X = _boundsMinimum.X
                Me._velocity.X *= -0.8F
            End If
            If Me._position.Y < _boundsMinimum.Y Then
                Me._position.Y = _boundsMinimum.Y
                Me._velocity.Y *= -0.8F
            End If
            If Me._position.Z < _boundsMinimum.Z Then
                Me._position.Z = _boundsMinimum.Z
                Me._velocity.Z *= -0.8F
            End If
            If Me._position.X > _boundsMaximum.X Then
                Me._position.X = _boundsMaximum.X
                Me._velocity.X *= -0.8F
            End If
            If Me._position.Y > _boundsMaximum.Y Then
                Me._position.Y = _boundsMaximum.Y
                Me._velocity.Y *= -0.8F
            End If
            If Me._position.Z > _boundsMaximum.Z Then
                Me._position.Z = _boundsMaximum.Z
                Me._velocity.Z *= -0.8F
            End If

            'Lose alpha
            Me._alpha *= _parent.AlphaDecay
            ' The AlphaDecay multiply just above runs once per update, not per second, so 0.9
            ' leaves 0.81 of the start alpha after two updates; these clamps keep alpha between 0
            ' and 1.
            If Me._alpha < 0 Then Me._alpha = 0
            If Me._alpha > 1 Then Me._alpha = 1

            'Render
            If TypeOf _parent Is TexturedEmitter Then
                ' Only TexturedEmitter particles are drawn; others still move and fade but produce
                ' no output.
                Dim which As TexturedEmitter = DirectCast(_parent, TexturedEmitter)

                ' Scale compounds every frame: with MinScale and MaxScale of 0.99, a 32-pixel
                ' particle shrinks to about 30 after five frames. Rotation accumulates the same
                ' way.
                Me._scaleFactor *= NextFloat(_parentSpawner._random, which.MinScale, which.MaxScale)
                Me._rotation.Z += NextFloat(_parentSpawner._random, which.MinRotation, which.MaxRotation)

                _parentSpawner._renderer.DrawWorldTextureTransformed(Me._position, camera, which.Textures(_textureIndex), Matrix.CreateScale(_scaleFactor), Matrix.CreateRotationZ(_rotation.Z), _alpha, Nothing)
            End If

            'Advance
            Me._lastUpdateTime = Date.Now

        End Sub
        Public Function IsAlive() As Boolean
            ' Inclusive, so a particle is still alive at exactly its death time.
            Return Date.Now <= Me._deathTime
        End Function

        Public Sub FireDeathEmission()

            ' Starts a new Emitter at the particle's current position, and its particles may in
            ' turn emit again when they die.
            If _parent.SpawnInfo IsNot Nothing Then
                _parentSpawner.Emit(_position, _parent.SpawnInfo)
            End If

        End Sub
        Public Function GetAge() As TimeSpan
            Return Date.Now - _time
        End Function
    End Class

    ''' <summary>
    ''' SpawnRate is particles per second, and Duration is how long the emitter keeps spawning after
    ''' it is created.
    ''' </summary>
    Public NotInheritable Class EmissionInfo

        Public Settings As EmitterSettings
        Public SpawnRate As Single
        Public Duration As TimeSpan

        Public Sub New(ByVal effectSettings As EmitterSettings, ByVal rate As Single, ByVal length As TimeSpan)
            Me.Settings = effectSettings
            Me.SpawnRate = rate
            Me.Duration = length
        End Sub

    End Class

    ''' <summary>
    ''' Adds a texture set and per-frame scale and rotation ranges; Particle checks for this type to
    ''' choose a texture and size and to draw.
    ''' </summary>
    Public NotInheritable Class TexturedEmitter
        Inherits EmitterSettings

        Public MinRotation As Single
        Public MaxRotation As Single

        Public Textures As Texture2D() = New Texture2D() {}
        Public MinScale As Single = 1
        Public MaxScale As Single = 1

        ''' <summary>
        ''' Initial size range, used as the X and Y scale of the drawn texture.
        ''' </summary>
        Public MinSize As Single = 32
        Public MaxSize As Single = 32

        Public Sub New(ByVal texture As Texture2D)
            Textures = New Texture2D(0) {}
            Textures(0) = texture
        End Sub
        ''' <summary>
        ''' Keeps a reference to the given array rather than copying it.
        ''' </summary>
        Public Sub New(ByVal textureSet As Texture2D())
            Textures = textureSet
        End Sub

    End Class

    Public NotInheritable Class Emitter

#Region "Private Fields"
        Private _parent As ParticleSystem
        Public _origin As Vector3
        Public _settings As EmitterSettings
        Public Rate As Single
        Public EndTime As Date
        ''' <summary>
        ''' Time of the last emission; the next batch is sized from the gap since then.
        ''' </summary>
        Private _secondsSinceLastAllocation As Date
#End Region

#Region "Constructors"
        Public Sub New(ByVal parent As ParticleSystem, _
                       ByVal origin As Vector3, _
                       ByVal value As EmissionInfo)
            _parent = parent
            _origin = origin
            _settings = value.Settings
            Rate = value.SpawnRate
            ' A zero Duration keeps the emitter active only until the clock moves past its
            ' creation time.
            Me.EndTime = Date.Now + value.Duration
            _secondsSinceLastAllocation = Date.Now
        End Sub
#End Region

#Region "Update"
        Public Sub EmitParticles()
            If IsActive() = False Then Return

            'Calculate time difference
            Dim timeDifference As TimeSpan = Date.Now - _secondsSinceLastAllocation
            Dim prevFrameSeconds As Single = CSng(timeDifference.TotalSeconds)

            'Calculate new particles
            Dim newParticles As Integer = CInt(Fix(prevFrameSeconds * Rate))
            ' Whole particles come from truncation, and the remainder becomes the chance of one
            ' more: 0.05 s at Rate 30 is 1.5, giving 1 particle plus a second with probability
            ' 0.5, so the average matches the rate.
            If _parent._random.NextDouble < (prevFrameSeconds * Rate) - newParticles Then

                'Fractional part emits one more particle by chance
                newParticles += 1
            End If

            'Create new particles
            For i As Integer = 0 To newParticles - 1
                _parent.AddParticle(New Particle(_parent, _settings, _origin))
            Next

            ' Reset after spawning so the next call counts only new time.
            _secondsSinceLastAllocation = Date.Now
        End Sub
        Public Function IsActive() As Boolean
            Return Date.Now <= EndTime
        End Function
#End Region

    End Class

    ''' <summary>
    ''' Holds shared ranges for particles; the defaults give omnidirectional, relatively bounded
    ''' particles with alpha 1, a one-second life and speed 32.
    ''' </summary>
    Public Class EmitterSettings

#Region "Death Behavior"
        ''' <summary>Emission started where a particle is removed, either when it expires or when it is replaced.</summary>
        Public SpawnInfo As EmissionInfo
#End Region

        ''' <summary>Selects how particle directions are generated.</summary>
        Public DirectionMode As DirectionType
        ''' <summary>In <see cref="DirectionType.Directional"/> mode, controls the random spread of the particle direction.</summary>
        Public _spread As Single

        ''' <summary>
        ''' The default, Relative, offsets MinBounds and MaxBounds by each particle's spawn point.
        ''' </summary>
        Public PositionMode As PositionType

        Public MinAlpha As Single = 1
        Public MaxAlpha As Single = 1

        ''' <summary>
        ''' Multiplier applied to alpha on every update; 1 keeps alpha constant.
        ''' </summary>
        Public AlphaDecay As Single = 1

        ''' <summary>Particle minimum lifespan.</summary>
        Public MinLifetime As New TimeSpan(0, 0, 1)
        ''' <summary>Particle maximum lifespan.</summary>
        Public MaxLifetime As New TimeSpan(0, 0, 1)

        Public MinSpeed As Single = 32
        Public MaxSpeed As Single = 32

        ''' <summary>
        ''' Unit heading used in Directional mode, changed only by SetDirection.
        ''' </summary>
        Private _direction As Vector3 = Vector3.Down

        ''' <summary>Minimum acceleration.</summary>
        Public MinAcceleration As New Vector3(0, 0, 0)
        ''' <summary>Maximum acceleration.</summary>
        Public MaxAcceleration As New Vector3(0, 0, 0)

        ''' <summary>Lower bound of particle's position.</summary>
        Public MinBounds As New Vector3(Single.MinValue, Single.MinValue, Single.MinValue)
        ''' <summary>Upper bound of particle's position.</summary>
        Public MaxBounds As New Vector3(Single.MaxValue, Single.MaxValue, Single.MaxValue)

        ''' <summary>
        ''' Normalizes the vector and switches to Directional mode, so setting a direction is enough
        ''' to aim particles.
        ''' </summary>
        Public Sub SetDirection(ByVal value As Vector3)
            _direction = value

            'Normalize direction
            _direction.Normalize()

            Me.DirectionMode = DirectionType.Directional
        End Sub
        ''' <summary>Obtains particle heading direction.</summary>
        Public Function GenerateDirection(ByVal generator As Random) As Vector3
            If Me.DirectionMode = DirectionType.Directional Then
                If Me._spread = 0 Then
                    Return _direction
                Else
                    ' Spread becomes a jitter range: at length 3, a spread of 2 gives atan(1)*3 ≈
                    ' 2.36, and each axis gets a random offset within ±2.36 before renormalizing,
                    ' so a larger spread widens the cone.
                    Dim directionScaled As Vector3 = _direction * 3
                    Dim degreeMaxSpread As Single = CSng(Math.Atan(Me._spread * (1 / 2)) * directionScaled.Length)
                    Dim value As Vector3 = Vector3.Normalize(directionScaled + (New Vector3(NextFloat(generator, -degreeMaxSpread, degreeMaxSpread), NextFloat(generator, -degreeMaxSpread, degreeMaxSpread), NextFloat(generator, -degreeMaxSpread, degreeMaxSpread))))
                    Return value
                End If
            Else
                ' Each axis is uniform in [-1, 1) and the vector is left unnormalized, so its
                ' length ranges up to about 1.73.
                Return New Vector3((CSng(generator.NextDouble) * 2 - 1), (CSng(generator.NextDouble) * 2 - 1), (CSng(generator.NextDouble) * 2 - 1))
            End If
        End Function

        Public Enum DirectionType
            Omnidirectional
            Directional
        End Enum
        Public Enum PositionType As Byte
            Relative
            Absolute
        End Enum
    End Class

    ''' <summary>
    ''' Signature for handlers that Emit notifies with the EmissionInfo being started.
    ''' </summary>
    Public Delegate Sub EmissionHandler(ByVal info As EmissionInfo)

#End Region

End Class
