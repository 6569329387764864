''' <summary>
''' Entity that starts on a perimeter point of a hostile parent ship and pulses its color until its
''' sector no longer belongs to that ship. It then switches to a fading state that nothing here
''' clears. The switch cuts health toward a random fraction of the max that rises with the world's
''' level, resets the max, and calls OnFadeComplete. While fading, idle motion looks for targets,
''' and mass and color fall back to the base class.
''' </summary>
Friend Class FadingObject
	Inherits LinkedEntity

	Protected _fading As Boolean
	Private m_HostileParent As Ship
	Private m_CurrentGoalLayer As Integer
	Private m_TargetArea As Microsoft.Xna.Framework.Vector3
	Private m_MaxHealth As Integer
	Protected _target As SpaceObject
	Protected _offset As Microsoft.Xna.Framework.Vector3
	Private m_CurrentAlpha As Single = 1.0F
	Private m_AlphaStep As Single = 0.02F

	Protected Sub New(config As EmitterConfig, maxHealth As Integer, hos_parent As Ship, layer As Integer, spawn As SpawnInfo)
		Initialize(hos_parent.GetWorld().GetOwner(), Microsoft.Xna.Framework.Vector3.Zero, config, spawn)

		m_CurrentGoalLayer = layer
		m_HostileParent = hos_parent
		' Set before SetHealth, since GetMaxHealth reads it.
		m_MaxHealth = maxHealth

		SetHealth(GetMaxHealth(), StringResolver.Lookup(1016147083))

		_offset = VectorMath.RandomDirection(World.Random) * 2500.0F
		' Ensure our position and our target start in the same layer.
		m_TargetArea = hos_parent.GetPerimeterPoint(layer, hos_parent.GetSliceCount())
		SetPosition(m_TargetArea)
	End Sub

	Protected Function GetBasePosition() As Microsoft.Xna.Framework.Vector3
		Return m_TargetArea
	End Function

	Protected Overrides Sub OnPostUpdate()
		' Fade!
		If Not _fading Then

			' Steps 0.02 per update and bounces between 0 and 1, so a full pulse takes 100
			' updates; the first step overshoots 1 and turns downward.
			m_CurrentAlpha += m_AlphaStep
			If m_CurrentAlpha >= 1.0F Then
				m_CurrentAlpha = 1.0F
				m_AlphaStep *= -1.0F
			ElseIf m_CurrentAlpha <= 0.0F Then
				m_CurrentAlpha = 0.0F
				m_AlphaStep *= -1.0F
			End If

			Dim targetPos As Microsoft.Xna.Framework.Vector3 = GetBasePosition()
			Dim playerLayer As Integer = m_HostileParent.GetWorld().GetLevel()
			If GetPosition() <> targetPos AndAlso GetSector() IsNot Nothing Then
				GetSector().DestroyByAttacker(Nothing)
			End If

			If GetSector() Is Nothing OrElse GetSector()._mapField IsNot m_HostileParent Then
				_fading = True

				' Transition just ended to an area we're on!
				Dim chance As Single = 0.0005F
				If playerLayer >= 10 Then
					' Levels below 10 keep 0.0005; level 12 gives 0.009, tripled to 0.027 for
					' anything but a SpinningSprite.
					chance = (playerLayer - 9) * 0.003F
				End If
				If chance < 0.0005F Then
					chance = 0.0005F
				End If
				If Not (TypeOf Me Is SpinningSprite) Then
					chance *= 3.0F
				End If

				Dim maxChance As Single = chance * 3.0F
				If maxChance > 1.0F Then
					maxChance = 1.0F
				End If
				' Uniform between chance and three times it, capped at 1; at 0.027 and a max of
				' 1000 the value lands between 27 and 81, ApplyDamage gets any health above it,
				' and the max becomes the health left.
				Dim falseChance As Single = CSng(World.Random.NextDouble()) * (maxChance - chance) + chance
				Dim damage As Integer = CInt(Math.Floor(GetMaxHealth() * falseChance))
				If GetHealth() > damage Then
					ApplyDamage(GetHealth() - damage, Nothing, 0.0F, StringResolver.Lookup(1016147089))
					m_MaxHealth = GetHealth()
				End If

				OnFadeComplete()

				' Skips the base post-update on the tick of the switch.
				Return
			End If
		End If
		MyBase.OnPostUpdate()
	End Sub

	Protected Overrides Sub UpdateIdleMotion()
		If _fading Then
			TryFindPriorityTarget(True, _target)
			If _target Is Nothing Then

				If IsCurrentWorldIndex() Then
					TryFindTarget(True, _target)
				End If
			Else
				OnTargetLost()
			End If
		End If
		MyBase.UpdateIdleMotion()
	End Sub

	Friend Overrides Function HasMass() As Boolean
		If Not _fading Then
			Return True
		End If
		Return MyBase.HasMass()
	End Function

	Protected Overrides Function GetBaseColor() As Microsoft.Xna.Framework.Graphics.Color
		If Not _fading Then
			Dim tint As Microsoft.Xna.Framework.Graphics.Color = MyBase.GetBaseColor()
			' Scales RGB by the pulse and leaves alpha alone: red 200 at 0.5 becomes 100.
			tint.R = CByte(Math.Floor(tint.R * m_CurrentAlpha))
			tint.G = CByte(Math.Floor(tint.G * m_CurrentAlpha))
			tint.B = CByte(Math.Floor(tint.B * m_CurrentAlpha))
			Return tint
		End If
		Return MyBase.GetBaseColor()
	End Function

	Friend Function IsFading() As Boolean
		Return _fading
	End Function

	Protected Overridable Sub OnFadeComplete()
	End Sub

	Protected Overridable Sub OnTargetLost()
	End Sub

	Protected Overrides Sub OnDeath()
		If m_HostileParent.HasChildren() Then
			m_HostileParent.GetWorld().DestroyByAttacker(World.GetPlayer())
		End If
		MyBase.OnDeath()
	End Sub

	Friend Overrides Function GetMaxHealth() As Integer
		Return m_MaxHealth
	End Function

	Friend Sub MaybeDropTarget(weapon As PlayerShip)
		If IsFading() Then
			Return
		End If
		If GetSector() Is Nothing Then
			Return
		End If
		If (GetSector().CountOccupantsOfFaction(World.HostSpawn, SpawnData.SpawnKind05) > 0) Then
			Return
		End If
		' About one call in 2000 destroys the sector, and only when no occupant of that faction
		' and kind is there.
		If World.Random.NextDouble() < 0.0005000000237487257 Then
			GetSector().DestroyByAttacker(Nothing)
		End If
	End Sub
End Class
