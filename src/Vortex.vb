' Models a pooled vortex registered in a World's vortex list. Spawn sets it up, Update fires
' particle arcs and grows or decays its strength, and ApplyToTarget pulls, destroys or drains
' objects inside its radius. Strength drives both pull force and radius, grows by 1000 per update
' inside the core bounds and shrinks by 10 outside, where it is capped at 24000. When strength
' reaches zero, SetStrength bursts particles and removes the vortex from the list, so IsActive
' reports false.
Imports Microsoft.Xna.Framework
Imports Microsoft.Xna.Framework.Audio
Imports Microsoft.Xna.Framework.Graphics

Friend NotInheritable Class Vortex
    Inherits PoolableObject

    Private _world As World
    Private _position As Vector3
    Private _strength As Integer
    Private _rippleCountdown As Integer
    Private _shotCountdown As Integer
    Private _level As Integer
    Private Emitter As AudioEmitter
    Private Attacker As SpaceObject

    ''' <summary>
    ''' Past the ten-vortex limit, gets an instance through PoolableObject.Create, fills its fields,
    ''' plays the cue at its emitter and adds it to the world's list.
    ''' </summary>
    Shared Function Spawn(ByVal world As World, _
                          ByVal loc As Vector3, _
                          ByVal pow As Integer, _
                          ByVal level As Integer, _
                          ByVal att As SpaceObject) As Vortex
        ' Returns Nothing when world.fhy.ffv() is 10 or more, so callers must allow for no vortex.
        If world.Vortices.Count() >= 10 Then Return Nothing
        Dim vt As Vortex = PoolableObject.Create(Of Vortex)(New Object() {})
        vt._world = world
        vt._position = loc
        vt._strength = pow
        vt._level = level
        vt.Emitter = New AudioEmitter
        vt.Emitter.Position = loc
        ExceptionReporter.Game.Audio.PlayCueAt("vortex", vt.Emitter, New AudioParameter() {})
        vt.Attacker = att
        world.Vortices.Add(vt)
        Return vt
    End Function

    Friend Function IsInsideBounds() As Boolean
        Return _world.Core.ContainsPoint(GetPosition())
    End Function

    Friend Function IsActive() As Boolean
        Return _strength > 0
    End Function

    ''' <summary>
    ''' Drains only unshielded objects, capped at _level and at remaining health.
    ''' </summary>
    Friend Function GetDrainAmount(ByVal p As SpaceObject) As Integer
        If p.GetShields() > 0 Then
            Return 0
        End If
        Return Math.Min(_level, p.GetHealth())
    End Function

    ''' <summary>
    ''' Shield loss per call is capped at _level and at the shields left, so shields stay
    ''' non-negative here.
    ''' </summary>
    Friend Function GetFeedAmount(ByVal m As SpaceObject) As Integer
        If m.GetShields() > 0 Then
            Return Math.Min(_level, m.GetShields())
        End If
        Return 0
    End Function

    Friend Function GetStrength() As Integer
        Return _strength
    End Function

    ''' <summary>
    ''' The 24000 cap applies only outside the core; inside, strength keeps growing. At zero or
    ''' below, strength is clamped to 0, 32 particles burst and the vortex unregisters.
    ''' </summary>
    Friend Sub SetStrength(ByVal p As Integer)
        _strength = p
        If _strength > 24000 AndAlso Not IsInsideBounds() Then _strength = 24000
        If _strength <= 0 Then
            _strength = 0
            _world.Particles.EmitMany(32, _position, 256.0F, New Color(VectorMath.RandomVector(_world.Random, 0.0F, 1.0F)), True, 40)
            _world.Vortices.Remove(Me)
        End If
    End Sub

    Friend Function GetPosition() As Vector3
        Return _position
    End Function

    Friend Function GetAttractionForce(ByVal dis As Single) As Single
        ' dis is passed in squared. With _strength 1000 and dis 1,000,000, the result is 700000 / 6000
        ' + 50, about 166.7.
        Return (((_strength * 700.0F) / (dis * 0.006F)) + 50)
    End Function

    ''' <summary>
    ''' The 35000 cap applies only outside the core bounds.
    ''' </summary>
    Friend Function GetRadius() As Single
        Dim dis As Single = ComputeRadius(_strength, _level)
        If dis > 35000.0F AndAlso Not IsInsideBounds() Then
            Return 35000.0F
        End If
        Return dis
    End Function

    Friend Shared Function ComputeRadius(ByVal strength As Integer, ByVal level As Integer) As Single
        ' strength 10000 and level 4 give 1000 + 10000 * 0.5 = 6000.
        Return 1000.0F + (strength * ((level + 1) * 0.1F))
    End Function

    Friend Sub Update()
        If _strength > 0 Then
            ' _shotCountdown is reset to 0 after each shot, so an active vortex shoots on every
            ' update.
            If _shotCountdown <= 0 Then
                Shoot(Nothing)
                _shotCountdown = 0
            Else
                _shotCountdown -= 1
            End If
            If _world.Random.NextDouble < 0.025 Then
                ExceptionReporter.Game.Audio.PlayCueAt("vortex", Emitter, New AudioParameter() {})
            End If
            ' Outside the core from 24000, decay of 10 per update takes 2400 updates to reach
            ' zero, absent other changes.
            If IsInsideBounds() Then
                SetStrength(GetStrength() + 1000)
            Else
                SetStrength(GetStrength() - 10)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Draws three streaks converging on the centre, in segments of a fifth of the radius.
    ''' Untargeted streaks start on the radius sphere in a random colour: radius 6000 gives five
    ''' 1200-unit segments. Targeted ones start inside the target's world box in its tint.
    ''' </summary>
    Private Sub Shoot(ByVal target As SpaceObject)
        Dim color As Color = New Color(VectorMath.RandomVector(_world.Random, 0.0F, 1.0F))
        Dim len As Single = GetRadius()
        Dim segmentLength As Single = len / 5.0F
        For i As Integer = 0 To 2
            Dim loc As Vector3
            If target Is Nothing Then
                loc = GetPosition() + Vector3.Multiply(VectorMath.RandomDirection(_world.Random), len)
                _world.Particles.EmitDirected(loc, VectorMath.Direction(loc, GetPosition()), segmentLength, color, True, CInt(Fix(len / segmentLength)))
            Else
                loc = BoundingBoxHelper.RandomPointInside(_world.Random, target.GetModelInstance().GetShape().GetWorldBox())
                _world.Particles.EmitDirected(loc, VectorMath.Direction(loc, GetPosition()), segmentLength, target.GetTintColor(), False, _
                            CInt(Fix(Vector3.Distance(loc, GetPosition()) / segmentLength)))
            End If
        Next i
    End Sub

    Friend Sub ApplyToTarget(ByVal e As SpaceObject)
        Dim dis As Single = Vector3.DistanceSquared(_position, e.GetPosition())
        Dim pull As Single = GetAttractionForce(dis)
        ' Squared distance is compared with squared radius, and objects outside the radius are
        ' left alone.
        If dis <= (GetRadius() * GetRadius()) Then
            If TypeOf e Is FadingObject Then
                Dim o As FadingObject = CType(e, FadingObject)
                If Not o.IsFading() Then
                    ' Fading objects are left untouched while _level is below 5.
                    If _level < 5 Then
                        Return
                    End If
                    ' At level 5 or more, a vortex from a PlayerShip calls the object's sector
                    ' DestroyByAttacker with that ship, then falls through to the pull below.
                    If TypeOf Attacker Is PlayerShip AndAlso Not o.GetSector() Is Nothing Then
                        o.GetSector().DestroyByAttacker(CType(Attacker, PlayerShip))
                    End If
                End If
            ElseIf TypeOf e Is ChaseBehavior Then
                ' A ChaseBehavior is never pulled: with 5% chance the vortex collapses; otherwise
                ' strength drops by the object's health, e.g. 5000 minus 1200 leaves 3800, and the
                ' object dies.
                If _world.Random.NextDouble < 0.05000000074505806 Then
                    SetStrength(0)
                Else
                    SetStrength(GetStrength() - e.GetHealth())
                    e.SetHealth(0, "overcontact")
                End If
                Return
            End If
            ' Beyond the pull distance the object moves by pull along ccu and is shot. Within it,
            ' the object snaps to the centre.
            If dis >= pull * pull Then
                e.SetPosition(e.GetPosition() + Vector3.Multiply(VectorMath.Direction(e.GetPosition(), _position), pull))
                Shoot(e)
                Return
            End If
            e.SetPosition(GetPosition())
            ' The feed is taken before shields drop and the drain after. So when shields reach
            ' zero in this call, health is drained in the same call. Both are capped at
            ' _level.
            If _level >= 5 Then
                Dim strength As Integer = GetFeedAmount(e)
                e.SetShields(e.GetShields() - strength)
                Dim drained As Integer = GetDrainAmount(e)
                e.AdjustHealth(-drained, "shook")
                SetStrength(GetStrength() + drained)
                ' The kill is recorded only when the attacker is alive and defined as SpawnKind02,
                ' and it is then cast to PlayerShip.
                If Not e.IsAlive() AndAlso Not Attacker Is Nothing AndAlso Attacker.IsAlive() _
                    AndAlso Attacker.GetDefinitionData() Is SpawnData.SpawnKind02 Then
                    CType(Attacker, PlayerShip).Record.AddEntitiesDestroyedByVortexes(e.GetDefinitionData().GetTypeIndex())
                End If
            End If
        End If
    End Sub

    Friend Sub DrawIndicator(ByVal camera As Camera2, ByVal distortion As DistortionRenderer)
        ' Throttles ripples to one per 9 calls: _rippleCountdown counts down from 8.
        If _rippleCountdown <> 0 Then
            _rippleCountdown -= 1
            Return
        End If
        Dim Loc As Vector3 = camera.Project(_position)
        ' Skips when the projected point is off-screen or deeper than 1, then turns it into
        ' viewport fractions for the ripple centre.
        If (Loc.X < 0 OrElse Loc.Y < 0 OrElse Loc.X > camera.Viewport().Width OrElse Loc.Y > camera.Viewport().Height) _
            OrElse Loc.Z > 1 Then Return
        Loc.X /= camera.Viewport().Width
        Loc.Y /= camera.Viewport().Height
        Dim ripple As DistortionRenderer.Ripple = New DistortionRenderer.Ripple(New Vector2(Loc.X, Loc.Y))
        ripple.Speed = 0.8F
        Dim dist As Single = Vector3.DistanceSquared(camera.Forward(), _position)
        ' Scale falls with squared distance from camera.Forward() to the vortex, reaching 0 at
        ' 24000 units; 288,000,000 squared gives 0.5, floored at 0.1.
        ripple.Scale = 1.0F - (dist / (24000.0F * 24000.0F))
        If ripple.Scale < 0.1F Then ripple.Scale = 0.1F
        distortion.AddRipple(ripple) : _rippleCountdown = 8
    End Sub
End Class
