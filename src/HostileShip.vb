''' <summary>
''' Drives a hostile ship that targets the nearest star system, flies to it, and near its centre
''' spends its own health to create or top up one leashed companion unit, including new ships of its
''' own kind. UpdateIdleMotion makes the per-update decisions: path following, low health, target
''' choice, crowding, then SupplySummoned or TryAct. TryAct tries its options in a fixed priority
''' order, and every successful creation goes through TakeSummoned, which charges this ship health
''' and records the unit in _summoned. _targetSystem and _summoned are checked again each time
''' GetTargetSystem and GetSummoned read them, so most logic goes through those getters instead of
''' the fields.
''' </summary>
Friend NotInheritable Class HostileShip
	Inherits SpaceObject
	''' <summary>
	''' Rotation phases for the three drawn parts, advanced in UpdateIdleMotion and read only by
	''' DrawSegment.
	''' </summary>
	Private _spinA As Single
	Private _spinB As Single
	Private _spinC As Single

	''' <summary>
	''' Cached destination; GetTargetSystem keeps it until that system is destroyed and then picks
	''' the nearest one again.
	''' </summary>
	Private _targetSystem As StarSystem

	''' <summary>
	''' The one unit currently leashed to this ship; GetSummoned drops it when it dies, leaves our
	''' sector or reaches _summonedHealthLimit.
	''' </summary>
	Private _summoned As SpaceObject

	''' <summary>
	''' Set in TakeSummoned to 105% of the unit's health at creation, rounded up; reaching it ends
	''' the leash.
	''' </summary>
	Private _summonedHealthLimit As Integer
	''' <summary>
	''' Counts consecutive SupplySummoned calls spent out of range of the summoned unit; reset on
	''' each new summon and whenever the unit is in range.
	''' </summary>
	Private _summonTimer As Integer

	''' <summary>
	''' Private so that TrySpawn is the only way in; the current sector becomes the first target, so
	''' a ship spawned inside a system stays aimed at it.
	''' </summary>
	Private Sub New(gameWorld As World, position As Microsoft.Xna.Framework.Vector3, info As SpawnInfo, health As Integer)
		Me.Initialize(gameWorld, position, SpawnData.SpawnKind05, info)

		Me._targetSystem = Me.GetSector()

		Me.SetHealth(health, StringResolver.Lookup(1016151382))
	End Sub
	''' <summary>
	''' Returns Nothing without creating anything when the world's entity list is full, so callers
	''' must accept a null result.
	''' </summary>
	Friend Shared Function TrySpawn(gameWorld As World, position As Microsoft.Xna.Framework.Vector3, info As SpawnInfo, health As Integer) As HostileShip
		If gameWorld.Entities.IsFull() Then Return Nothing

		Return New HostileShip(gameWorld, position, info, health)
	End Function

	''' <summary>
	''' A ship outside any sector counts as tier 1.
	''' </summary>
	Friend Function GetTier() As Integer
		If Not Me.GetSector() Is Nothing Then Return Me.GetSector().GetLevel()
		Return 1
	End Function

	''' <summary>
	''' Rises by 500 per tier from 2500 and is capped at 12000, e.g. tier 3 gives 2500 + 1500 =
	''' 4000; the cap is hit at tier 19.
	''' </summary>
	Friend Overrides Function GetMaxHealth() As Integer
		Return Math.Min(2500 + Me.GetTier() * 500, 12000)
	End Function

	Private Function GetTargetSystem() As StarSystem 'gets nearest nest
		If Not Me._targetSystem Is Nothing AndAlso Not Me._targetSystem.IsDestroyed() Then Return Me._targetSystem

		Me._targetSystem = Nothing

		' With no systems the cleared cache stays Nothing, which UpdateIdleMotion treats as "no
		' target".
		If Me.World.StarSystems.Count() = 0 Then Return Nothing

		' Compares squared distances, which keeps the same order as real distances; the strict "<"
		' keeps the first system found when two are equally close.
		Dim nearestDistance As Single = Single.MaxValue
		Dim i As Integer
		For i = Me.World.StarSystems.GetFirstIndex() To Me.World.StarSystems.GetLastIndex()
			If Me.World.StarSystems.GetAt(i) Is Nothing = False Then
				Dim distance As Single = Microsoft.Xna.Framework.Vector3.DistanceSquared(Me.GetPosition(), Me.World.StarSystems.GetAt(i).GetPosition())
				If distance < nearestDistance Then
					Me._targetSystem = Me.World.StarSystems.GetAt(i)
					nearestDistance = distance
				End If
			End If
		Next

		Return Me._targetSystem
	End Function

	Private Function GetSummoned() As SpaceObject 'gets last summoned creature
		If Me._summoned Is Nothing Then Return Nothing


		' Any of the three release conditions also clears the leash on the unit, so it is not left
		' pointing back at this ship.
		If Not Me._summoned.IsAlive() OrElse Me._summoned.GetHealth() >= Me._summonedHealthLimit OrElse Not Me._summoned.GetSector() Is Me.GetSector() Then
			Me._summoned.SetLeash(Nothing)
			Me._summoned = Nothing
		End If

		Return Me._summoned
	End Function

	''' <summary>
	''' Each branch below ends the update with Exit Sub, except the in-target branch when TryAct
	''' runs or no crowding move is found; only then does control reach ArriveAt and the base
	''' motion.
	''' </summary>
	Protected Overrides Sub UpdateIdleMotion()
		' Steps of 0.03, 0.02 and 0.01 per update, wrapped at about one full turn (6.28) so the
		' values stay small.
		Me._spinA += 0.03F
		If Me._spinA >= 6.28F Then Me._spinA -= 6.28F

		Me._spinB += 0.02F
		If Me._spinB >= 6.28F Then Me._spinB -= 6.28F

		Me._spinC += 0.01F
		If Me._spinC >= 6.28F Then Me._spinC -= 6.28F

		' Following a path takes priority over everything else.
		If Not Me.GetPathRoute() Is Nothing Then
			Me.SnapToPathTarget()
			Exit Sub
		ElseIf Not Me.GetSector() Is Nothing AndAlso Me.GetHealth() < Me.GetLowHealthThreshold() Then
			If Me.CanCapture(Me.GetSector()) Then
				Me.TryFollowLeader()
			Else
				Me.SetThrustForward(0)
			End If
			Exit Sub
		ElseIf Me.GetTargetSystem() Is Nothing Then
			If Not Me.GetSummoned() Is Nothing Then
				If Me.GetSummoned().GetDefinitionData() Is SpawnData.SpawnKind14 = False Then
					Me.TakeSummoned(SeekerUnit.Create(Me.World, Me.GetPosition(), Me.GetCurrentRegion(), SpawnData.SpawnKind14._maxHealth, 1))
				Else
					Me.SupplySummoned()
				End If
			End If
			Exit Sub
		ElseIf Not Me.GetSector() Is Me.GetTargetSystem() Then
			If Me.GetSector() Is Nothing Then
				Me.MoveToward(Me.GetTargetSystem().GetPosition())
			Else
				Me.TryHeadToSector(Me.GetTargetSystem())
			End If
			Exit Sub
		Else
			' Crowding check: counts same-faction ships of this kind in the sector whose target is
			' this sector, stopping at five.
			If Me.GetSector() Is Nothing = False AndAlso Me.IsCurrentWorldIndex() Then
				Dim count As Integer = 0
				Dim members As System.Collections.Generic.IList(Of SpaceObject) = Me.GetSector()._occupants.GetByFaction(Me.GetCurrentRegion())
				Dim i As Integer
				For i = 0 To members.Count - 1
					If members(i).GetDefinitionData() Is SpawnData.SpawnKind05 Then
						Dim other As HostileShip = CType(members(i), HostileShip)
						If other.GetTargetSystem() Is Me.GetSector() Then
							count += 1
							If count > 4 Then Exit For

						End If
					End If
				Next

				' With more than four, look for a system this ship may capture that has none of
				' its kind in our faction, and retarget to the first one TryHeadToSector accepts.
				If count > 4 Then
					Dim j As Integer
					For j = Me.World.StarSystems.GetFirstIndex() To Me.World.StarSystems.GetLastIndex()
						If Me.World.StarSystems.GetAt(j) Is Nothing = False AndAlso Me.CanCapture(Me.World.StarSystems.GetAt(j)) AndAlso Not Me.World.StarSystems.GetAt(j).HasOccupantOfFaction(Me.GetCurrentRegion(), SpawnData.SpawnKind05) AndAlso Me.TryHeadToSector(Me.World.StarSystems.GetAt(j)) Then
							Me._targetSystem = Me.World.StarSystems.GetAt(j)
							Exit Sub
						End If
					Next
				End If
			End If

			' Compares squared distance with (minSize / 2)²; e.g. minSize 4000 gives a 2000-unit
			' radius and a threshold of 4,000,000.
			If Microsoft.Xna.Framework.Vector3.DistanceSquared(Me.GetPosition(), Me.GetSector().GetPosition()) >= Me.GetSector().GetMinSize() * Me.GetSector().GetMinSize() * 0.5F * 0.5F Then
				Me.MoveToward(Me.GetSector().GetPosition())
				Exit Sub
			Else
				' Near the centre, feeding an existing companion takes priority over new actions;
				' TryAct runs only when the world's AI switch is on.
				If Not Me.GetSummoned() Is Nothing Then
					Me.SupplySummoned()
					Exit Sub
				Else
					If Me.World.AiEnabled Then
						Me.TryAct()
					End If
				End If
			End If
		End If

		' Reached only from the in-target branch, so the sector here is the target system and is
		' not Nothing.
		If Not Me.GetTargetSystem() Is Nothing AndAlso Me.CanCapture(Me.GetSector()) Then
			Me.ArriveAt(Me.GetTargetSystem().GetPosition(), Me.GetTargetSystem().GetMinSize() * 0.5F)
		End If
		MyBase.UpdateIdleMotion()
	End Sub

	''' <summary>
	''' For the current sector, the check fails once its _ordinal passes 5 + 2 × level (level 2
	''' allows up to 9); any other system must be at least the current sector's level.
	''' </summary>
	Private Function CanCapture(candidate As StarSystem) As Boolean
		If candidate Is Me.GetSector() Then
			If candidate._ordinal > 5 + Me.GetSector().GetLevel() * 2 Then Return False
		ElseIf candidate.GetLevel() < Me.GetSector().GetLevel() Then
			Return False
		End If

		Return True
	End Function

	''' <summary>
	''' Pulls the ship to within 1536 units of the companion and only feeds it within 2048 units;
	''' the gap between the two radii keeps it from flickering out of range.
	''' </summary>
	Private Sub SupplySummoned()
		Me.ArriveAt(Me.GetSummoned().GetPosition(), 1536)

		If Microsoft.Xna.Framework.Vector3.DistanceSquared(Me.GetPosition(), Me.GetSummoned().GetPosition()) <= 2048 * 2048 Then
			Me._summonTimer = 0
			' Chance and amount both grow with the frames elapsed since the last update: at 2
			' frames the chance is 0.66 and the amount 62.
			If Me.World.Random.NextDouble() <= 0.33 * Me.GetFramesSinceUpdate() Then
				Dim amount As Integer = 31 * Me.GetFramesSinceUpdate()
				' A same-kind companion gets only 1 point while every slot in the sector is free.
				If Me.GetSummoned().GetDefinitionData() Is SpawnData.SpawnKind05 AndAlso Me.GetSector().IsAllSlotsFree() Then amount = 1

				If amount <= 0 Then amount = 1
				' Capped at the companion's missing health, e.g. 62 becomes 40 when it is 40 below
				' its maximum.
				If amount > Me.GetSummoned().GetMaxHealth() - Me.GetSummoned().GetHealth() Then amount = Me.GetSummoned().GetMaxHealth() - Me.GetSummoned().GetHealth()

				Me.ApplyDamage(amount, Me.GetSummoned(), 64, StringResolver.Lookup(1016151416))
			End If
		Else
			' After more than 600 consecutive updates out of range, the companion is released.
			Me._summonTimer += 1
			If Me._summonTimer > 600 Then
				Me._summoned.ClearLeash()
				Me._summoned = Nothing
				Me._summonTimer = 0
			End If
		End If
	End Sub

	''' <summary>
	''' Returns True when it has acted this update; the early False returns keep the ship passive
	''' near the sector's _mapField or close to a tether anchor.
	''' </summary>
	Private Function TryAct() As Boolean
		' Within twice the field's radius, using squared values.
		If Not Me.GetSector()._mapField Is Nothing AndAlso Microsoft.Xna.Framework.Vector3.DistanceSquared(Me.GetPosition(), Me.GetSector()._mapField.GetPosition()) <= Me.GetSector()._mapField.GetRadius() * Me.GetSector()._mapField.GetRadius() * 2.0F * 2.0F Then
			Return False
		End If

		Dim index As Integer
		For index = Me.GetSector()._components.GetFirstIndex() To Me.GetSector()._components.GetLastIndex()
			' Within four times a tether's radius, since radius² × 16 is (4r)².
			If Not Me.GetSector()._components.GetAt(index) Is Nothing AndAlso Microsoft.Xna.Framework.Vector3.DistanceSquared(Me.GetSector()._components.GetAt(index).GetPosition(), Me.GetPosition()) <= Me.GetSector()._components.GetAt(index).GetTether().Radius * Me.GetSector()._components.GetAt(index).GetTether().Radius * 16.0F Then Return False
		Next

		' In a system it may not capture, it only casts, at half its tier rounded up (tier 5 casts
		' at 3), and reports success whether or not the cast happened.
		If Not Me.CanCapture(Me.GetSector()) Then
			Me.TryCastSpell(CInt(Math.Ceiling(Me.GetTier() / 2)))
			Return True
		End If

		Dim shouldCast As Boolean = False
		' When an enemy has fired, a full-tier cast happens unless this ship is among the first
		' two same-region ships of its kind in the sector's occupant list; those two go on to
		' summon instead.
		If Me.AnyEnemyFired() Then
			shouldCast = True
			Dim seen As Integer = 0
			Dim allies As System.Collections.Generic.IList(Of SpaceObject) = Me.GetSector()._occupants.GetOfKind(SpawnData.SpawnKind05)
			For index = 0 To allies.Count - 1
				If allies(index).GetCurrentRegion() Is Me.GetCurrentRegion() Then
					seen += 1
					If allies(index) Is Me Then
						shouldCast = False
						Exit For
					End If
					If seen >= 2 Then Exit For
				End If
			Next
		End If

		If shouldCast AndAlso Me.TryCastSpell(CInt(Math.Ceiling(Me.GetTier()))) Then Return True

		' TrySpawnAlly returns True once its frame gate passes, even if TrySpawn returned Nothing,
		' so the rest of TryAct is skipped for that update.
		If Me.TrySpawnAlly() Then Return True

		' The health requirements leave room above the low-health threshold for the chosen unit's
		' _maxHealth before summoning.
		If Me.World.TargetSeekersEnabled AndAlso Me.GetHealth() >= Me.GetLowHealthThreshold() + SpawnData.SpawnKind13._maxHealth AndAlso SpawnData.SpawnKind13.CanSpawn(Me.GetSector(), Me.GetCurrentRegion()) Then
			Me.TakeSummoned(TargetSeeker.Create(Me.World, Me.GetPosition(), Me.GetCurrentRegion()))
			Return True
		End If

		If Me.GetHealth() >= SpawnData.SpawnKind07._maxHealth AndAlso SpawnData.SpawnKind07.CanSpawn(Me.GetSector(), Me.GetCurrentRegion()) Then
			Me.TakeSummoned(AnchoredPart.CreateAt(Me.GetSector(), Me.GetPosition(), Me.GetCurrentRegion()))
			Return True
		End If

		If Me.World.HuntersEnabled AndAlso Me.GetHealth() >= Me.GetLowHealthThreshold() + SpawnData.SpawnKind10._maxHealth AndAlso SpawnData.SpawnKind10.CanSpawn(Me.GetSector(), Me.GetCurrentRegion()) Then
			Me.TakeSummoned(Hunter.TryCreate(Me.World, Me.GetPosition(), Me.GetCurrentRegion()))
			Return True
		End If


		If Me.World.OrbitersEnabled AndAlso Me.TrySummonOrbiter() Then Return True

		If Me.TrySummonSeekerUnit() Then Return True

		' Last options: a full-tier cast, then following the leader where capture is allowed.
		If Me.AnyEnemyFired() AndAlso Me.TryCastSpell(Me.GetTier()) Then Return True
		If Me.CanCapture(Me.GetSector()) Then Me.TryFollowLeader()
		Return False
	End Function

	''' <summary>
	''' Summons only when tier + 1 would outrank every SpawnKind14 unit in the world, e.g. highest
	''' rank 3 allows tier 3 (next rank 4) but not tier 2.
	''' </summary>
	Private Function TrySummonSeekerUnit() As Boolean
		If Not Me.World.SeekerUnitsEnabled Then Return False


		If Me.GetTier() < SpawnData.SpawnKind14._minCount Then Return False

		Dim nextRank As Integer = Me.GetTier() + 1

		Dim units As System.Collections.Generic.IList(Of SpaceObject) = Me.World.Entities.GetOfKind(SpawnData.SpawnKind14)
		If units.Count = 0 Then Return Me.SummonSeekerUnit()

		Dim highestRank As Integer = 0
		Dim i As Integer
		For i = 0 To units.Count - 1
			Dim unit As SeekerUnit = CType(units(i), SeekerUnit)
			If unit.GetRank() >= highestRank Then
				highestRank = unit.GetRank()
			End If
		Next

		Return If(nextRank > highestRank, Me.SummonSeekerUnit(), False)
	End Function

	''' <summary>
	''' True while the sector holds fewer than limit objects of the given kind.
	''' </summary>
	Private Function HasRoomFor(kind As EmitterConfig, limit As Integer) As Boolean
		Dim present As System.Collections.Generic.IList(Of SpaceObject) = Me.GetSector()._occupants.GetOfKind(kind)
		Return If(present.Count < limit, True, False)
	End Function

	Private Function SummonSeekerUnit() As Boolean
		Dim unit As SeekerUnit = SeekerUnit.Create(Me.GetWorld(), Me.GetPosition(), Me.GetCurrentRegion(), SpawnData.SpawnKind14._maxHealth, Me.GetTier() + 1)
		If Not unit Is Nothing Then
			Me.TakeSummoned(unit)
			Return True
		Else
			Return False
		End If
	End Function

	''' <summary>
	''' The number of same-kind ships in a sector is limited to the sector's level.
	''' </summary>
	Private Function TrySpawnAlly() As Boolean
		If SpawnData.SpawnKind05.CanSpawn(Me.GetSector(), Me.GetCurrentRegion()) AndAlso Me.HasRoomFor(SpawnData.SpawnKind05, Me.GetSector().GetLevel()) Then
			' The product is zero only when the frame count is a multiple of 40, so at most one
			' attempt passes every 40 frames.
			If (Me.World.GetFrameCount() Mod 40) * 15 = 0 Then
				' The new ship is created with half this ship's health, integer-divided, before
				' TakeSummoned resets it to 10% of its maximum.
				Me.TakeSummoned(HostileShip.TrySpawn(Me.GetWorld(), Me.GetPosition(), Me.GetCurrentRegion(), Me.GetHealth() \ 2))
				Return True
			End If
		End If

		Return False
	End Function

	''' <summary>
	''' Each TrySummon helper checks its kind's CanSpawn for this sector and region, then hands the
	''' created unit to TakeSummoned; a Nothing from the factory still returns True.
	''' </summary>
	Private Function TrySummonOrbiter() As Boolean
		If SpawnData.SpawnKind15.CanSpawn(Me.GetSector(), Me.GetCurrentRegion()) Then
			Me.TakeSummoned(Orbiter.Create(Me.World, Me.GetPosition(), Me.GetCurrentRegion()))
			Return True
		Else
			Return False
		End If
	End Function

	Private Function TrySummonBeam() As Boolean
		If SpawnData.SpawnKind03.CanSpawn(Me.GetSector(), Me.GetCurrentRegion()) Then
			Me.TakeSummoned(Beam.Create(Me.World, Me.GetPosition(), Me.GetCurrentRegion(), Nothing))
			Return True
		Else
			Return False
		End If
	End Function

	Private Function TrySummonSquadMember() As Boolean
		If SpawnData.SpawnKind04.CanSpawn(Me.GetSector(), Me.GetCurrentRegion()) Then
			Me.TakeSummoned(SquadMember.Create(Me.World, Me.GetPosition(), Me.GetCurrentRegion()))
			Return True
		Else
			Return False
		End If
	End Function

	Private Function TrySummonHomingProjectile() As Boolean
		If SpawnData.SpawnKind01.CanSpawn(Me.GetSector(), Me.GetCurrentRegion()) Then
			Me.TakeSummoned(HomingProjectile.Create(Me.World, Me.GetPosition(), Me.GetCurrentRegion()))
			Return True
		Else
			Return False
		End If
	End Function

	Private Function TrySummonEscortTask() As Boolean
		If SpawnData.SpawnKind08.CanSpawn(Me.GetSector(), Me.GetCurrentRegion()) Then
			Me.TakeSummoned(EscortTask.Create(Me.World, Me.GetPosition(), Me.GetCurrentRegion()))
			Return True
		Else
			Return False
		End If
	End Function

	Private Function TrySummonOrbitalEffect() As Boolean
		If SpawnData.SpawnKind09.CanSpawn(Me.GetSector(), Me.GetCurrentRegion()) Then
			Me.TakeSummoned(OrbitalEffect.Create(Me.World, Me.GetPosition(), Me.GetCurrentRegion()))
			Return True
		Else
			Return False
		End If
	End Function

	Private Function TrySummonAnchoredPart() As Boolean
		If SpawnData.SpawnKind07.CanSpawn(Me.GetSector(), Me.GetCurrentRegion()) Then
			Me.TakeSummoned(AnchoredPart.CreateAt(Me.GetSector(), Me.GetPosition(), Me.GetCurrentRegion()))
			Return True
		Else
			Return False
		End If
	End Function

	Private Function TrySummonChaseBehaviour() As Boolean
		If SpawnData.SpawnKind06.CanSpawn(Me.GetSector(), Me.GetCurrentRegion()) Then
			Me.TakeSummoned(ChaseBehaviour.TryCreate(Me.World, Me.GetPosition(), Me.GetCurrentRegion()))
			Return True
		Else
			Return False
		End If
	End Function

	Private Function TrySummonTurret() As Boolean
		If SpawnData.SpawnKind16.CanSpawn(Me.GetSector(), Me.GetCurrentRegion()) Then
			Me.TakeSummoned(Turret2.Create(Me.World, Me.GetPosition(), Me.GetCurrentRegion()))
			Return True
		Else
			Return False
		End If
	End Function

	Private Function TrySummonBurstWeapon() As Boolean
		If SpawnData.SpawnKind17.CanSpawn(Me.GetSector(), Me.GetCurrentRegion()) Then
			Me.TakeSummoned(BurstWeapon.Create(Me.World, Me.GetPosition(), Me.GetCurrentRegion()))
			Return True
		Else
			Return False
		End If
	End Function


	Private Function TrySummonCombatAi() As Boolean
		If SpawnData.SpawnKind18.CanSpawn(Me.GetSector(), Me.GetCurrentRegion()) Then
			Me.TakeSummoned(CombatAiBehaviour.Create(Me.World, Me.GetPosition(), Me.GetCurrentRegion()))
			Return True
		Else
			Return False
		End If
	End Function

	Private Function TrySummonWisp() As Boolean
		If SpawnData.SpawnKind19.CanSpawn(Me.GetSector(), Me.GetCurrentRegion()) Then
			Me.TakeSummoned(Wisp.Create(Me.World, Me.GetPosition(), Me.GetCurrentRegion()))
			Return True
		Else
			Return False
		End If
	End Function

	Private Function TrySummonSeekerSpell() As Boolean
		If SpawnData.SpawnKind20.CanSpawn(Me.GetSector(), Me.GetCurrentRegion()) Then
			Me.TakeSummoned(SeekerSpell.Create(Me.World, Me.GetPosition(), Me.GetCurrentRegion()))
			Return True
		Else
			Return False
		End If
	End Function


	''' <summary>
	''' Refuses when our faction already has more occupants in the sector than its GetMaxCount
	''' allows, or when spells are off.
	''' </summary>
	Private Function TryCastSpell(tier As Integer) As Boolean
		If Me.GetSector()._occupants.GetByFaction(Me.GetCurrentRegion()).Count > Me.GetSector().GetMaxCount() Then Return False
		If Me.World.SpellsEnabled = False Then Return False

		Return Me.CastPreferredSpell(tier)
	End Function
	''' <summary>
	''' Candidates are entity types whose nonzero _minCount is at or below the tier; they are sorted
	''' by ascending weight and tried in that order.
	''' </summary>
	Private Function CastPreferredSpell(tier As Integer) As Boolean 'casts the spell that it thinks that it would most like to cast.
		Dim candidates As New System.Collections.Generic.List(Of WeightedWeapon)
		Dim highestMinimum As Integer = 0
		Dim i As Integer
		For i = 0 To SpawnData.EntityTypes.Length - 1
			If SpawnData.EntityTypes(i)._minCount > 0 AndAlso SpawnData.EntityTypes(i)._minCount <= tier Then
				candidates.Add(New WeightedWeapon(SpawnData.EntityTypes(i), tier))
				If highestMinimum < SpawnData.EntityTypes(i)._minCount Then highestMinimum = SpawnData.EntityTypes(i)._minCount
			End If
		Next
		' Ascending order puts zero-weight and low-weight kinds first; List.Sort is not stable, so
		' equal weights may come in any order.
		candidates.Sort()

		Dim j As Integer
		For j = 0 To candidates.Count - 1
			' Each weighted candidate succeeds with probability weight / candidate count: at tier
			' 6 with mins 1, 2, 3, 5, 6 the weights are 0, 0, 0.5, 0.83, 1.0, giving chances of
			' 0.1, 0.17 and 0.2.
			If candidates(j).Weight > 0 AndAlso Me.World.Random.NextDouble() <= candidates(j).Weight / candidates.Count Then
				If candidates(j).Weapon Is SpawnData.SpawnKind08 AndAlso Me.TrySummonEscortTask() Then
					Return True
				ElseIf candidates(j).Weapon Is SpawnData.SpawnKind09 AndAlso Me.TrySummonOrbitalEffect() Then
					Return True
				ElseIf candidates(j).Weapon Is SpawnData.SpawnKind01 AndAlso Me.TrySummonHomingProjectile() Then
					Return True
				ElseIf candidates(j).Weapon Is SpawnData.SpawnKind06 AndAlso Me.TrySummonChaseBehaviour() Then
					Return True
				ElseIf candidates(j).Weapon Is SpawnData.SpawnKind04 AndAlso Me.TrySummonSquadMember() Then
					Return True
				ElseIf candidates(j).Weapon Is SpawnData.SpawnKind19 AndAlso Me.TrySummonWisp() Then
					Return True
				ElseIf candidates(j).Weapon Is SpawnData.SpawnKind16 AndAlso Me.TrySummonTurret() Then
					Return True
				ElseIf candidates(j).Weapon Is SpawnData.SpawnKind20 AndAlso Me.TrySummonSeekerSpell() Then
					Return True
				ElseIf candidates(j).Weapon Is SpawnData.SpawnKind03 AndAlso Me.TrySummonBeam() Then
					Return True
				ElseIf candidates(j).Weapon Is SpawnData.SpawnKind18 AndAlso Me.TrySummonCombatAi() Then
					Return True
				ElseIf candidates(j).Weapon Is SpawnData.SpawnKind17 AndAlso Me.TrySummonBurstWeapon() Then
					Return True
				Else
					Exit For
				End If
			End If
		Next

		Return False
	End Function

	''' <summary>
	''' Ignores Nothing, so factories that can fail may be passed straight in.
	''' </summary>
	Private Sub TakeSummoned(summoned As SpaceObject)
		If summoned Is Nothing Then Exit Sub

		Me._summoned = summoned

		' The limit comes from the unit's health before it is reset below, e.g. created at 1000
		' gives 1050.
		Me._summonedHealthLimit = CInt(Math.Ceiling(summoned.GetHealth() * 1.05F))
		Me._summoned.SetLeash(Me)
		' The unit starts at 10% of its own maximum, and exactly that much is taken from this
		' ship's health.
		summoned.SetHealth(CInt(Fix(Me._summoned.GetMaxHealth() * 0.1F)), StringResolver.Lookup(1016151298))
		Me.AdjustHealth(-Me._summoned.GetHealth(), StringResolver.Lookup(1016151355))
		ExceptionReporter.Game.Audio.PlayCueNearListener(StringResolver.Lookup(1016150751), Me.Emitter, 35000, New AudioParameter() {})

		Me._summonTimer = 0
	End Sub

	''' <summary>
	''' With no sector, it steers toward the target but still reports False.
	''' </summary>
	Protected Overrides Function TryFollowLeader() As Boolean
		If Me.GetSector() Is Nothing Then
			If Me.GetTargetSystem() Is Nothing Then
				Return False
			Else
				Me.MoveToward(Me.GetTargetSystem().GetPosition())
			End If

			Return False
		Else
			Return MyBase.TryFollowLeader()
		End If
	End Function

	''' <summary>
	''' 30% of maximum, e.g. 1200 for a 4000-health ship.
	''' </summary>
	Friend Overrides Function GetLowHealthThreshold() As Integer
		Return CInt(Fix(Me.GetMaxHealth() * 0.3F))
	End Function
	''' <summary>
	''' The three parts spin at 3×, 2× and 1× their phases with mixed signs; each rotation is
	''' applied before the world draw transform.
	''' </summary>
	Protected Overrides Sub DrawSegment(part As Integer, culler As FrustumCuller)
		Select Case part
			Case 0
				Me.DrawPart(0, Microsoft.Xna.Framework.Matrix.CreateFromYawPitchRoll(-Me._spinA * 3, Me._spinA * 3, Me._spinA * 3) * Me.GetDrawTransform(), culler)
			Case 1
				Me.DrawPart(1, Microsoft.Xna.Framework.Matrix.CreateFromYawPitchRoll(Me._spinB * 2, -Me._spinB * 2, Me._spinB * 2) * Me.GetDrawTransform(), culler)
			Case 2
				Me.DrawPart(2, Microsoft.Xna.Framework.Matrix.CreateFromYawPitchRoll(Me._spinC, Me._spinC, -Me._spinC) * Me.GetDrawTransform(), culler)
		End Select
	End Sub

	''' <summary>
	''' Pairs a spawnable kind with a selection weight for CastPreferredSpell; sorting compares
	''' weight only.
	''' </summary>
	Private Structure WeightedWeapon
		Implements System.IComparable(Of WeightedWeapon)
		Friend Weapon As EmitterConfig
		Friend Weight As Single


		Friend Sub New(config As EmitterConfig, tier As Integer)
			Me.Weapon = config
			' Kinds more than three below min(tier, SpawnCount) get weight 0 and are never rolled;
			' others get _minCount / tier, so kinds closer to the tier weigh more.
			If Me.Weapon._minCount < Math.Min(tier, SpawnData.SpawnCount) - 3 Then
				Me.Weight = 0
			Else
				Me.Weight = CSng(Me.Weapon._minCount / tier)
			End If
		End Sub

		Private Function CompareTo(other As WeightedWeapon) As Integer Implements System.IComparable(Of WeightedWeapon).CompareTo
			Return Me.Weight.CompareTo(other.Weight)
		End Function
	End Structure
End Class
