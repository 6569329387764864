' A spark effect centered on the world origin. The emitter spawns up to 500 SparkParticle sprites,
' one per Update, and sometimes emits a randomly colored drifting particle with a sound. Each
' SparkParticle keeps its emitter for the radius and the Emitting flag. It wanders between random
' destinations on a sphere or a flattened shell, shading toward white below Z zero and toward
' black above it.
Imports Microsoft.Xna.Framework
Imports Microsoft.Xna.Framework.Graphics

Friend NotInheritable Class SparkEmitter
    Friend Shared Texture As Graphics.Texture2D
    Private _world As World
    Private _bounds As BoundsTransform
    Private _range As Single
    Private _spawnedCount As Integer 'number of them created so far
    Private _emitter As New Audio.AudioEmitter
    Friend Emitting As Boolean = True

    Friend Sub New(ByVal s_ As World, ByVal range_ As Single)
        Me._world = s_
        _range = range_
        ' The bounds are a box with sides of length range, centered on the origin.
        _bounds = BoundsTransform.CreateFromShape(New OrientedBox(New Vector3(-range_ * 0.5F, -range_ * 0.5F, -range_ * 0.5F), _
                                    New Vector3(range_ * 0.5F, range_ * 0.5F, range_ * 0.5F)))

        ExceptionReporter.Game.Audio.PlayCueAt(StringResolver.Lookup(1016165327), _emitter)
    End Sub

    Friend Function GetRadius() As Single
        Return _range
    End Function

    Friend Function GetBounds() As BoundsTransform
        ' Every call resets the transform to no translation, so the box always stays at the
        ' origin.
        _bounds.SetTransform(Matrix.CreateTranslation(0, 0, 0))
        Return _bounds
    End Function

    Friend Function ContainsPoint(ByVal pos_ As Vector3) As Boolean
        ' Tests against a sphere of radius range around the origin, not against the box from
        ' GetBounds.
        Return pos_.LengthSquared <= _range * _range
    End Function

    Friend Sub Update()
        If (_spawnedCount < 500) Then
            _world.SpriteRenderer.Spawn(Of SparkParticle)(Texture, Vector3.Zero, New Object() {Me})
            _spawnedCount += 1
        End If

        ' About one update in twenty emits. Next(0, 255) gives channels from 0 to 254. The drift
        ' direction is Up rotated about Z, so it stays in the XY plane.
        If (_world.Random.NextDouble < 0.05) Then
            Dim drawcolor_ As Color = New Color(CByte(_world.Random.Next(0, 255)), CByte(_world.Random.Next(0, 255)), CByte(_world.Random.Next(0, 255)))
            _world.Particles.EmitWithDrift(Vector3.Zero, Vector3.TransformNormal(Vector3.Up, Matrix.CreateRotationZ(6.28F * CSng(_world.Random.NextDouble))), _
                        _range * 0.33F, drawcolor_, False, 20)
            ExceptionReporter.Game.Audio.PlayCueAt(StringResolver.Lookup(1016165343), _emitter)
        End If
    End Sub

    Friend NotInheritable Class SparkParticle
        Inherits InstancedSpriteRenderer.BatchedSprite

        'INITIALIZATION
        Private _emitter As SparkEmitter
        Private _velocity As Vector3
        Private _mode As SparkMode
        Private _baseColor As Color
        Private _destination As Vector3
        Public Overrides Sub Configure(ByVal parameters_() As Object)
            MyBase.Configure(parameters_)
            _emitter = DirectCast(parameters_(0), SparkEmitter)
            _velocity = VectorMath.RandomDirection(GetRandom)

            Restart()
        End Sub
        Private Sub Restart()
            _baseColor = New Color(CByte(GetRandom.Next(256)), CByte(GetRandom.Next(256)), CByte(GetRandom.Next(256)))
            SetColor(_baseColor)
            ' The scale falls between 512 and 2536.
            SetScale(2024.0F * CSng(GetRandom.NextDouble) + 512.0F)
            ' Each spark picks wave or surface mode with equal odds and keeps that mode for every
            ' later destination.
            If (GetRandom.NextDouble < 0.5) Then
                StartWave()
            Else
                StartSurface()
            End If
        End Sub

        'ROUTINE
        Private Sub StartWave()
            _destination = VectorMath.RandomDirection(GetRandom) * _emitter.GetRadius
            _mode = SparkMode.wave
        End Sub
        Private Sub StartSurface()
            _destination = VectorMath.RandomDirection(GetRandom) * _emitter.GetRadius * 1.33F
            ' Surface destinations reach 1.33 times the radius but are squashed to a tenth in Z,
            ' which keeps them near the Z = 0 plane.
            _destination.Z *= 0.1F
            _mode = SparkMode.surface
        End Sub


        'PROGRAMMING
        Public Overrides Sub Tick()
            MyBase.Tick()

            ' Once the emitter stops emitting, sparks stop moving and recoloring but still run the
            ' base tick.
            If (_emitter.Emitting = False) Then Return

            Dim dist_ As Vector3 = VectorMath.Direction(GetPosition, _destination)
            _velocity = Vector3.Lerp(_velocity, dist_, 0.5F)

            Dim fulldist_ As Single = Vector3.Distance(GetPosition, _destination)
            ' The step is a tenth of the remaining distance, clamped to 10..512. For example,
            ' distance 2000 gives 200, 50 gives 10, and 8000 gives 512.
            Dim surfacing_ As Single = fulldist_ * 0.1F
            If (surfacing_ > 512) Then surfacing_ = 512
            If (surfacing_ < 10) Then surfacing_ = 10

            SetPosition(GetPosition + (_velocity * surfacing_))
            ' Once within one step of its destination, the spark picks a new destination in the
            ' same mode.
            If (fulldist_ <= surfacing_) Then
                If (_mode = SparkMode.surface) Then
                    StartSurface()
                Else
                    StartWave()
                End If
            End If

            ' The ratio is the absolute Z over the radius, capped at 1. For example, Z at minus
            ' half the radius gives 0.5: the color blends halfway back to the base color, then
            ' halfway toward white.
            Dim submergeratio_ As Single = GetPosition.Z / _emitter.GetRadius
            If (submergeratio_ < 0) Then submergeratio_ *= -1
            If (submergeratio_ > 1) Then submergeratio_ = 1
            Dim currentcolor_ As Color = GetColor
            Dim currentcolor_i As Vector3 = currentcolor_.ToVector3
            Dim surfacecolor_i As Vector3 = _baseColor.ToVector3

            'blend with surface color
            currentcolor_i = Vector3.Lerp(currentcolor_i, surfacecolor_i, 1.0F - submergeratio_)
            If (GetPosition.Z < 0) Then
                currentcolor_i = Vector3.Lerp(currentcolor_i, Vector3.One, submergeratio_)
            Else
                currentcolor_i = Vector3.Lerp(currentcolor_i, Vector3.Zero, submergeratio_)
            End If
            SetColor(New Color(currentcolor_i))
        End Sub
        Private Enum SparkMode
            surface
            wave
        End Enum
    End Class
End Class
