' A SpaceObject is one game entity in a World. It keeps a position, orientation and scale turned
' into a transform and a collision proxy, health and shields, region (team) membership, and a
' place in either a sector's occupant list or World.Unsectored. Create calls Initialize, which
' resets every field and registers the object with World.Entities last. Update runs once per
' frame: it applies damage from carrying, upkeep, collisions, core healing and vortices, or
' follows tether waypoints while on a path, then steers and integrates speeds and knockback. Every
' move goes through SetPosition and AfterMove, which re-file the sector and rebuild the transform.
' Die hands over to OnRemoved, which unregisters the object from every shared list.
Imports Microsoft.Xna.Framework
Imports Microsoft.Xna.Framework.Graphics

Partial Friend Class SpaceObject : Implements IComparable(Of SpaceObject)
   ''' <summary>
   ''' Shared models for shields and the selection ring. They must be assigned before any Draw, and
   ''' DrawShieldEffect divides by ShieldModel's bounding radius.
   ''' </summary>
   Friend Shared ShieldGlowModel As InstancedModel2
   Friend Shared ShieldModel As InstancedModel2
   Friend Shared SelectionModel As InstancedModel2

   Protected World As World
   Private _sector As StarSystem
   Protected IsDestroyed As Boolean
   ''' <summary>
   ''' Non-null while the object travels along a tether. While it is set, UpdateSector keeps the
   ''' object out of every sector, and Update follows waypoints instead of running its usual logic.
   ''' </summary>
   Protected CurrentPath As Tether.Anchor
   ''' <summary>
   ''' Index into the current tether's Waypoints. AttachToPath sets the step to +1 or -1, depending
   ''' on which end the object entered from.
   ''' </summary>
   Private _waypointIndex As Integer
   Private _waypointStep As SByte
   ''' <summary>
   ''' Frames counted down by Update. DetachFromPath sets it to 200. While either side of a
   ''' collision has it above 0, ResolveCollision pushes the two apart instead of dealing damage.
   ''' </summary>
   Protected ShieldCooldown As Integer
   ''' <summary>
   ''' Set to 40 by DetachFromPath and counted down each frame. While it is above 0, TryLockNearest
   ''' will not attach to another path.
   ''' </summary>
   Private _pathCooldown As Integer
   ''' <summary>
   ''' Slot returned by World.Entities.Add. It stays -1 until Initialize finishes, so
   ''' SetCurrentRegion skips list updates before registration.
   ''' </summary>
   Private _worldIndex As Integer
   ''' <summary>
   ''' Counts Update calls made while not disabled. Once it exceeds Definition._cost (when that is
   ''' positive), the object disables itself.
   ''' </summary>
   Protected IdleTicks As Integer
   Protected IsDisabled As Boolean
   Protected Orientation As Quaternion
   Private _transform As Matrix
   Private _scale As Vector3
   Protected Definition As EmitterConfig
   Protected Position As Vector3
   Protected ForwardSpeed As Single
   Protected StrafeSpeed As Single

   ''' <summary>
   ''' Extra displacement that Update adds to the position each frame, then decays by 0.9.
   ''' ApplyKnockback caps its length at 512.
   ''' </summary>
   Protected Knockback As Vector3
   ''' <summary>
   ''' Throttle values. A nonzero value makes Steer accelerate the matching speed, capped at _range
   ''' times the throttle. Zero lets Update decay that speed.
   ''' </summary>
   Protected ThrustForward As Single
   Protected ThrustStrafe As Single

   Private _health As Integer
   Protected Shields As Integer
   ''' <summary>
   ''' Set to 2 when shields rise. Update lowers it by 0.05 per frame until it reaches 1 or less,
   ''' then sets it to 0. DrawShieldRing uses it as the ring size.
   ''' </summary>
   Protected HitFlash As Single

   ''' <summary>
   ''' The assigned region is the team the object belongs to. The current region is the team it
   ''' counts for now, and the world and sector lists are keyed by it.
   ''' </summary>
   Private _assignedRegion, _currentRegion As SpawnInfo
   ''' <summary>
   ''' _carrier is the object carrying this one; _tethered is the object this one carries.
   ''' TryLatchOn and Release set both ends together.
   ''' </summary>
   Private _carrier, _tethered As SpaceObject
   ''' <summary>
   ''' Non-null while a chase order exists. StartChase and StartChaseAt refuse a second order, and
   ''' ClearBonds clears it.
   ''' </summary>
   Private _moveOrder As MoveOrder
   Protected ModelInstance As BoundsTransform
   ''' <summary>
   ''' Leaf in World.CollisionTree. The first RebuildTransform creates and inserts it, and OnRemoved
   ''' takes it out.
   ''' </summary>
   Private _boundsProxy As BoundsProxy
   ''' <summary>
   ''' While set, Steer does nothing and SetHealth shrinks the scale with health. It is cleared once
   ''' health reaches the maximum.
   ''' </summary>
   Protected Leash As SpaceObject
   Protected Emitter As Audio.AudioEmitter
   Protected SoundCue As SoundHandle

   Protected LastUpdateFrame As Integer
   ''' <summary>
   ''' LastHitTime is an Environment.TickCount value, with Integer.MinValue meaning never hit.
   ''' LastHitFrame is a frame count that drives the shield pulse and the recoil jitter.
   ''' </summary>
   Protected LastHitTime, LastHitFrame As Integer

   ''' <summary>
   ''' Result of the last QueueSphere call for a model part. With several parts, the last part drawn
   ''' decides it.
   ''' </summary>
   Friend IsVisible As Boolean

   ''' <summary>
   ''' While set, GetDesirability returns 1 for any target except SpawnKind11.
   ''' </summary>
   Protected IsInvulnerable As Boolean


   ''' <summary>
   ''' Does no setup itself. Instances become usable through Create, which runs Initialize.
   ''' </summary>
   Friend Sub New()
   End Sub
   ''' <summary>
   ''' Shared by all instances. AdvanceSpin moves it and DrawShieldEffect spins every shield by it,
   ''' so all shields turn in step.
   ''' </summary>
   Protected Shared SpinAngle As Single = 0

   ''' <summary>
   ''' Reason passed to Die. Update hands it to Die again whenever health is not positive.
   ''' </summary>
   Protected DeathReason As String = String.Empty
   ''' <summary>
   ''' Returns Nothing when World.Entities is full, so callers must check the result before using
   ''' it.
   ''' </summary>
   Friend Shared Function Create(ByVal targetWorld As World, ByVal startPosition As Vector3, ByVal config As EmitterConfig, ByVal region As SpawnInfo) As SpaceObject
      If targetWorld.Entities.IsFull Then Return Nothing
      Dim created As New SpaceObject
      created.Initialize(targetWorld, startPosition, config, region)
      Return created
   End Function
   ''' <summary>
   ''' Returns the fields to defaults so Initialize starts from a known state. It also gives the
   ''' object a fresh AudioEmitter.
   ''' </summary>
   Private Sub ResetState()
      World = Nothing
      _sector = Nothing
      IsDestroyed = False
      CurrentPath = Nothing
      _waypointIndex = -1
      _waypointStep = 0
      ShieldCooldown = 0
      _worldIndex = -1
      IdleTicks = 0
      IsDisabled = False
      Orientation = Quaternion.Identity
      _transform = Matrix.Identity
      _scale = Vector3.One
      Definition = Nothing
      Position = Vector3.Zero
      ForwardSpeed = 0
      StrafeSpeed = 0
      Knockback = Vector3.Zero
      ThrustForward = 0
      ThrustStrafe = 0
      _health = 0
      Shields = 0

      _assignedRegion = Nothing
      _currentRegion = Nothing
      _carrier = Nothing
      _tethered = Nothing
      _moveOrder = Nothing
      ModelInstance = Nothing
      Leash = Nothing
      Emitter = New Audio.AudioEmitter
      SoundCue = Nothing
      LastUpdateFrame = 0
      ' Integer.MinValue is the never-hit marker that HasBeenHit tests for.
      LastHitTime = Integer.MinValue
   End Sub
   ''' <summary>
   ''' Order matters here. Health must be set before SetPosition, because SetPosition ignores dead
   ''' objects. The regions are set while _worldIndex is still -1, so no faction lists are touched.
   ''' World.Entities.Add runs last.
   ''' </summary>
   Protected Sub Initialize(ByVal ownerWorld As World, ByVal startPosition As Vector3, ByVal config As EmitterConfig, ByVal region As SpawnInfo)
      ResetState()

      World = ownerWorld
      Definition = config

      ModelInstance = BoundsTransform.CreateFromShape(Definition.Bounds)

      _health = Definition._maxHealth
      ' Starting shields come from the config's _step value.
      Shields = config._step

      ' With both regions still Nothing after ResetState, this also sets the current region.
      SetAssignedRegion(region)
      ' Through AfterMove this runs UpdateSector(False) and RebuildTransform, and that first
      ' rebuild creates the collision proxy. If the definition's max health is 0, the move is
      ' ignored and the position stays at zero.
      SetPosition(startPosition)
      SetScale(Vector3.One)
      ' Forced so the object is filed in its sector's occupants or in World.Unsectored even when
      ' LocateSector reports no change.
      UpdateSector(True)
      ' A cue starts only for a non-empty label. OnRemoved stops it.
      If GetDefinitionData()._label IsNot Nothing AndAlso GetDefinitionData()._label.Length > 0 Then SoundCue = ExceptionReporter.Game.Audio.PlayCueAt(GetDefinitionData()._label, Emitter)

      ' From here on, SetCurrentRegion moves the object between region lists.
      _worldIndex = World.Entities.Add(Me)
   End Sub

#Region "Location (World)"
   Friend Function GetWorld() As World
      Return World
   End Function
   Friend Function GetWorldIndex() As Integer
      Return _worldIndex
   End Function
#End Region
#Region "Sector (_sector)"
   Friend Function GetSector() As StarSystem
      Return _sector
   End Function
   ''' <summary>
   ''' _sector is cleared first, so the forced UpdateSector treats the object as unsectored. It
   ''' removes the object from World.Unsectored, not from the old sector, then files it again by
   ''' position.
   ''' </summary>
   Friend Sub ClearSector()
      _sector = Nothing
      UpdateSector(True)
   End Sub
#End Region
#Region "Path (CurrentPath)"
   Friend Function HasPath() As Boolean
      Return Not CurrentPath Is Nothing
   End Function
   Friend Function GetPathDefinition() As Tether
      If CurrentPath Is Nothing Then Return Nothing
      Return CurrentPath.GetTether
   End Function
   Friend Function GetPathRoute() As Tether.Anchor
      Return CurrentPath
   End Function
#End Region
#Region "Team (_assignedRegion)"
   Friend Function GetAssignedRegion() As SpawnInfo
      Return _assignedRegion
   End Function
   Protected Sub SetAssignedRegion(ByVal region As SpawnInfo)
      ' If the object still counts for its assigned team, the current team follows the change. If
      ' it currently counts for another team, only the assignment changes.
      If _currentRegion Is _assignedRegion Then SetCurrentRegion(region)
      _assignedRegion = region
   End Sub
#End Region
#Region "Current Team (_currentRegion)"
   Friend Function GetCurrentRegion() As SpawnInfo
      Return _currentRegion
   End Function
   ''' <summary>
   ''' Assigning the same region does nothing. The previous region is passed on so each list can
   ''' move the entry from its old bucket.
   ''' </summary>
   Friend Sub SetCurrentRegion(ByVal region As SpawnInfo)
      If _currentRegion Is region Then Return

      Dim previous As SpawnInfo = _currentRegion
      _currentRegion = region

      If _worldIndex < 0 Then Return
      World.Entities.ChangeRegion(previous, Me)
      ' Only the list that currently holds the object is updated: the sector's occupants or
      ' World.Unsectored.
      If GetSector() IsNot Nothing Then
         GetSector()._occupants.ChangeRegion(previous, Me)
      Else
         World.Unsectored.ChangeRegion(previous, Me)
      End If
   End Sub
#End Region
#Region "State"
   Friend Function IsAlive() As Boolean
      Return GetHealth() > 0
   End Function
#End Region

#Region "Incapacitation"
   Friend Function CheckDisabled() As Boolean
      Return IsDisabled
   End Function
   ''' <summary>
   ''' The cue and OnDisabled fire only on the change from enabled to disabled. Re-enabling, or
   ''' disabling again, is silent.
   ''' </summary>
   Friend Sub SetDisabled(ByVal disabled As Boolean)
      If Not IsDisabled Then
         If disabled Then
            ExceptionReporter.Game.Audio.PlayCueAt(StringResolver.Lookup(1016144056), Emitter)
            OnDisabled()
         End If
      End If
      IsDisabled = disabled
   End Sub
   Protected Overridable Sub OnDisabled()

   End Sub
#End Region

#Region "Shields"
   ''' <summary>
   ''' Equals 1 minus shields/50, with a floor of 0.05. For example, 10 shields give 0.8, and 48
   ''' shields give 0.04, which is raised to 0.05. GetCollisionDamage multiplies the damage an
   ''' attacker deals by the target's factor.
   ''' </summary>
   Friend Function GetSpeedFactor() As Single
      If GetShields() <= 0 Then Return 1
      Dim factor As Single = 1 - (GetShields() / 50.0F)
      If factor < 0.05F Then Return 0.05F
      Return factor
   End Function

   Friend Function GetShields() As Integer
      Return Shields
   End Function
   ''' <summary>
   ''' Negative values clamp to 0. Any rise over the old value sets HitFlash to 2.
   ''' </summary>
   Friend Sub SetShields(ByVal value As Integer)
      Dim oldShields As Integer = Shields
      Shields = value
      If Shields < 0 Then
         Shields = 0
      ElseIf Shields > oldShields Then
         HitFlash = 2
      End If
   End Sub
   Friend Function IsShielded() As Boolean
      Return Shields >= 1
   End Function
#End Region
#Region "Life"

   Protected Overridable Sub OnDeath()
   End Sub

   Friend Function GetHealth() As Integer
      Return _health
   End Function
   Friend Sub AdjustHealth(ByVal amount As Integer, ByVal reason As String)
      SetHealth(_health + amount, reason)
   End Sub
   ''' <summary>
   ''' The change is reported before the branches below, and a leash ends at full health. Above the
   ''' health limit, DamageFraction(1) applies the whole health as damage; ApplyDamage caps that at
   ''' current health, so the object reaches 0 and dies. Example: max 100 and not fixed gives a
   ''' limit of 300, so setting 301 kills it.
   ''' </summary>
   Friend Sub SetHealth(ByVal value As Integer, ByVal reason As String)
      Dim delta As Integer = value - _health
      _health = value
      If delta <> 0 Then OnHealthChanged(delta)
      If GetHealth() >= GetMaxHealth() AndAlso HasLeash() Then ClearLeash()

      If _health > GetHealthLimit() Then
         DamageFraction(1, 0, StringResolver.Lookup(1016143946) & reason)
      ElseIf _health <= 0 Then
         ' Health is clamped to 0 before Die, so GetHealth never reports a negative value
         ' afterwards.
         _health = 0 : Die(reason)
      ElseIf HasLeash() Then
         ' A leashed object scales to health/max × 0.5 + 0.5, capped at 1. For example, 40 of 100
         ' health gives 0.7.
         Dim ratio As Single
         ratio = _health / GetMaxHealth() : ratio = ratio * 0.5F + 0.5F
         If ratio > 1 Then ratio = 1
         SetScale(New Vector3(ratio, ratio, ratio))
      End If
   End Sub
   ''' <summary>
   ''' IsDestroyed makes repeat calls no-ops, which matters because Update calls Die every frame
   ''' while health is 0. OnDeath runs while the object is still registered. OnRemoved then detaches
   ''' it from the world.
   ''' </summary>
   Private Sub Die(ByVal reason As String)
      If IsDestroyed Then Return
      DeathReason = reason
      World.DeathTracker.Register(Me) : SetShields(0)
      For burst As Integer = 0 To 8 - 1
         World.Particles.Emit(GetPosition, 256, GetTintColor, False, 10)
      Next

      ExceptionReporter.Game.Audio.PlayCueAt(StringResolver.Lookup(1016143956), Emitter)
      OnDeath()
      IsDestroyed = True
      OnRemoved()
   End Sub
   ''' <summary>
   ''' Unregisters the object from everything shared. That covers the collision tree, its sound cue,
   ''' orders that involve it, the object it carries, its carrier, its sector or unsectored list,
   ''' World.Entities and the world itself.
   ''' </summary>
   Friend Overridable Sub OnRemoved()
      If _boundsProxy IsNot Nothing Then World.CollisionTree.Remove(_boundsProxy) : _boundsProxy = Nothing

      If SoundCue IsNot Nothing AndAlso Not SoundCue.IsDisposed Then SoundCue.Stop(Audio.AudioStopOptions.Immediate)
      ClearBonds()
      If GetTether() IsNot Nothing Then Release(False)
      ' The carrier's Release clears both the carrier's _tethered and this object's _carrier.
      If GetCarrier() IsNot Nothing Then _carrier.Release(False)
      If GetSector() Is Nothing Then World.Unsectored.Remove(Me) Else GetSector.RemoveOccupant(Me)
      World.Entities.Remove(Me)
      World.RemoveObject(Me)
   End Sub
   Protected Overridable Sub OnHealthChanged(ByVal delta As Integer)
   End Sub

#Region "Tunable Needs"
   ''' <summary>
   ''' Fixed definitions have effectively no overflow limit. Others overflow above three times max
   ''' health, so max 200 gives 600.
   ''' </summary>
   Friend Overridable Function GetHealthLimit() As Integer
      If GetDefinitionData._isFixed Then Return Integer.MaxValue

      Return GetMaxHealth() * 3
   End Function
   Friend Overridable Function GetMaxHealth() As Integer
      Return GetDefinitionData()._maxHealth
   End Function
   Friend Function IsHealthy() As Boolean
      Return GetHealth() >= GetHealthyThreshold()
   End Function
   ''' <summary>
   ''' Ten percent of max health, capped at 100. For example, 500 gives 50, and 2000 gives 200,
   ''' which is capped to 100.
   ''' </summary>
   Friend Function GetHealthyThreshold() As Integer
      Dim threshold As Integer = CInt(Fix(GetMaxHealth() * 0.1F))
      If threshold < 100 Then Return threshold
      Return 100
   End Function
   ''' <summary>
   ''' Only repeating definitions qualify. It is also used by Steer to pick TryFollowLeader.
   ''' </summary>
   Friend Function CanRetreat() As Boolean
      If Not GetDefinitionData()._isRepeating Then Return False
      Return GetHealth() <= GetLowHealthThreshold()
   End Function
   Friend Function IsOverMaxHealth() As Boolean
      If Not GetDefinitionData()._isRepeating Then Return False
      Return GetHealth() > GetMaxHealth()
   End Function
   ''' <summary>
   ''' Thirty percent of max health, capped at 450. For example, 1000 gives 300, and 2000 gives 600,
   ''' which is capped to 450.
   ''' </summary>
   Friend Overridable Function GetLowHealthThreshold() As Integer
      Dim threshold As Integer = CInt(Fix(GetMaxHealth() * 0.3F))
      If threshold < 450 Then Return threshold
      Return 450
   End Function
#End Region
#Region "Leash"
   Friend Function HasLeash() As Boolean
      Return Leash IsNot Nothing
   End Function
   ''' <summary>
   ''' Restoring unit scale also rebuilds the transform and collision bounds.
   ''' </summary>
   Friend Sub ClearLeash()
      If Not HasLeash() Then Return
      Leash = Nothing

      SetScale(New Vector3(1, 1, 1))
   End Sub
#End Region
#Region "Sound Emitter (Emitter)"
   Friend Function GetEmitter() As Audio.AudioEmitter
      Return Emitter
   End Function
   ''' <summary>
   ''' The scale is not adjusted here. It shrinks on the next SetHealth that keeps health between 0
   ''' and the limit.
   ''' </summary>
   Friend Sub SetLeash(ByVal leader As HostileShip)
      Leash = leader
   End Sub
#End Region

   ''' <summary>
   ''' True when the object is disabled or has dropped below the healthy threshold.
   ''' </summary>
   Friend Function IsIdle() As Boolean
      If CheckDisabled() Then Return True
      Return Not IsHealthy()
   End Function

   ''' <summary>
   ''' Adds the truncated distance of the sector from the origin to the definition's hash. An
   ''' unsectored object gets the bare definition hash.
   ''' </summary>
   Friend Function GetHashSeed() As Integer
      Dim seed As Integer = Definition.GetHashCode

      Dim sector As StarSystem = GetSector()
      If Not sector Is Nothing Then seed += CInt(Fix(sector.GetPosition.Length()))

      Return seed
   End Function

   Friend Function GetWorldTransform() As Matrix
      Return _transform
   End Function

   Friend Function GetModelInstance() As BoundsTransform
      Return ModelInstance
   End Function

#Region "Motion"
   ''' <summary>
   ''' Forward speed moves along the forward vector, and strafe speed along the negated right
   ''' vector, so positive strafe moves left. For example, forward 3 and strafe 4 normalize to 0.6
   ''' forward and 0.8 left. A stationary object returns zero.
   ''' </summary>
   Friend Function GetHeadingDirection() As Vector3
      Dim heading As Vector3 = Vector3.Zero
      If GetForwardSpeed() <> 0 Then heading += GetForwardVector() * ForwardSpeed
      If GetStrafeSpeed() <> 0 Then heading += (GetRightVector() * -1) * StrafeSpeed
      If heading = Vector3.Zero Then Return Vector3.Zero
      Return Vector3.Normalize(heading)
   End Function
   ''' <summary>
   ''' XNA's Vector3.Forward is -Z, rotated here by the current orientation.
   ''' </summary>
   Friend Function GetForwardVector() As Vector3
      Return Vector3.TransformNormal(Vector3.Forward, Matrix.CreateFromQuaternion(Orientation))
   End Function
   Friend Function GetRightVector() As Vector3
      Return Vector3.TransformNormal(Vector3.Right, Matrix.CreateFromQuaternion(Orientation))
   End Function
   Friend Function GetUpVector() As Vector3
      Return Vector3.TransformNormal(Vector3.Up, Matrix.CreateFromQuaternion(Orientation))
   End Function
#End Region
#Region "Color"
   Friend Function GetDefinitionData() As EmitterConfig
      Return Definition
   End Function

   Friend Function GetTintColor() As Graphics.Color
      Return ApplyTint(GetBaseColor())
   End Function
   ''' <summary>
   ''' Uses the current region's color when it has one, otherwise the definition tint. This needs a
   ''' current region to be set.
   ''' </summary>
   Protected Overridable Function GetBaseColor() As Color
      If GetCurrentRegion.HasColor Then Return GetCurrentRegion.GetColor
      Return GetDefinitionData._tint
   End Function
   ''' <summary>
   ''' Disabled objects draw gray, and full health keeps the base color. Critical objects show the
   ''' base color on half the frames, at random, which makes them flicker. Otherwise the color runs
   ''' from 25% of the base at zero health to full. For example, 60 of 100 health gives 0.25 + 0.75
   ''' × 0.6 = 0.7 of the base.
   ''' </summary>
   Protected Function ApplyTint(ByVal baseColor As Color) As Color
      If CheckDisabled() Then Return New Color(75, 75, 75)
      If GetHealth() >= GetMaxHealth() Then Return baseColor
      Dim healthRatio As Single = GetHealth() / GetMaxHealth()
      If IsCritical() Then If World.Random.NextDouble() < (50 / 100) Then Return baseColor
      Return New Color(Vector3.Lerp(baseColor.ToVector3 * 0.25F, baseColor.ToVector3, healthRatio))
   End Function
#End Region

   ''' <summary>
   ''' Uses integer division, so max health 10 makes the object critical at 2 or below.
   ''' </summary>
   Friend Function IsCritical() As Boolean
      Return GetHealth() <= (GetMaxHealth() \ 4)
   End Function
   ''' <summary>
   ''' True when health is above three quarters of the health limit. For example, a limit of 300
   ''' needs more than 225. Update emits sparks while this holds.
   ''' </summary>
   Friend Function IsNearDeath() As Boolean
      Return GetHealth() > (GetHealthLimit() - (GetHealthLimit() \ 4))
   End Function

   ''' <summary>
   ''' Draws each model part, then a selection ring scaled by 5 for non-projectiles that are not on
   ''' the player spawn team, then the shield. In the 40 frames after a hit, the shield's size
   ''' wobbles around 1, damped linearly. At frame 20 the oscillation is halved, and after frame 40
   ''' the size is 1 again.
   ''' </summary>
   Friend Overridable Sub Draw(ByVal culler As FrustumCuller)
      Dim part As Integer = 0
      Do While part < Definition._models.Count
         DrawSegment(part, culler)
         part += 1
      Loop

      If Not (TypeOf Me Is Projectile) AndAlso Not GetCurrentRegion() Is GetWorld().PlayerSpawn Then
         culler.QueueSphere(ModelInstance.GetBounds.ToBoundingSphere, SelectionModel.InstancingEffect, Matrix.CreateScale(5) * GetWorldTransform(), GetCurrentRegion().GetColor, False, HasPath())
      End If

      If GetShields() > 0 Then
         Dim pulse As Single = 1
         Dim framesSinceHit As Integer = World.GetFrameCount() - LastHitFrame
         If framesSinceHit > 0 AndAlso framesSinceHit <= 40 Then
            pulse = MathUtil.PingPongLerp(-0.5F, 0.5F, framesSinceHit, 13)
            pulse *= 1 - (framesSinceHit / 40.0F)
            pulse += 1
         End If
         DrawShieldEffect(culler, Vector3.Zero, pulse)
      End If
   End Sub
   ''' <summary>
   ''' Sized by HitFlash, so the ring collapses to nothing once HitFlash has decayed to 0.
   ''' </summary>
   Friend Sub DrawShieldRing(ByVal culler As FrustumCuller)
      DrawShieldEffect(culler, Vector3.Zero, HitFlash)
   End Sub
   Protected Overridable Sub DrawSegment(ByVal index As Integer, ByVal culler As FrustumCuller)
      DrawPart(index, GetDrawTransform(), culler)
   End Sub
   ''' <summary>
   ''' Each part overwrites IsVisible, so the last part's culling result is the one kept.
   ''' </summary>
   Protected Overridable Sub DrawPart(ByVal index As Integer, ByVal transform As Matrix, ByVal culler As FrustumCuller)
      IsVisible = culler.QueueSphere(ModelInstance.GetBounds.ToBoundingSphere(), Definition._models(index).GetModel().InstancingEffect, transform, GetTintColor(), False, HasPath())
   End Sub
   ''' <summary>
   ''' Only unshielded objects shake. In the 40 frames after a hit, a random translation is drawn
   ''' each call. Its length is the remaining strength times 10% of the bounds radius; for example,
   ''' radius 50 at frame 10 gives 0.75 × 5 = 3.75.
   ''' </summary>
   Protected Function GetRecoilOffset() As Matrix
      If Shields > 0 Then Return Matrix.Identity
      Dim offset As Matrix = Matrix.Identity
      Dim framesSinceHit As Integer = World.GetFrameCount() - LastHitFrame
      If framesSinceHit > 0 AndAlso framesSinceHit <= 40 Then
         Dim strength As Single = 1 - ((World.GetFrameCount() - LastHitFrame) / 40.0F)

         offset = Matrix.CreateTranslation(VectorMath.RandomDirection(World.Random) * (strength * ModelInstance.GetBounds.GetRadius * 0.1F))
      End If
      Return offset
   End Function
   ''' <summary>
   ''' The offset is multiplied before the world transform, so it is applied in model space and is
   ''' scaled and rotated with the object.
   ''' </summary>
   Protected Overridable Function GetDrawTransform() As Matrix
      Return GetRecoilOffset() * GetWorldTransform()
   End Function
   ''' <summary>
   ''' Spins the shield model about all three axes by the shared SpinAngle. It then scales the model
   ''' so its bounding radius matches the object's world radius times size, and places it with the
   ''' world transform. The same transform is queued once with the shield model and once with the
   ''' glow model, with the flag set.
   ''' </summary>
   Protected Sub DrawShieldEffect(ByVal culler As FrustumCuller, ByVal offset As Vector3, ByVal size As Single)
      Dim spin As Matrix = Matrix.CreateFromYawPitchRoll(SpinAngle, SpinAngle, SpinAngle) * Matrix.CreateTranslation(offset)
      Dim unitScale As Single = (1 / ShieldModel.GetBoundingSphere.Radius)
      Dim bounds As BoundSphereVolume = GetModelInstance().GetBounds
      Dim shieldTransform As Matrix = spin * Matrix.CreateScale(unitScale * bounds.GetWorldRadius * size) * GetWorldTransform()
      culler.QueueSphere(ModelInstance.GetBounds.ToBoundingSphere(), ShieldModel.InstancingEffect, shieldTransform, Color.White, False, HasPath())
      culler.QueueSphere(ModelInstance.GetBounds.ToBoundingSphere(), ShieldGlowModel.InstancingEffect, shieldTransform, Color.White, True, HasPath())
   End Sub

#Region "Vector"
   Friend Function GetForwardSpeed() As Single
      Return ForwardSpeed
   End Function
   Friend Function GetStrafeSpeed() As Single
      Return StrafeSpeed
   End Function
   Friend Function GetSpeed() As Single
      Return Math.Sqrt(GetForwardSpeed() * GetForwardSpeed() + GetStrafeSpeed() * GetStrafeSpeed())
   End Function
#End Region

   ''' <summary>
   ''' Places a carried object behind its carrier along the carrier's forward vector. It needs
   ''' _carrier to be non-null.
   ''' </summary>
   Friend Function GetFollowPosition() As Vector3
      Return _carrier.GetPosition - _carrier.GetForwardVector() * GetFormationSpacing(Me, _carrier)
   End Function
   ''' <summary>
   ''' Sum of both world radii plus a 10 unit gap. For example, radii 20 and 30 give 60.
   ''' </summary>
   Friend Shared Function GetFormationSpacing(ByVal follower As SpaceObject, ByVal leader As SpaceObject) As Single
      Dim followerBounds As BoundSphereVolume = follower.GetModelInstance.GetBounds
      Return followerBounds.GetWorldRadius + leader.GetModelInstance.GetBounds.GetWorldRadius + 10
   End Function
   Private Sub BeforeMove()
   End Sub
   ''' <summary>
   ''' Runs after every position change. Reading the carried object's position already snaps it
   ''' behind this one, so the SetPosition that follows returns early because that object has a
   ''' carrier. A NaN position kills the object.
   ''' </summary>
   Private Sub AfterMove()
      UpdateSector(False)
      If GetTether() IsNot Nothing Then GetTether().SetPosition(GetTether.GetPosition)

      RebuildTransform()

      If Single.IsNaN(Position.X) Then Console.WriteLine(StringResolver.Lookup(1016143992)) : Die(StringResolver.Lookup(1016143884))
   End Sub
   ''' <summary>
   ''' Reading a carried object's position can move it: it snaps to the follow point and rebuilds
   ''' its transform and sector.
   ''' </summary>
   Friend Function GetPosition() As Vector3
      If GetCarrier() IsNot Nothing Then
         Dim followPosition As Vector3 = GetFollowPosition()
         If Position <> followPosition Then BeforeMove() : Position = followPosition : AfterMove()
      End If
      If Single.IsNaN(Position.X) Then Console.WriteLine(StringResolver.Lookup(1016143992))
      Return Position
   End Function
   ''' <summary>
   ''' NaN positions are rejected. Dead or carried objects never move through here.
   ''' </summary>
   Friend Sub SetPosition(ByVal newPosition As Vector3)
      If Single.IsNaN(newPosition.X) Then Console.WriteLine(StringResolver.Lookup(1016143889)) : Return

      If Not IsAlive() Then Return
      If GetCarrier() IsNot Nothing Then Return

      BeforeMove() : Position = newPosition : AfterMove()
   End Sub
   ''' <summary>
   ''' Off a path, the object is re-filed when LocateSector reports a change for _sector or when
   ''' forced. It leaves the list for the previous sector and joins the one for the new _sector. On
   ''' a path, it leaves any sector for World.Unsectored and _sector is cleared.
   ''' </summary>
   Private Sub UpdateSector(ByVal force As Boolean)
      If CurrentPath Is Nothing Then
         Dim previous As StarSystem = _sector
         If World.LocateSector(_sector, GetPosition()) OrElse force Then
            If previous Is Nothing Then
               World.Unsectored.Remove(Me)
            Else : previous.RemoveOccupant(Me)
            End If
            If _sector Is Nothing Then
               World.Unsectored.Add(Me)
            Else : _sector.AddOccupant(Me)
            End If
         End If
      Else
         If _sector IsNot Nothing Then
            _sector.RemoveOccupant(Me)
            World.Unsectored.Add(Me)
         End If
         _sector = Nothing
      End If
   End Sub
   Friend Function GetOrientation() As Quaternion
      Return Orientation
   End Function
   Friend Sub SetOrientation(ByVal rotation As Quaternion)
      Orientation = rotation : RebuildTransform()
   End Sub
   ''' <summary>
   ''' The transform is scale, then rotation (only when Definition._isEnabled), then translation.
   ''' The first call creates the collision proxy; later calls refresh its box from the shape's
   ''' bounds.
   ''' </summary>
   Protected Sub RebuildTransform()
      _transform = Matrix.CreateScale(_scale)
      If Definition._isEnabled Then _transform *= Matrix.CreateFromQuaternion(Orientation)
      _transform *= Matrix.CreateTranslation(GetPosition())
      ModelInstance.SetTransform(_transform)

      If _boundsProxy Is Nothing Then
         _boundsProxy = New BoundsProxy(Me)
         World.CollisionTree.Insert(_boundsProxy)
      Else
         _boundsProxy.UpdateBounds(New BoundingBox(ModelInstance.GetShape.GetMin, ModelInstance.GetShape.GetMax))
      End If
   End Sub
   Protected Function GetScale() As Vector3
      Return _scale
   End Function
   Protected Sub SetScale(ByVal newScale As Vector3)
      _scale = newScale : RebuildTransform()
   End Sub
   ''' <summary>
   ''' Moves through SetPosition, so dead or carried objects ignore thrust. Exhaust particles spray
   ''' roughly opposite the direction, but only for positive amounts while off a path.
   ''' </summary>
   Friend Sub Thrust(ByVal direction As Vector3, ByVal amount As Single)
      SetPosition(GetPosition() + direction * amount)
      If amount > 0 AndAlso CurrentPath Is Nothing AndAlso CanShowThrust() Then World.Particles.EmitDirected(GetPosition, Vector3.Normalize(direction * -3 + VectorMath.RandomDirection(World.Random)), amount, GetTintColor, False, 4)
   End Sub
   Protected Overridable Function CanShowThrust() As Boolean
      Return True
   End Function
   ''' <summary>
   ''' A sphere test between the object's world radius and the radius of the sector's _mapField. It
   ''' is False without a sector or field.
   ''' </summary>
   Friend Function IsNearTarget() As Boolean
      Dim sector As StarSystem = GetSector()
      If sector Is Nothing OrElse sector._mapField Is Nothing Then Return False

      If Vector3.DistanceSquared(GetPosition, sector._mapField.GetPosition) <= (GetModelInstance.GetBounds.GetWorldRadius + sector._mapField.GetRadius) * (GetModelInstance.GetBounds.GetWorldRadius + sector._mapField.GetRadius) Then
         Return True
      End If
      Return False
   End Function

   Friend Function IsCurrentWorldIndex() As Boolean
      Return GetWorld.GetCurrentIndex = _worldIndex
   End Function
   ''' <summary>
   ''' Runs at most once per frame, guarded by LastUpdateFrame. The elapsed milliseconds are
   ''' recorded for the definition at the end, but the early Exit Sub paths skip that recording.
   ''' </summary>
   Friend Sub Update()
      If Not IsAlive() Then Die(DeathReason)

      If LastUpdateFrame = World.GetFrameCount() Then Return
      Dim startTicks As Integer = Environment.TickCount

      ' Keeps the audio emitter on the object so positional cues follow it.
      Emitter.Position = GetPosition()
      Emitter.Forward = GetForwardVector()
      Emitter.Up = GetUpVector()
      Emitter.Velocity = GetForwardVector() * GetForwardSpeed()

      If ShieldCooldown > 0 Then ShieldCooldown -= 1
      If _pathCooldown > 0 Then _pathCooldown -= 1

      ' A dead carried object is unlinked from both ends. Otherwise the carrier and the carried
      ' object drain each other by 1 per frame, but only while each has more than 1 health.
      If GetTether() IsNot Nothing Then
         If Not GetTether.IsAlive Then
            GetTether()._carrier = Nothing
            _tethered = Nothing
         Else
            If GetHealth() > 1 Then ApplyDamage(1, GetTether, 320, StringResolver.Lookup(1016144335))
            If GetTether().GetHealth() > 1 Then GetTether().ApplyDamage(1, Me, 320, StringResolver.Lookup(1016144335))
            If Not IsAlive() Then Exit Sub
         End If
      End If

      If IsNearDeath() AndAlso World.Random.NextDouble() < (90 / 100) Then EmitSparks(GetBaseColor)
      ' Starting from 2, the flash takes about 20 frames to fall to 1, then snaps to 0.
      If HitFlash > 1 Then
         HitFlash -= 0.05F
         If HitFlash <= 1 Then HitFlash = 0
      End If

      If CurrentPath Is Nothing Then
         ' Upkeep damage runs on about 5% of frames. It is 6 per whole unit of each throttle, plus
         ' 12 when the object is unsectored or its sector's slots are not all free, capped at
         ' current health. For example, throttle 1 in a partly occupied sector costs 18, while a
         ' throttle of 0.01 truncates to 0.
         If GetHealth() > 0 AndAlso World.Random.NextDouble() <= 0.05F Then
            Dim upkeep As Integer = 0
            upkeep += CInt(Fix(Math.Abs(GetThrustForward()))) * 6
            upkeep += CInt(Fix(Math.Abs(GetThrustStrafe()))) * 6
            If GetSector() Is Nothing OrElse Not GetSector.IsAllSlotsFree Then upkeep += 12
            If upkeep > GetHealth() Then upkeep = GetHealth()
            ApplyDamage(upkeep, Nothing, 0, StringResolver.Lookup(1016144363))
            If Not IsAlive() Then Exit Sub
         End If

         ' At most one collision is resolved per frame, and it can kill the object.
         TryEngage()
         If Not IsAlive() Then Exit Sub

         ' Inside the core radius around the origin, the object heals 100 + 400 × closeness: 100
         ' at the edge and 500 at the center. At half the radius, closeness is 0.75, so it heals
         ' 400. Healing past the limit kills the object through SetHealth.
         Dim distanceSq As Single = Vector3.DistanceSquared(GetPosition, Vector3.Zero)
         If distanceSq <= World.Core.GetRadius * World.Core.GetRadius Then
            Dim closeness As Single = 1 - (distanceSq / (World.Core.GetRadius * World.Core.GetRadius))
            AdjustHealth(100 + CInt(Fix(400 * closeness)), StringResolver.Lookup(1016144369))
            World.Particles.Emit(GetPosition, 256, GetTintColor, True, 20)
            If Not IsAlive() Then Exit Sub
         End If

         For Each activeVortex As Vortex In World.Vortices.GetValues
            activeVortex.ApplyToTarget(Me)
            If Not IsAlive() Then Exit Sub
         Next
         ' Objects that are not FadingObjects, and FadingObjects that are fading, share health
         ' with the sector's map field when their shape overlaps it.
         If Not TypeOf Me Is FadingObject OrElse DirectCast(Me, FadingObject).IsFading Then
            If IsNearTarget() Then If GetModelInstance.GetShape.IntersectsOrientedBox(GetSector._mapField.GetFullBounds) Then GetSector._mapField.ShareHealth(Me)
         End If

         ' Any coordinate beyond ±1,000,000 kills the object.
         If GetPosition.X > 1000000 OrElse GetPosition.Y > 1000000 OrElse GetPosition.Z > 1000000 OrElse
            GetPosition.X < -1000000 OrElse GetPosition.Y < -1000000 OrElse GetPosition.Z < -1000000 Then
            SetHealth(0, StringResolver.Lookup(1016144258)) : Exit Sub
         End If
      Else
         'path

         CheckWaypoint()

         'Forcefully path us to the cell center if we couldn't find the path
         If CurrentPath IsNot Nothing Then
            ' Straying outside the tether radius costs 1% of the health limit per frame. For fixed
            ' definitions, whose limit is Integer.MaxValue, that is 21474836.
            If Not GetPathDefinition.IsWithinRadius(GetPosition) Then AdjustHealth(-CInt(Fix(GetHealthLimit() * 0.01F)), StringResolver.Lookup(1016144296))
            ' Steps toward the current waypoint by at least 128 per frame, or faster at higher
            ' forward speed. CheckWaypoint may then detach the object, which is why CurrentPath is
            ' tested again above.
            SetPosition(GetPosition() + VectorMath.Direction(GetPosition, GetPathDefinition.Waypoints(_waypointIndex).Position) * Math.Max(128, GetForwardSpeed()))
            If GetThrustForward() < 1 Then SetThrustForward(1)
            CheckWaypoint()
         End If
      End If

      OnPostUpdate()

      ' On its turn, a disabled object looks for the nearest SpawnKind05 ally of its region in its
      ' sector. If that ally is not carrying it, it is not already chasing, and the ally is within
      ' 512 units, its shields drop to 0. Otherwise it starts a chase toward that ally.
      If CheckDisabled() Then
         If IsCurrentWorldIndex() AndAlso GetCarrier() Is Nothing AndAlso Not IsChasing() AndAlso GetSector() IsNot Nothing Then
            Dim closestDistance As Single = Single.MaxValue
            Dim closest As SpaceObject = Nothing
            Dim allies As IList(Of SpaceObject) = GetSector._occupants.GetByFaction(GetCurrentRegion)
            Dim index As Integer = 0
            Do While index < allies.Count
               If allies(index).GetDefinitionData Is SpawnData.SpawnKind05 AndAlso Not allies(index) Is Me Then
                  Dim distance As Single = Vector3.DistanceSquared(GetPosition, allies(index).GetPosition)
                  If distance < closestDistance Then closest = allies(index) : closestDistance = distance
               End If
               index += 1
            Loop
            If closest IsNot Nothing Then
               If closestDistance <= 512 * 512 Then
                  SetShields(0)
               Else
                  StartChase(closest)
               End If
            End If
         End If
      Else
         IdleTicks += 1
         ' Definition._cost acts as an idle-tick budget here. A value of 0 or less means the
         ' object is never disabled this way.
         If Definition._cost > 0 AndAlso IdleTicks > Definition._cost Then SetDisabled(True) : Exit Sub
         Steer()
      End If

      ' Speeds decay by 0.9 per frame when their throttle is 0, and snap to 0 inside ±0.01. A
      ' speed of 1 reaches 0 after 44 frames.
      If ForwardSpeed <> 0 Then Thrust(GetForwardVector, ForwardSpeed)
      If GetThrustForward() = 0 Then
         ForwardSpeed *= 0.9F

         If ForwardSpeed < 0.01F AndAlso ForwardSpeed >= -0.01F Then ForwardSpeed = 0
      End If
      If StrafeSpeed <> 0 Then Thrust(GetRightVector * -1, StrafeSpeed)
      If GetThrustStrafe() = 0 Then
         StrafeSpeed *= 0.9F

         If StrafeSpeed < 0.01F AndAlso StrafeSpeed >= -0.01F Then StrafeSpeed = 0
      End If

      ' Knockback is applied through SetPosition, decays by 0.9, and is zeroed once its squared
      ' length is under 0.001.
      If Knockback <> Vector3.Zero Then
         SetPosition(GetPosition() + Knockback)
         Knockback *= 0.9F
         If Knockback.LengthSquared < 0.001F Then Knockback = Vector3.Zero
      End If

      LastUpdateFrame = World.GetFrameCount()

      GetDefinitionData.RecordScore(Environment.TickCount - startTicks)
   End Sub
   ''' <summary>
   ''' Adds 0.1 radians per call and wraps at 6.28, so a full turn takes about 63 calls.
   ''' </summary>
   Friend Shared Sub AdvanceSpin()
      SpinAngle += 0.1F
      If SpinAngle > 6.28F Then SpinAngle -= 6.28F
   End Sub
   ''' <summary>
   ''' Reaching the current waypoint within the tether radius advances it. Running past the last
   ''' waypoint in the travel direction detaches the object.
   ''' </summary>
   Private Sub CheckWaypoint()
      If Vector3.DistanceSquared(GetPathDefinition.Waypoints(_waypointIndex).Position, GetPosition) <= CurrentPath.GetTether.Radius * CurrentPath.GetTether.Radius Then
         If Not AdvanceWaypoint() Then
            DetachFromPath()
         End If
      End If
   End Sub
   Protected Function GetFramesSinceUpdate() As Integer
      Return World.GetFrameCount() - LastUpdateFrame
   End Function
   Protected Sub EmitIdleSparks()
      World.Particles.EmitDirected(GetPosition, VectorMath.RandomDirection(World.Random), 512, GetCurrentRegion.GetColor, False, 5)
   End Sub
   Protected Sub EmitSparks(ByVal sparkColor As Graphics.Color)
      World.Particles.EmitDirected(GetPosition, VectorMath.RandomDirection(World.Random), 512, sparkColor, False, 5)
   End Sub
   ''' <summary>
   ''' Candidates come from the opponents list or from the collision-tree neighbors, whichever is
   ''' shorter. Both are filtered by CanEngage, and the first candidate that passes is collided
   ''' with.
   ''' </summary>
   Protected Function TryEngage() As Boolean
      Dim opponents As IList(Of SpaceObject)
      If GetSector() IsNot Nothing Then opponents = GetSector._occupants.GetOpponents(GetCurrentRegion) Else opponents = World.Unsectored.GetOpponents(GetCurrentRegion)
      Dim nearby As IList(Of SpaceObject) = FindNearby()

      Dim candidates As IList(Of SpaceObject)
      If opponents.Count < nearby.Count Then candidates = opponents Else candidates = nearby

      For index As Integer = 0 To candidates.Count - 1
         If CanEngage(candidates(index)) Then ResolveCollision(candidates(index)) : Return True
      Next
      Return False
   End Function
   ''' <summary>
   ''' Every hit is cast to BoundsProxy, so the collision tree must hold only BoundsProxy leaves.
   ''' This needs _boundsProxy to exist, which the first RebuildTransform ensures.
   ''' </summary>
   Private Function FindNearby() As List(Of SpaceObject)
      Dim found As New List(Of SpaceObject)
      Dim hits As List(Of BoundingVolumeTree.Node) = World.CollisionTree.Query(_boundsProxy)
      For index As Integer = 0 To hits.Count - 1
         Dim proxy As BoundsProxy = DirectCast(hits(index), BoundsProxy)
         If CanPairWith(proxy.Owner) Then found.Add(proxy.Owner)
      Next
      Return found
   End Function
   ''' <summary>
   ''' Two objects pair only if they are on the same path (or both off paths), belong to different
   ''' current regions, and each accepts the other as a target.
   ''' </summary>
   Protected Function CanPairWith(ByVal other As SpaceObject) As Boolean
      If other Is Me Then Return False
      If GetPathDefinition() IsNot other.GetPathDefinition Then Return False
      If other.GetCurrentRegion Is GetCurrentRegion() Then Return False
      If Not IsValidTarget(other) Then Return False
      If Not other.IsValidTarget(Me) Then Return False
      Return True
   End Function
   Protected Function CanEngage(ByVal other As SpaceObject) As Boolean
      If Not CanPairWith(other) Then Return False
      If World.IsExempt(Me, other) Then Return False
      Return World.AreTouching(Me, other)
   End Function
   Protected Overridable Function IsValidTarget(ByVal other As SpaceObject) As Boolean
      Return True
   End Function
   ''' <summary>
   ''' The world boxes are tested first. If neither definition is hidden, that hit is enough.
   ''' Otherwise a finer test decides: a separating-axis test at unit scale, or an oriented-box test
   ''' when either is scaled.
   ''' </summary>
   Friend Overridable Function OverlapsWith(ByVal other As SpaceObject) As Boolean
      If GetModelInstance.GetShape.GetWorldBox.Intersects(other.GetModelInstance.GetShape.GetWorldBox) Then
         If Not GetDefinitionData._isHidden AndAlso Not other.GetDefinitionData._isHidden Then
            Return True
         Else
            If GetScale = Vector3.One AndAlso other.GetScale = Vector3.One Then
               Return GetModelInstance.GetShape.SeparatingAxisTest(other.GetModelInstance.GetShape)
            Else
               Return GetModelInstance.GetShape.IntersectsOrientedBox(other.GetModelInstance.GetShape)
            End If
         End If
      End If
      Return False
   End Function
   Friend Overridable Function HasMass() As Boolean
      Return GetDefinitionData._isLocked
   End Function
   ''' <summary>
   ''' Squared length over 512² rescales the vector to length 512. For example, (600,0,0) becomes
   ''' (512,0,0).
   ''' </summary>
   Friend Sub ApplyKnockback(ByVal impulse As Vector3)
      Knockback += impulse
      If Knockback.LengthSquared > 512 * 512 Then Knockback.Normalize() : Knockback *= 512
   End Sub
   ''' <summary>
   ''' When both objects have mass, or either is on shield cooldown, the faster one is pushed back
   ''' and no damage is dealt. Speed here is the sum of absolute forward and strafe speeds. For
   ''' example, 5+0 against 3+1 gives a balance of 1, so this object is pushed. Carried objects,
   ''' equal speeds or two stationary objects change nothing.
   ''' </summary>
   Protected Sub ResolveCollision(ByVal other As SpaceObject)
      If (HasMass() AndAlso other.HasMass()) OrElse ShieldCooldown > 0 OrElse other.ShieldCooldown > 0 Then
         If GetCarrier() Is Nothing AndAlso other.GetCarrier() Is Nothing AndAlso (GetForwardSpeed() <> 0 OrElse other.GetForwardSpeed() <> 0 OrElse GetStrafeSpeed() <> 0 OrElse other.GetStrafeSpeed() <> 0) Then
            Dim ownForward As Single = System.Math.Abs(GetForwardSpeed())
            Dim otherForward As Single = System.Math.Abs(other.GetForwardSpeed())
            Dim ownStrafe As Single = System.Math.Abs(GetStrafeSpeed())
            Dim otherStrafe As Single = System.Math.Abs(other.GetStrafeSpeed())
            Dim balance As Single = ownForward - otherForward
            balance += ownStrafe - otherStrafe
            If balance > 0 Then
               PushApart(Me, other)
               Exit Sub
            ElseIf balance < 0 Then
               PushApart(other, Me)
               Exit Sub
            End If
         End If
      Else
         ResolveHit(other)
      End If
   End Sub
   ''' <summary>
   ''' Knocks the pusher back by 16 against its heading. It then steps the pusher by its knockback
   ''' until they no longer overlap, or until a step leaves the position unchanged (zero knockback,
   ''' dead or carried). The loop body runs once; a sector change only reverses the knockback for
   ''' later frames.
   ''' </summary>
   Private Sub PushApart(ByVal pusher As SpaceObject, ByVal other As SpaceObject)
      Dim away As Vector3 = -pusher.GetHeadingDirection
      Dim sector As StarSystem = GetSector()
      pusher.Knockback += away * 16
      For attempt As Integer = 0 To 0
         Do While pusher.OverlapsWith(other)
            Dim before As Vector3 = pusher.GetPosition()
            pusher.SetPosition(pusher.GetPosition + pusher.Knockback)

            If before = pusher.GetPosition Then Exit Do
         Loop

         If pusher.GetSector Is sector Then Exit For
         pusher.Knockback *= -1
      Next
   End Sub
   Friend Function GetLastHitTime() As Integer
      Return LastHitTime
   End Function
   Friend Function HasBeenHit() As Boolean
      Return LastHitTime <> Integer.MinValue
   End Function
   ''' <summary>
   ''' Both damage values are computed from health before the collision, so applying them in either
   ''' order gives the same amounts. Only the order of death callbacks changes. OnCollisionHit goes
   ''' to the survivor when exactly one of the two survives.
   ''' </summary>
   Protected Sub ResolveHit(ByVal other As SpaceObject)
      If TypeOf GetCarrier() Is PlayerShip Then
         DirectCast(GetCarrier(), PlayerShip).Record.AddUseCarryingAsShield()
      End If
      If TypeOf other.GetCarrier() Is PlayerShip Then
         DirectCast(other.GetCarrier(), PlayerShip).Record.AddUseCarryingAsShield()
      End If

      LastHitTime = Environment.TickCount : LastHitFrame = World.GetFrameCount()
      other.LastHitTime = Environment.TickCount : other.LastHitFrame = World.GetFrameCount()

      Dim ownDamage As Integer = GetCollisionDamage(other)
      Dim otherDamage As Integer = other.GetCollisionDamage(Me)

      If ownDamage < otherDamage Then
         ApplyCollisionDamage(other, ownDamage, Nothing)
         other.ApplyCollisionDamage(Me, otherDamage, Nothing)
      Else
         other.ApplyCollisionDamage(Me, otherDamage, Nothing)
         ApplyCollisionDamage(other, ownDamage, Nothing)
      End If

      If IsAlive() AndAlso Not other.IsAlive() Then
         OnCollisionHit(other)
      ElseIf Not IsAlive() AndAlso other.IsAlive Then
         other.OnCollisionHit(Me)
      End If
   End Sub
   ''' <summary>
   ''' Damage dealt to other is own health times the definition's weight times other's speed factor.
   ''' For example, health 200, weight 0.5 and a target with 10 shields (factor 0.8) deal 80.
   ''' </summary>
   Protected Overridable Function GetCollisionDamage(ByVal other As SpaceObject) As Integer
      Return CInt(Fix(GetHealth() * GetDefinitionData._weight * other.GetSpeedFactor))
   End Function
   Protected Overridable Sub OnCollisionHit(ByVal other As SpaceObject)
   End Sub
   ''' <summary>
   ''' Spread is the target's health limit integer-divided by 250, capped at a third of the target's
   ''' world radius. For example, limit 3000 gives 12, and a radius of 30 lowers it to 10. Each hit
   ''' also removes one shield point, and SetShields clamps at 0.
   ''' </summary>
   Protected Overridable Sub ApplyCollisionDamage(ByVal target As SpaceObject, ByVal amount As Integer, ByVal attacker As SpaceObject)
      Dim spread As Single = target.GetHealthLimit \ 250

      Dim limit As Single = spread
      Dim targetBounds As BoundSphereVolume = target.GetModelInstance.GetBounds
      If limit > targetBounds.GetWorldRadius / 3 Then
         Dim cappedBounds As BoundSphereVolume = target.GetModelInstance.GetBounds
         spread = cappedBounds.GetWorldRadius / 3
      End If

      Dim reason As String = StringResolver.Lookup(1016144205) & GetDefinitionData().GetName()
      If TypeOf Me Is Projectile Then
         Dim shot As Projectile = DirectCast(Me, Projectile)
         If shot.GetShooter IsNot Nothing Then
            reason &= StringResolver.Lookup(1016144214) & shot.GetShooter().GetDefinitionData().GetName()
         End If
      End If

      target.ApplyDamage(amount, attacker, spread, reason)
      target.SetShields(target.GetShields - 1)
   End Sub
   ''' <summary>
   ''' True once any player ship on another region has fired a shot.
   ''' </summary>
   Protected Function AnyEnemyFired() As Boolean
      Dim players As IList(Of PlayerShip) = World.Entities.GetByKind(Of PlayerShip)(SpawnData.SpawnKind02)
      For index As Integer = 0 To players.Count - 1
         If players(index).GetCurrentRegion IsNot GetCurrentRegion() Then
            If players(index).Record.ShotsFired > 0 Then Return True
         End If
      Next
      Return False
   End Function
   Protected Overridable Sub OnPostUpdate()
   End Sub
   ''' <summary>
   ''' Nothing happens while the object is unhealthy, disabled or leashed. Retreating or overfull
   ''' objects follow the map field; others use the idle hook. Then each speed gains _scale ×
   ''' throttle per frame, capped at _range × throttle. For example, _scale 0.5 and _range 10 at
   ''' full throttle climb by 0.5 up to 10.
   ''' </summary>
   Private Sub Steer()
      If Not IsHealthy() OrElse CheckDisabled() OrElse HasLeash() Then Exit Sub
      If CanRetreat() OrElse IsOverMaxHealth() Then
         TryFollowLeader()
      Else
         UpdateIdleMotion()
      End If

      If GetThrustForward() <> 0 Then
         ForwardSpeed += Definition._scale * GetThrustForward()
         If ForwardSpeed > 0 AndAlso ForwardSpeed > (Definition._range * GetThrustForward()) Then ForwardSpeed = Definition._range * GetThrustForward()
         If ForwardSpeed < 0 AndAlso ForwardSpeed < (Definition._range * GetThrustForward()) Then ForwardSpeed = Definition._range * GetThrustForward()
      End If
      If GetThrustStrafe() <> 0 Then
         StrafeSpeed += Definition._scale * GetThrustStrafe()
         If StrafeSpeed > 0 AndAlso StrafeSpeed > (Definition._range * GetThrustStrafe()) Then StrafeSpeed = Definition._range * GetThrustStrafe()
         If StrafeSpeed < 0 AndAlso StrafeSpeed < (Definition._range * GetThrustStrafe()) Then StrafeSpeed = Definition._range * GetThrustStrafe()
      End If
   End Sub
   Protected Overridable Sub UpdateIdleMotion()

   End Sub
   ''' <summary>
   ''' On about 10% of calls, the object turns by a random yaw and pitch within ±_turnRate/2.
   ''' Orientation is set directly, so the transform is rebuilt only when the object next moves.
   ''' </summary>
   Protected Sub Wander()
      If GetWorld.Random.NextDouble() < 10 / 100 Then
         Orientation = Quaternion.Concatenate(Orientation, Quaternion.CreateFromYawPitchRoll(GetWorld.Random.NextDouble() * GetDefinitionData._turnRate - GetDefinitionData._turnRate / 2, GetWorld.Random.NextDouble() * GetDefinitionData._turnRate - GetDefinitionData._turnRate / 2, 0))
         Orientation.Normalize()
      End If
      SetThrustForward(1)
   End Sub
#End Region

#Region "Moving towards Things"
   ''' <summary>
   ''' Heads for the sector's map field. It returns False when there is no sector or no field.
   ''' </summary>
   Protected Overridable Function TryFollowLeader() As Boolean
      'Move towards our target
      If GetSector() Is Nothing Then Return False
      If GetSector._mapField Is Nothing Then Return False
      MoveToward(GetSector._mapField.GetPosition)
      Return True
   End Function
   ''' <summary>
   ''' Turns the fraction _turnRate of the way toward the rotation from the position to the target.
   ''' </summary>
   Protected Sub Turn(ByVal target As Vector3)
      Dim desired As Quaternion = RotationHelper.RotationBetween(GetPosition, target)
      If GetOrientation() <> desired Then SetOrientation(Quaternion.Slerp(GetOrientation, desired, Definition._turnRate))
   End Sub
   ''' <summary>
   ''' Aims at target plus lead unless the target is closer than √2 times the lead's length, in
   ''' which case it aims straight at the target.
   ''' </summary>
   Protected Sub SeekWithLead(ByVal target As Vector3, ByVal lead As Vector3)
      Dim distanceSq As Single = Vector3.DistanceSquared(target, GetPosition())
      If distanceSq < Vector3.DistanceSquared(lead, Vector3.Zero) * 2 Then MoveToward(target) : Return
      MoveToward(target + lead)
   End Sub
   ''' <summary>
   ''' Beyond _range, the object turns and throttles: 1/100 within twice the range, otherwise full.
   ''' Within range, it cuts the throttle and snaps onto the target. For example, with range 10, a
   ''' distance of 15 gives slow thrust, 25 full thrust, and 8 a snap.
   ''' </summary>
   Protected Sub MoveToward(ByVal target As Vector3)
      Dim distanceSq As Single = Vector3.DistanceSquared(GetPosition, target)
      If distanceSq > Definition._range * Definition._range Then
         Turn(target)
         If distanceSq < (Definition._range * 2) * (Definition._range * 2) Then SetThrustForward(1 / 100) Else SetThrustForward(1)
         Exit Sub
      End If

      SetThrustForward(0)
      SetPosition(target)
   End Sub
   ''' <summary>
   ''' Inside the radius, the object wanders instead of homing in.
   ''' </summary>
   Protected Sub ArriveAt(ByVal target As Vector3, ByVal radius As Single)
      Dim distanceSq As Single = Vector3.DistanceSquared(target, GetPosition())
      If distanceSq < (radius * radius) Then Wander() Else MoveToward(target)
   End Sub
   ''' <summary>
   ''' Roams within half of the sector's smallest size around its center, or wanders when
   ''' unsectored.
   ''' </summary>
   Protected Sub Patrol()
      If GetSector() IsNot Nothing Then
         ArriveAt(GetSector.GetPosition, GetSector.GetMinSize() * 0.5F) : Exit Sub
      End If
      Wander()
   End Sub
   ''' <summary>
   ''' An object already in a sector returns True without moving. Otherwise empty slots are skipped,
   ''' and the nearest star system is approached.
   ''' </summary>
   Protected Function SeekNearestSector() As Boolean
      If GetSector() IsNot Nothing Then Return True
      Dim closestDistance As Single = Single.MaxValue
      Dim closest As StarSystem = Nothing
      For index As Integer = World.StarSystems.GetFirstIndex To World.StarSystems.GetLastIndex
         If World.StarSystems.GetAt(index) IsNot Nothing Then
            Dim distance As Single = Vector3.DistanceSquared(GetPosition, World.StarSystems.GetAt(index).GetPosition)
            If distance < closestDistance Then closestDistance = distance : closest = World.StarSystems.GetAt(index)
         End If
      Next

      If closest Is Nothing Then Return False
      MoveToward(closest.GetPosition())
      Return True
   End Function
   ''' <summary>
   ''' An object on a path just keeps moving to its waypoint. Otherwise it needs a current sector
   ''' and looks for an anchor whose other end leads to the destination. It attaches within that
   ''' tether's radius, and otherwise moves toward the anchor.
   ''' </summary>
   Protected Function TryHeadToSector(ByVal destination As StarSystem) As Boolean
      If GetPathRoute() IsNot Nothing Then SnapToPathTarget() : Return True
      For index As Integer = GetSector._components.GetFirstIndex To GetSector._components.GetLastIndex
         If GetSector._components.GetAt(index) IsNot Nothing Then
            If GetSector._components.GetAt(index).GetOtherAnchor.GetSite Is destination Then
               If Vector3.DistanceSquared(GetSector._components.GetAt(index).GetPosition, GetPosition) <= GetSector._components.GetAt(index).GetTether.Radius * GetSector._components.GetAt(index).GetTether.Radius Then
                  AttachToPath(GetSector._components.GetAt(index))
               Else
                  MoveToward(GetSector._components.GetAt(index).GetPosition())
               End If
               Return True
            End If
         End If
      Next

      Return False
   End Function
#End Region

#Region "Desirability"
   ''' <summary>
   ''' SpawnKind11 scores 0. Proximity equals d²/1225000000 up to that cap and 0 beyond it; for
   ''' example, d = 17500 gives 0.25. Strength is own health over other health times own speed
   ''' factor, capped at 1, and the score averages the two. For example, health 50 against 100 with
   ''' no shields gives a strength of 0.5.
   ''' </summary>
   Friend Overridable Function GetDesirability(ByVal other As SpaceObject) As Single
      If other.GetDefinitionData Is SpawnData.SpawnKind11 Then Return 0

      If IsInvulnerable Then Return 1

      Dim proximity As Single = Vector3.DistanceSquared(GetPosition, other.GetPosition)
      If proximity > 1225000000 Then
         proximity = 1225000000
      Else
         proximity = 1225000000 - proximity
      End If
      proximity = (1 - (proximity / 1225000000))

      Dim strength As Single = GetHealth() / (other.GetHealth() * GetSpeedFactor)
      If strength > 1 Then strength = 1
      Dim score As Single = (proximity + strength) / 2
      Return score
   End Function
#End Region

#Region "Paths"
   Protected Function TryFindTarget(ByVal preferPlayers As Boolean, ByRef target As SpaceObject) As Boolean
      'get the closest player
      If TryFindPriorityTarget(preferPlayers, target) Then Return True
      Return TryFindNearestTarget(target)
   End Function
   ''' <summary>
   ''' Only World.Unsectored is searched, so opponents inside sectors are not considered.
   ''' </summary>
   Protected Function TryFindNearestTarget(ByRef target As SpaceObject) As Boolean
      'Returns the nearest character
      Return TryFindClosest(World.Unsectored.GetOpponents(GetCurrentRegion), target)
   End Function
   ''' <summary>
   ''' Drops a target that is no longer valid. With preferPlayers, the closest valid opposing player
   ''' then replaces it. True only when a player was taken, so TryFindTarget goes on to the nearest
   ''' search otherwise; a still valid target is kept either way.
   ''' </summary>
   Protected Function TryFindPriorityTarget(ByVal preferPlayers As Boolean, ByRef target As SpaceObject) As Boolean
      ValidateTarget(target)
      If Not preferPlayers Then Return False
      Dim players As New List(Of SpaceObject)
      ' Player ships are copied into a SpaceObject list so TryFindClosest can take them.
      For Each player As PlayerShip In World.Entities.GetByKind(Of PlayerShip)(SpawnData.SpawnKind02)
         players.Add(player)
      Next
      Return TryFindClosest(players, target)
   End Function
   ''' <summary>
   ''' Takes the closest valid candidate. With none, target is left as it was and False returned.
   ''' </summary>
   Protected Function TryFindClosest(ByVal candidates As IList(Of SpaceObject), ByRef target As SpaceObject) As Boolean
      Dim closestDistance As Single = Single.MaxValue
      Dim closest As SpaceObject = Nothing
      ' The comparison is strict, so on equal distances the earlier candidate wins.
      For index As Integer = 0 To candidates.Count - 1
         If IsTargetable(candidates(index)) Then
            Dim distance As Single = Vector3.DistanceSquared(GetPosition, candidates(index).GetPosition)
            If distance < closestDistance Then closest = candidates(index) : closestDistance = distance
         End If
      Next
      If closest Is Nothing Then Return False
      target = closest
      Return True
   End Function
   ''' <summary>
   ''' Clears target once it is dead, can no longer pair with this object (CanPairWith) or has no
   ''' desirability left, so SpawnKind11 objects are never kept.
   ''' </summary>
   Protected Sub ValidateTarget(ByRef target As SpaceObject)
      If target IsNot Nothing AndAlso Not IsTargetable(target) Then target = Nothing
   End Sub
   Private Function IsTargetable(ByVal other As SpaceObject) As Boolean
      Return other.IsAlive() AndAlso CanPairWith(other) AndAlso GetDesirability(other) > 0
   End Function

   ''' <summary>
   ''' Result of TrackTarget. TargetValid means the target shares this object's sector, or both
   ''' have none; EnRoute means TrackTarget steered toward the target's sector on this call.
   ''' </summary>
   Friend Enum MoveResult
      NoTarget
      TargetLost
      EnRoute
      TargetValid
   End Enum
   ''' <summary>
   ''' Keeps target valid and, when there is none, searches on this object's turn
   ''' (IsCurrentWorldIndex). A target in another sector is reached through the tethers, as
   ''' TryHeadToSector does; one that cannot be reached is dropped and reported as TargetLost.
   ''' </summary>
   Protected Function TrackTarget(ByRef target As SpaceObject, ByVal preferPlayers As Boolean) As MoveResult
      If target IsNot Nothing Then
         ValidateTarget(target)
         If target Is Nothing Then Return MoveResult.TargetLost
      ElseIf IsCurrentWorldIndex() Then
         TryFindTarget(preferPlayers, target)
      End If
      If target Is Nothing Then Return MoveResult.NoTarget

      If GetPathRoute() Is Nothing Then
         If target.GetSector() Is GetSector() Then Return MoveResult.TargetValid
         ' TryHeadToSector needs a current sector, so an unsectored object first seeks one.
         If GetSector() Is Nothing Then SeekNearestSector() : Return MoveResult.EnRoute
      End If
      ' While on a path, TryHeadToSector keeps following the path and returns True, so the result
      ' is EnRoute.
      If TryHeadToSector(target.GetSector()) Then Return MoveResult.EnRoute
      target = Nothing
      Return MoveResult.TargetLost
   End Function

   ''' <summary>
   ''' Damage is the truncated fraction of current health. For example, 0.25 of 90 gives 22.
   ''' </summary>
   Friend Sub DamageFraction(ByVal fraction As Single, ByVal spread As Single, ByVal reason As String)
      ApplyDamage(CInt(Fix(GetHealth() * fraction)), Nothing, spread, reason)
   End Sub
   ''' <summary>
   ''' Damage is capped at current health and taken from health at once, then shown as fragments.
   ''' There is one fragment when the object is unsectored, its sector's slots are not all free, or
   ''' there are no opponents in the sector. Otherwise there are amount\25 fragments, kept between 1
   ''' and 10. For example, 107 makes 4 pieces of 26, with the last taking 26 + 3. With an attacker,
   ''' trails that carry the attacker are used instead of plain particles. Four or more pieces play
   ''' a cue.
   ''' </summary>
   Friend Sub ApplyDamage(ByVal amount As Integer, ByVal attacker As SpaceObject, ByVal spread As Single, ByVal reason As String)
      If amount > GetHealth() Then amount = GetHealth()
      If amount <= 0 Then Exit Sub
      Dim pieces As Integer
      If GetSector() Is Nothing OrElse Not GetSector.IsAllSlotsFree OrElse GetSector._occupants.GetOpponents(GetCurrentRegion).Count = 0 Then
         pieces = 1
      Else
         pieces = amount \ 25
         If pieces < 1 Then pieces = 1 Else If pieces > 10 Then pieces = 10
      End If
      Dim pieceSize As Integer = amount \ pieces
      AdjustHealth(-amount, reason)
      For piece As Integer = 0 To pieces - 2
         If attacker Is Nothing Then
            World.Fragments.AddParticle(GetPosition, spread, GetDefinitionData._tint, pieceSize, Me)
         Else
            World.Fragments.AddTrail(GetPosition, VectorMath.RandomDirection(World.Random), spread, attacker, GetDefinitionData._tint, pieceSize, Me)
         End If
      Next
      If attacker Is Nothing Then
         World.Fragments.AddParticle(GetPosition, spread, GetDefinitionData._tint, pieceSize + (amount Mod pieceSize), Me)
      Else
         World.Fragments.AddTrail(GetPosition, VectorMath.RandomDirection(World.Random), spread, attacker, GetDefinitionData._tint, pieceSize + (amount Mod pieceSize), Me)
      End If
      If pieces >= 4 Then
         ExceptionReporter.Game.Audio.PlayCueNearListener(StringResolver.Lookup(1016144230), Emitter, 5000)
      End If
   End Sub
   Friend Function GetThrustForward() As Single
      Return ThrustForward
   End Function
   Friend Sub SetThrustForward(ByVal value As Single)
      ThrustForward = value
   End Sub
   Friend Function GetThrustStrafe() As Single
      Return ThrustStrafe
   End Function
   Friend Sub SetThrustStrafe(ByVal value As Single)
      ThrustStrafe = value
   End Sub
   ''' <summary>
   ''' Distance divided by the definition's _range. For example, 36000 over 10 gives 3600.
   ''' </summary>
   Friend Function GetDistanceRatio(ByVal destination As Vector3) As Single
      Return (GetPosition() - destination).Length() / GetDefinitionData._range
   End Function
   ''' <summary>
   ''' Only targets at least 1800 range units away qualify. It is False when a chase already exists.
   ''' </summary>
   Friend Function CanWarpTo(ByVal destination As Vector3) As Boolean
      Dim ratio As Single = GetDistanceRatio(destination)
      If ratio < 1800 Then Return False
      Return StartChaseAt(destination)
   End Function
   Friend Function CanWarpToTarget(ByVal target As SpaceObject) As Boolean
      Dim ratio As Single = GetDistanceRatio(target.GetPosition)
      If ratio < 1800 Then Return False
      Return StartChase(target)
   End Function

   ''' <summary>
   ''' Attaches to the first anchor in the sector that is within its tether radius and overlaps its
   ''' model. It is skipped when the object is unsectored or during the path cooldown.
   ''' </summary>
   Protected Sub TryLockNearest()
      If GetSector() Is Nothing OrElse _pathCooldown > 0 Then Exit Sub
      For index As Integer = GetSector._components.GetFirstIndex To GetSector._components.GetLastIndex
         If GetSector._components.GetAt(index) IsNot Nothing Then
            Dim distanceSq As Single = Vector3.DistanceSquared(Position, GetSector._components.GetAt(index).GetPosition)
            If distanceSq < GetSector._components.GetAt(index).GetTether.Radius * GetSector._components.GetAt(index).GetTether.Radius AndAlso GetModelInstance.GetShape.IntersectsOrientedBox(GetSector._components.GetAt(index).GetModel.GetShape) Then
               AttachToPath(GetSector._components.GetAt(index)) : Exit Sub
            End If
         End If
      Next
   End Sub
   ''' <summary>
   ''' Entering at waypoint 0 travels forward; entering anywhere else starts at the last waypoint
   ''' and travels backward. One advance makes the index point at the next waypoint to head for. A
   ''' carried object is released and sent onto the same anchor.
   ''' </summary>
   Friend Sub AttachToPath(ByVal anchor As Tether.Anchor)
      CurrentPath = anchor
      SetPosition(CurrentPath.GetPosition)
      If CurrentPath.GetPosition() = CurrentPath.GetTether.Waypoints(0).Position Then _waypointIndex = 0 : _waypointStep = 1 Else _waypointIndex = CurrentPath.GetTether.Waypoints.Count - 1 : _waypointStep = -1
      AdvanceWaypoint() : Dim heading As Vector3 = VectorMath.Direction(GetPosition(), CurrentPath.GetTether.Waypoints(_waypointIndex).Position) : SetOrientation(RotationHelper.RotationToward(heading)) : OnPathHeading(heading)
      World.Particles.EmitMany(32, GetPosition(), 256, GetPathDefinition.GetShade, False, 10) : ExceptionReporter.Game.Audio.PlayCueAt(StringResolver.Lookup(1016144240), Emitter)
      OnPathStarted()
      If GetTether() IsNot Nothing Then
         Dim passenger As SpaceObject = GetTether()
         Release(False)
         passenger.AttachToPath(anchor)
      End If
   End Sub
   Protected Overridable Sub OnPathStarted()

   End Sub
   Protected Overridable Sub OnPathHeading(ByVal heading As Vector3)

   End Sub
   ''' <summary>
   ''' The path is cleared before the move, so UpdateSector files the object into a sector again.
   ''' The object lands two radii past the final waypoint along its forward vector. It gets a
   ''' 40-frame path cooldown, plus a 200-frame shield cooldown unless it is SpawnKind11.
   ''' </summary>
   Protected Sub DetachFromPath()
      World.Particles.EmitMany(32, GetPosition, 256, GetPathDefinition.GetShade, False, 10)
      Dim route As Tether.Anchor = CurrentPath
      CurrentPath = Nothing
      SetPosition(route.GetTether.Waypoints(_waypointIndex).Position + GetForwardVector() * (GetModelInstance.GetBounds.GetWorldRadius * 2))
      ExceptionReporter.Game.Audio.PlayCueAt(StringResolver.Lookup(1016144240), Emitter)
      If GetDefinitionData IsNot SpawnData.SpawnKind11 Then ShieldCooldown = 200
      _pathCooldown = 40
   End Sub
   ''' <summary>
   ''' Drops the path without moving the object or setting cooldowns. The sector is filed again only
   ''' on the next move.
   ''' </summary>
   Friend Sub LeavePath()
      If GetPathDefinition() Is Nothing Then Exit Sub
      World.Particles.EmitMany(32, GetPosition(), 256, GetPathDefinition.GetShade, False, 10) : CurrentPath = Nothing
   End Sub
   Protected Sub SnapToPathTarget()
      MoveToward(GetPathDefinition.Waypoints(_waypointIndex).Position)
   End Sub
   ''' <summary>
   ''' Steps the index, clamps it at either end and returns False when it ran off. For example, with
   ''' 5 waypoints, index 4 and step +1 give 5, which is clamped to 4 and returns False.
   ''' </summary>
   Private Function AdvanceWaypoint() As Boolean
      _waypointIndex += _waypointStep
      If _waypointIndex > GetPathDefinition.Waypoints.Count - 1 Then
         _waypointIndex = GetPathDefinition.Waypoints.Count - 1
         Return False
      ElseIf _waypointIndex < 0 Then
         _waypointIndex = 0
         Return False
      End If
      Return True
   End Function
   ''' <summary>
   ''' Only one order is allowed at a time. The new order goes into World.PendingOrders.
   ''' </summary>
   Friend Function StartChaseAt(ByVal destination As Vector3) As Boolean
      If IsChasing() Then Return False
      _moveOrder = MoveOrder.CreateFromPosition(Me, destination)
      World.PendingOrders.Add(_moveOrder)
      Return True
   End Function
   Friend Function StartChase(ByVal target As SpaceObject) As Boolean
      If IsChasing() Then Return False
      _moveOrder = MoveOrder.CreateFromTarget(Me, target)
      World.PendingOrders.Add(_moveOrder)
      Return True
   End Function
   Friend Function IsChasing() As Boolean
      Return _moveOrder IsNot Nothing
   End Function
   ''' <summary>
   ''' Walks both order lists backwards so RemoveAt does not skip entries. It releases every order
   ''' this object owns or targets, then clears its own.
   ''' </summary>
   Friend Sub ClearBonds()
      For index As Integer = World.PendingOrders.Count - 1 To 0 Step -1
         If World.PendingOrders.Item(index).Owner Is Me OrElse World.PendingOrders.Item(index).Target Is Me Then
            World.PendingOrders.Item(index).Release()
            World.PendingOrders.RemoveAt(index)
         End If
      Next
      For index As Integer = World.ActiveOrders.Count - 1 To 0 Step -1
         If World.ActiveOrders.Item(index).Owner Is Me OrElse World.ActiveOrders.Item(index).Target Is Me Then
            World.ActiveOrders.Item(index).Release()
            World.ActiveOrders.RemoveAt(index)
         End If
      Next
      _moveOrder = Nothing
   End Sub
#End Region

#Region "Carrying (_carrier, _tethered)"
   ''' <summary>
   ''' Refused while the object is on a path or when other is already carried. Reading other's
   ''' position snaps it behind this object at once.
   ''' </summary>
   Friend Function TryLatchOn(ByVal other As SpaceObject) As Boolean
      If GetPathRoute() IsNot Nothing Then Return False
      If other.GetCarrier Is Nothing Then
         _tethered = other : other._carrier = Me : other.GetPosition()

         ExceptionReporter.Game.Audio.PlayCueAt(StringResolver.Lookup(1016144156), Emitter)

         Return True
      Else
         Return False
      End If
   End Function
   ''' <summary>
   ''' The carried object's orders are cancelled and both links are cleared. Its _carrier is cleared
   ''' before the drop, so SetPosition is not refused for a carried object.
   ''' </summary>
   Friend Sub Release(ByVal dropHere As Boolean)
      _tethered.ClearBonds()
      If _tethered Is Nothing Then
         ExceptionReporter.Game.Audio.PlayCueAt(StringResolver.Lookup(1016144145), Emitter)
      End If
      _tethered._carrier = Nothing

      If dropHere Then _tethered.SetPosition(GetPosition)

      _tethered = Nothing
   End Sub
   Friend Function GetTether() As SpaceObject
      Return _tethered
   End Function
   Friend Function GetCarrier() As SpaceObject
      Return _carrier
   End Function
#End Region

   ''' <summary>
   ''' Orders by hash code, which is consistent but has no meaning. Equal hashes compare as equal.
   ''' </summary>
   Private Function CompareTo(ByVal other As SpaceObject) As Integer Implements IComparable(Of SpaceObject).CompareTo
      Return GetHashCode.CompareTo(other.GetHashCode)
   End Function

   ''' <summary>
   ''' Collision-tree leaf that points back to its object, so FindNearby can map query hits to
   ''' objects. Its first box comes from the shape's bounds.
   ''' </summary>
   Friend NotInheritable Class BoundsProxy : Inherits BoundingVolumeTree.LeafNode
      Friend Owner As SpaceObject

      Friend Sub New(ByVal target As SpaceObject)
         MyBase.New(New BoundingBox(target.GetModelInstance.GetShape.GetMin, target.GetModelInstance.GetShape.GetMax))
         Owner = target
      End Sub
   End Class


End Class
