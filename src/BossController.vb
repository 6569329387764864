' Drives the boss each update through three phases. Defending chases the player and strikes at
' close range until _retreating is set. It then flies back to within half the Core radius of the
' origin and switches to DestroyMinions, where it stays near the center and now and then pays
' health to spawn helpers near a still player. StartAttackPhase switches to DestroyGod, which
' fights the linked target while the boss has more health than it, spending health on shots,
' chasers and support spawns. Standing inside a vortex overrides every phase for that update.
Imports Microsoft.Xna.Framework

Friend NotInheritable Class BossController
    Inherits LinkedEntity

    Private Enum BossState
        Defending
        DestroyMinions
        DestroyGod
    End Enum

    ''' <summary>
    ''' Starts as Defending, the enum's zero value, since nothing initializes it.
    ''' </summary>
    Private _state As BossState
    Private _retreating As Boolean

    ''' <summary>
    ''' Automatic bursts of 8 shots. It is ticked only while DestroyGod has a live target, so it
    ''' pauses in the other phases.
    ''' </summary>
    Private _burst As BurstCooldown = New BurstCooldown(8, 5, 120, False)

    Private Sub New(ByVal gameWorld As World, ByVal position As Vector3)

        Me.Initialize(gameWorld, position, SpawnData.SpawnKind21, gameWorld.HostSpawn)

    End Sub

    Friend Shared Function Create(ByVal gameWorld As World) As BossController

        If gameWorld.Entities.IsFull() Then
            Return Nothing
        End If

        ' Spawns at the origin, the point that every retreat and flee in OnPostUpdate steers
        ' toward.
        Dim position As Vector3 = Vector3.Zero

        Dim god As New BossController(gameWorld, position)

        Return god

    End Function

    Friend Function GetDisplayName() As String

        ' Supplies the name in the message of DestroyGod's close-range hit; with no player, the
        ' stored high-score entry's name is used.
        If World.GetPlayer() Is Nothing Then
            Return HighScoreManager.GetStoredEntry().Name
        End If

        Return World.GetPlayer().Record.BossName

    End Function

    Protected Overrides Sub OnPostUpdate()

        ' The early return also skips MyBase.OnPostUpdate for this update.
        If Me.AvoidVortices() Then
            Return
        End If

        Select Case Me._state

            Case BossState.Defending

                '' :::: DEFEND PHASE ::::

                ' Check if minions remain.
                If World.Entities.GetOfKind(SpawnData.SpawnKind02).Count = 0 OrElse World.GetPlayer().GetSector() Is Nothing Then
                    ' OrElse skips the sector test when no SpawnKind02 entity (the kind OnDeath
                    ' reads as PlayerShip) is left. Retreating also keeps the chase below from
                    ' reading a missing sector's corners.
                    Me._retreating = True
                End If

                If Not Me._retreating Then

                    Me.Turn(World.GetPlayer().GetPosition())
                    ' Both sides are squared lengths: the boss thrusts while it is farther from
                    ' the player than the sector's diagonal. A 1000-unit cube sector gives
                    ' 3,000,000 on the right.
                    If Vector3.DistanceSquared(Me.GetPosition(), World.GetPlayer().GetPosition()) > Vector3.DistanceSquared(World.GetPlayer().GetSector().GetMinCorner(), World.GetPlayer().GetSector().GetMaxCorner()) Then
                        Me.SetThrustForward(1.0F)
                    Else

                        Me.SetThrustForward(0.0F)
                        ' The third value grows with the player's speed: at speed 100 it is 64 +
                        ' 200 = 264.
                        Me.ApplyDamage(1, World.GetPlayer(), 64.0F + World.GetPlayer().GetSpeed() * 2.0F, StringResolver.Lookup(1016147477))
                    End If

                    If World.GetPlayer().GetHealth() > 450 Then
                        Me._retreating = True
                        Return
                    End If

                Else

                    ' Tested against the square of half the Core radius. With radius 20000 the
                    ' boss flies home while more than 10000 from the origin, then stops and
                    ' changes phase on the first update inside.
                    Dim distanceSquared As Single = Vector3.DistanceSquared(Me.GetPosition(), Vector3.Zero)

                    ' Handle running away.  Going to assume this scales with the map size.
                    If distanceSquared > World.Core.GetRadius() * (1.0F / 2) * World.Core.GetRadius() * (1.0F / 2) Then
                        Me.Turn(Vector3.Zero)
                        Me.SetThrustForward(1.0F)
                    Else

                        ' Handle stopping.  This is to block minion following.
                        Me.SetThrustForward(0.0F)

                        ' Change mode.
                        Me._state = BossState.DestroyMinions

                    End If

                End If

            ' Same half-radius leash as the retreat; outside it the boss flies back and returns
            ' before the base update.
            Case BossState.DestroyMinions

                '' :::: THE CRUSHING PHASE ::::
                Dim distanceSquared As Single = Vector3.DistanceSquared(Me.GetPosition(), Vector3.Zero)

                ' Handle running away.  Going to assume this scales with the map size.
                If distanceSquared > World.Core.GetRadius() * (1.0F / 2) * World.Core.GetRadius() * (1.0F / 2) Then
                    Me.Turn(Vector3.Zero)
                    Me.SetThrustForward(1.0F)
                    Return
                End If

                If World.GetPlayer() IsNot Nothing Then

                    Me.Turn(World.GetPlayer().GetPosition())

                    ' Needs GetStillTicks above 2400 (16 × 150) and a frame count divisible by
                    ' 200, so there is at most one spawn per 200 frames.
                    If World.GetPlayer().GetStillTicks() > 16 * 150 AndAlso World.GetFrameCount() Mod 200 = 0 Then

                        Dim pos As Vector3 = VectorMath.RandomDirection(World.Random) * 7500.0F + World.GetPlayer().GetPosition()

                        If World.Random.NextDouble() < 0.5 Then

                            Me.TransferHealth(CombatAiBehaviour.Create(World, pos, Me.GetCurrentRegion()))

                        Else

                            Me.TransferHealth(BurstWeapon.Create(World, pos, Me.GetCurrentRegion()))

                        End If

                    End If

                End If

                Me.SetThrustForward(0.0F)

            Case BossState.DestroyGod

                '' :::: THE ATTACK PHASE ::::

                Me.TryFindPriorityTarget(True, Me._linkedEntity)

                If Me._linkedEntity Is Nothing Then

                    ' Target the player.
                    Me._linkedEntity = World.GetPlayer()

                End If

                ' With no live target, this update changes no thrust and does not tick the burst.
                If Me._linkedEntity IsNot Nothing AndAlso Me._linkedEntity.IsAlive() Then

                    Me._burst.Tick()

                    ' Distance^2 to the target.
                    Dim distance As Single = Vector3.DistanceSquared(Me.GetPosition(), Me._linkedEntity.GetPosition())

                    ' How far the boss faces away from the target.
                    Dim ina As Single = RotationHelper.AngleBetween(Me.GetOrientation(), RotationHelper.RotationBetween(Me.GetPosition(), Me._linkedEntity.GetPosition()))

                    ' Set default move and attack values
                    Me.SetThrustForward(0.0F)
                    Me.SetThrustStrafe(0.0F)

                    ' Engages only while its health exceeds the target's; otherwise it flies to
                    ' the origin.
                    If Me.GetHealth() > _linkedEntity.GetHealth() Then

                        ' Move towards the target.
                        Me.Turn(Me._linkedEntity.GetPosition())

                        ' Range within which the boss strafes and attacks.
                        Dim RUIN_DIST As Single = 1.225E+9F

                        ' RUIN_DIST is 35000 squared. Strafe power is the ratio of squared
                        ' distances, e.g. at 17500 units 3.0625e8 / 1.225e9 = 0.25.
                        If distance <= RUIN_DIST Then
                            Me.SetThrustStrafe(distance / RUIN_DIST)

                            If ina < 0.2F AndAlso Me._burst.IsReady() Then
                                Me.SpawnProjectile()
                            End If

                            If Me.HasSupport() Then

                                ' A 0.1% chance per update, about one beam per 1000 updates in
                                ' range.
                                If World.Random.NextDouble() < 0.001F Then
                                    Me.TransferHealth(Beam.Create(World, Me.RandomSpawnPosition(), Me.GetCurrentRegion(), Me))
                                End If

                            End If

                            ' 1.44E+8 is 12000 squared; inside it the target's ApplyDamage runs
                            ' with 20 on every update.
                            If distance <= 1.44E+8F Then
                                Me._linkedEntity.ApplyDamage(20, Me, 0, StringResolver.Lookup(1016147912) + Me.GetDisplayName())
                            End If

                        Else
                            Me.SetThrustForward(1.0F)

                            If ina < 0.1F AndAlso World.Random.NextDouble() < 0.01F Then
                                Me.SpawnChaser()
                            End If

                            If Me.HasSupport() Then

                                If World.Random.NextDouble() < 0.005F Then
                                    Me.TransferHealth(CombatAiBehaviour.Create(World, Me.RandomSpawnPosition(), Me.GetCurrentRegion()))
                                End If

                                If World.Random.NextDouble() < 0.002F Then
                                    Me.TransferHealth(BurstWeapon.Create(World, Me.RandomSpawnPosition(), Me.GetCurrentRegion()))
                                End If

                            End If

                        End If

                    Else

                        Me.Turn(Vector3.Zero)
                        Me.SetThrustForward(1.0F)

                    End If

                End If

        End Select

        MyBase.OnPostUpdate()

    End Sub

    ''' <summary>
    ''' Acts on the first vortex whose radius holds the boss, edge included. It turns toward the
    ''' vortex center, rolls a 5% chaser, and returns True without checking the rest.
    ''' </summary>
    Private Function AvoidVortices() As Boolean

        '' :::: RUN AWAY --  STOP!! :::

        For Each zone As Vortex In World.Vortices.GetValues()

            ' Continue/Stop running away
            Dim r As Single = zone.GetRadius()

            If Vector3.DistanceSquared(Me.GetPosition(), zone.GetPosition()) <= r * r Then

                ' Skips the turn when the boss sits exactly on the center.
                If Me.GetPosition() <> zone.GetPosition() Then
                    Me.Turn(zone.GetPosition())
                End If

                If World.Random.NextDouble() < 0.05F Then
                    Me.SpawnChaser()
                End If

                Return True
            End If

        Next

        Return False

    End Function

    Private Function HasSupport() As Boolean

        ' Compares the own-faction count plus 51 (17 × 3) with the target faction's count: 10 own
        ' and 60 theirs gives 61 > 60, so True. Needs _linkedEntity set, which holds in
        ' DestroyGod.
        Return World.Entities.GetByFaction(Me.GetAssignedRegion()).Count + 17 * 3 > World.Entities.GetByFaction(Me._linkedEntity.GetCurrentRegion()).Count

    End Function

    Private Sub SpawnProjectile()

        Dim pos As Vector3 = Me.RandomSpawnPosition()

        ' Both health-based values are the target's health \ 6 + 1, e.g. 600 gives 101; the speed
        ' is 1024 plus the boss's forward speed.
        Dim missile As Projectile = Projectile.CreateHoming(World, Me, pos, Me.GetForwardVector(), Me._linkedEntity.GetHealth() \ 6 + 1, Me._linkedEntity.GetHealth() \ 6 + 1, 1024.0F + Me.GetForwardSpeed(), False, 1)

        If missile IsNot Nothing Then
            ' ApplyDamage with 11 runs only for a missile that was created, and the same holds for
            ' chasers below.
            Me.ApplyDamage(11, missile, 0, StringResolver.Lookup(1016147921))
        End If

    End Sub

    Private Sub SpawnChaser()

        Dim pos As Vector3 = Me.RandomSpawnPosition()

        Dim chaser As ChaseBehavior = ChaseBehavior.TryCreate(World, pos, Me.GetForwardVector(), Me.GetCurrentRegion(), Me, 4, 200)

        If chaser IsNot Nothing Then
            Me.ApplyDamage(11, chaser, 0, StringResolver.Lookup(1016147868))
        End If

    End Sub

    Private Function RandomSpawnPosition() As Vector3

        ' Random.Next's upper bound is exclusive, so a world radius of 300 gives offsets 1 to 149.
        ' The radius must be at least 2, or the bound falls below 1 and Next throws.
        Return Me.GetPosition() + VectorMath.RandomDirection(World.Random) * CSng(World.Random.Next(1, CInt(Fix(Me.GetModelInstance().GetBounds().GetWorldRadius() * 0.5F))))

    End Function

    ''' <summary>
    ''' The minion keeps half its health, rounded down. The boss loses that remaining amount, and
    ''' ApplyDamage gets the health the minion lost: max 400 becomes 200, the boss loses 200, and
    ''' the damage is 200.
    ''' </summary>
    Private Sub TransferHealth(ByVal minion As SpaceObject)

        ' Spawn factories may return Nothing; then no health changes.
        If minion Is Nothing Then
            Return
        End If

        ' Remove half of the minion's health.
        minion.SetHealth(minion.GetHealth() \ 2, StringResolver.Lookup(1016147778))

        ' Pay for the minion's health.
        Me.AdjustHealth(-minion.GetHealth(), StringResolver.Lookup(1016147838))
        Me.ApplyDamage(minion.GetMaxHealth() - minion.GetHealth(), minion, 0, StringResolver.Lookup(1016147720))

    End Sub

    Protected Overrides Sub OnDisabled()
        ' Clearing the flag at once keeps the boss from staying disabled.
        Me.IsDisabled = False
    End Sub

    Protected Overrides Sub OnDeath()
        Dim players As IList(Of PlayerShip) = World.Entities.GetByKind(Of PlayerShip)(SpawnData.SpawnKind02)

        For i As Integer = 0 To players.Count - 1
            ' Add a destroyed god and kill the player.
            players(i).Record.AddDestroyedGod()
            players(i).Die()
        Next

    End Sub

    Friend Sub StartAttackPhase()

        ' The only way into DestroyGod here; no phase moves there on its own.
        Me._state = BossState.DestroyGod

    End Sub

End Class
