''' <summary>
''' Drives a homing projectile whose position, tint and size live in a shared sprite vertex at its
''' index in the world's fragment sprites, so the accessors read or write that vertex. Attach or
''' AttachToTarget starts it through Launch, and Update then runs once per step: it drops dead
''' targets, searches a free sector for a new one after a countdown, steers and speeds up toward the
''' target, and on contact damages it, plays a sound and deactivates. With no target and no free
''' sector it falls toward the origin until the world core contains it.
''' </summary>
Friend NotInheritable Class Seeker
    Protected World As World
    Private live As Boolean
    Private acceleration As Microsoft.Xna.Framework.Vector3
    Private sector As StarSystem
    Private target As SpaceObject
    Private fPSpeed As Single
    Private fPForce As Single
    Private strength As Integer
    Private attackerKind As EmitterConfig
    Private attackerShip As SpaceObject
    ''' <summary>
    ''' Steps to wait without a target before searching or falling inward; Launch sets it to 20.
    ''' </summary>
    Private contactImpulseCount As Integer
    Private index As Integer
    Private emitter As Microsoft.Xna.Framework.Audio.AudioEmitter = New Microsoft.Xna.Framework.Audio.AudioEmitter

    Public Sub New()

    End Sub


    Private Sub Launch(ByVal p As World, ByVal pIndex As Integer, ByVal vector As Microsoft.Xna.Framework.Vector3, ByVal a As Microsoft.Xna.Framework.Vector3, ByVal f As Single, ByVal clr As Microsoft.Xna.Framework.Graphics.Color, _
                           ByVal life As Integer)

        World = p
        index = pIndex
        sector = Nothing
        target = Nothing
        attackerKind = Nothing
        attackerShip = Nothing
        ' sector is cleared before SetPosition because SetPosition passes it to World.fjq.
        SetPosition(vector)
        SetColor(clr)
        acceleration = a
        ' Like the position and tint calls above, this writes into the sprite vertex, so World and
        ' index must already be set.
        ApplyStrength(life)


        ' Speed starts one above the given value and this also bases the speed cap in Update; e.g.
        ' f = 10 gives a starting speed of 11 and a cap of 161 while in a free sector.
        fPForce = f + 1
        fPSpeed = fPForce
        live = True
        contactImpulseCount = 20

    End Sub

    Friend Sub Attach(ByVal ownerWorld As World, ByVal PIndex As Integer, ByVal pvector As Microsoft.Xna.Framework.Vector3, ByVal pAcceleration As Microsoft.Xna.Framework.Vector3, ByVal fVelocity As Single, _
                                     ByVal newTarget As SpaceObject, ByVal ParticlesColor As Microsoft.Xna.Framework.Graphics.Color, ByVal ParticlesLifeRemaining As Integer, ByVal attacker As EmitterConfig)


        Launch(ownerWorld, PIndex, pvector, pAcceleration, fVelocity, ParticlesColor, ParticlesLifeRemaining)


        target = newTarget
        attackerKind = attacker
        attackerShip = Nothing


    End Sub
    Friend Sub AttachToTarget(ByVal ownerWorld As World, ByVal iParticle As Integer, ByVal v As Microsoft.Xna.Framework.Vector3, ByVal a As Microsoft.Xna.Framework.Vector3, ByVal vf As Single, ByVal newTarget As SpaceObject, ByVal ParticlesColor As Microsoft.Xna.Framework.Graphics.Color, _
                    ByVal ParticlesLifeRemaining As Integer, ByVal attacker As SpaceObject)

        Launch(ownerWorld, iParticle, v, a, vf, ParticlesColor, ParticlesLifeRemaining)

        target = newTarget
        attackerKind = attacker.GetDefinitionData()
        attackerShip = attacker 'cache for continued listening to alerts


    End Sub

    Private Function GetLiveAttacker() As SpaceObject
        If attackerShip Is Nothing Then Return Nothing

        If attackerShip.IsAlive() = False Then _
              attackerShip = Nothing

        Return attackerShip
    End Function

    Friend Sub Update()

        ' Evaluated once at the start, so the search, the inward fall and the speed cap all see
        ' the same answer for this step.
        Dim tested As Boolean = sector IsNot Nothing AndAlso sector.IsAllSlotsFree()

        If target IsNot Nothing AndAlso target.IsAlive() = False Then
            target = Nothing
        End If

        If target Is Nothing Then

            If contactImpulseCount > 0 Then _
                   contactImpulseCount -= 1

            If contactImpulseCount <= 0 Then
                If tested Then

                    Dim d As Single = Single.MaxValue
                    Dim dstnc As Single

                    If sector._mapField IsNot Nothing Then _
                        Microsoft.Xna.Framework.Vector3.DistanceSquared(sector._mapField.GetPosition(), GetPosition())

                    Dim actors As IList(Of SpaceObject) = sector._occupants.GetAll()

                    Dim i As Integer = 0
                    Dim t As Single

                    While i < actors.Count

                        dstnc = Microsoft.Xna.Framework.Vector3.DistanceSquared(actors(i).GetPosition(), GetPosition())
                        ' Search radius is 1024 plus the actor's missing health; e.g. limit 100
                        ' and health 60 give 1064, compared squared (1,132,096) against the
                        ' squared distance. Among actors in range the nearest wins.
                        t = actors(i).GetHealthLimit() - actors(i).GetHealth() + 1024.0F
                        t *= t
                        If dstnc < t AndAlso dstnc < d Then
                            target = actors(i)
                            d = dstnc
                        End If

                        i = i + 1
                    End While

                End If

            End If


        Else
            ' Blends 10% toward the unit direction to the target each step, so turns are gradual
            ' rather than instant.
            acceleration = Microsoft.Xna.Framework.Vector3.Lerp(acceleration, VectorMath.Direction( _
                                                     GetPosition(), target.GetPosition()), _
                                                     0.1F)

            If GetColor() <> target.GetDefinitionData()._tint Then
                SetColor( _
                New Microsoft.Xna.Framework.Graphics.Color( _
                Microsoft.Xna.Framework.Vector3.Lerp(GetColor().ToVector3(), target.GetDefinitionData()._tint.ToVector3(), 0.001F) _
                    ))
            End If
            ' Contact when the squared distance is at most the larger of the squared speed and the
            ' target's world radius; e.g. speed 50 gives 2500, so a radius of 300 does not raise
            ' it.
            If Microsoft.Xna.Framework.Vector3.DistanceSquared(GetPosition(), target.GetPosition()) <= Math.Max(ParticleSpeed() * ParticleSpeed(), target.GetModelInstance().GetBounds().GetWorldRadius()) Then

                Dim reason As String = StringResolver.Lookup(1016161618) & strength & StringResolver.Lookup(1016161635)
                If attackerKind IsNot Nothing Then
                    reason &= StringResolver.Lookup(1016161566) & attackerKind.GetName()
                ElseIf attackerShip IsNot Nothing Then
                    reason &= StringResolver.Lookup(1016161566) & attackerShip.GetDefinitionData().GetName()
                End If

                target.AdjustHealth(strength, reason)

                ' Player ships get the damage credited to the attacking ship while it lives,
                ' otherwise to the attacker's definition.
                If TypeOf target Is PlayerShip Then
                    If GetLiveAttacker() Is Nothing Then
                        DirectCast(target, PlayerShip).AddItemCount(attackerKind, strength)
                    Else
                        DirectCast(target, PlayerShip).AddEntityCount(attackerShip, strength)
                    End If
                End If
                ' Sound comes first because Deactivate moves the seeker to the origin and
                ' PlayImpactSound reads the current position.
                PlayImpactSound()
                Deactivate()

                Return
            End If

            ' Gives up a target that this hit would push more than 0.1% above its health limit, or
            ' one that is following a path route.
            If target.GetHealth() + strength > target.GetHealthLimit() * 1.001F OrElse target.GetPathRoute() IsNot Nothing Then
                target = Nothing
            End If
        End If

        ' Without a target, after the countdown and outside a free sector, the seeker steers
        ' toward the origin and ends once the world core contains it.
        If target Is Nothing AndAlso contactImpulseCount <= 0 AndAlso tested = False Then
            acceleration = Microsoft.Xna.Framework.Vector3.Lerp(acceleration, VectorMath.Direction( _
                                                      GetPosition(), Microsoft.Xna.Framework.Vector3.Zero _
                                                      ), _
                  0.1F)

            If World.Core.ContainsPoint(GetPosition()) Then
                PlayImpactSound()
                Deactivate()
                Return
            End If
        End If

        ' Each step adds 3. In a free sector speed is capped at 150 plus the launch force, or
        ' higher for a target with a large range; elsewhere strength is added too and the cap is
        ' 3000, e.g. strength 20 takes 11 to 34.
        fPSpeed += 3
        If tested Then
            Dim bx As Single = 150 + fPForce
            If target IsNot Nothing Then

                bx = Math.Max(bx, target.GetDefinitionData()._range + (target.GetHealth() - target.GetMaxHealth()) \ 10)

            End If
            If fPSpeed > bx Then fPSpeed = bx
        Else
            fPSpeed += strength
            If fPSpeed > 3000 Then fPSpeed = 3000
        End If
        ' The steering vector comes from Lerp blends and is not normalised, so its length also
        ' scales the step.
        If fPSpeed > 0 Then _
                     SetPosition(GetPosition() + acceleration * fPSpeed)


    End Sub
    Friend Function GetPosition() As Microsoft.Xna.Framework.Vector3

        Return World.FragmentSprites.Vertices(index).Position

    End Function
    Friend Sub SetPosition(ByVal p As Microsoft.Xna.Framework.Vector3)
        World.FragmentSprites.Vertices(index).Position = p

        emitter.Position = p

        World.LocateSector(sector, p)

    End Sub

    Private Function ParticleSpeed() As Single
        Return fPSpeed
    End Function

    Friend Function GetStrength() As Integer
        Return strength

    End Function
    Friend Function GetTag() As EmitterConfig
        Return attackerKind
    End Function

    Friend Sub SetStrength(ByVal value As Integer)
        ApplyStrength(value)
    End Sub

    ''' <summary>
    ''' Sprite size tracks strength as 64 plus strength, e.g. 36 gives 100.
    ''' </summary>
    Private Sub ApplyStrength(ByVal value As Integer)
        strength = value

        World.FragmentSprites.Vertices(index).SetSpriteSize(64 + strength)

    End Sub

    Private Function GetColor() As Microsoft.Xna.Framework.Graphics.Color
        Return World.FragmentSprites.Vertices(index).Tint

    End Function

    Private Sub SetColor(ByVal clr As Microsoft.Xna.Framework.Graphics.Color)
        World.FragmentSprites.Vertices(index).Tint = clr
    End Sub

    Friend Function IsActive() As Boolean
        Return live

    End Function

    ''' <summary>
    ''' Zero strength shrinks the sprite to size 64, and the sprite is parked at the origin.
    ''' </summary>
    Private Sub Deactivate()
        live = False
        ApplyStrength(0)
        SetPosition( _
                          New Microsoft.Xna.Framework.Vector3(0, 0, 0))
    End Sub

    Friend Sub [Stop]()
        Deactivate()
    End Sub
    Friend Function GetVelocity() As Microsoft.Xna.Framework.Vector3
        Return acceleration
    End Function

    Private Sub PlayImpactSound()

        Dim em As New Microsoft.Xna.Framework.Audio.AudioEmitter

        em.Position = GetPosition()


        ExceptionReporter.Game.Audio.PlayCueNearListener(StringResolver.Lookup(1016143956), em, 3000.0F, New AudioParameter() {})

    End Sub

End Class
