''' <summary>
''' Runs a scripted tutorial as a GameState whose active step decides what happens next: IntroStep
''' builds three tethered systems, spawns the player, shows text and fades in; TutorialStep(wave)
''' advances each time the player reaches the system named after wave + 1; DefenseCheckStep closes
''' out. Systems are entities looked up by name, and AddLinkedSystem(index) tethers a new system to
''' the entity named index − 1, so each step depends on the previous step having created the
''' expected names. The repeat flag swaps in higher system arguments and rank-11 seeker units, and
''' sends the intro straight to DefenseCheckStep after the fade.
''' </summary>
Friend NotInheritable Class TutorialScene
    Inherits GameState

    ''' <summary>
    ''' Chosen at construction and read by the steps to choose between the first-run and repeat
    ''' setups.
    ''' </summary>
    Protected _isRepeat As Boolean

    Private _playerShip As PlayerShip

    Friend Sub New(gameWorld As World, repeat As Boolean)
        MyBase.New(gameWorld)
        _isRepeat = repeat
    End Sub

    Friend Overrides Sub Initialize()
        Me.SetState(New IntroStep())
    End Sub

    Protected Function GetPlayerShip() As PlayerShip
        Return _playerShip
    End Function

    Protected Sub SetPlayerShip(ship As PlayerShip)
        _playerShip = ship
    End Sub

    Friend Function IsRepeat() As Boolean
        Return _isRepeat
    End Function

    ''' <summary>
    ''' True only when the named entity exists and is the player's current sector.
    ''' </summary>
    Friend Function IsAtStep(name As String) As Boolean
        If Me.HasEntity(name) Then
            Return If(Me.GetPlayerShip().GetSector() Is Me.GetEntity(name), True, False)
        Else
            Return False
        End If
    End Function

    Friend Function IsFocused(candidate As StarSystem) As Boolean
        Return If(Me.GetPlayerShip().GetSector() Is candidate, True, False)
    End Function

    ''' <summary>
    ''' Places the new system 100000 units out in a random direction and names it by its index, so
    ''' later steps can find it with HasEntity and GetEntity.
    ''' </summary>
    Private Function AddLinkedSystem(index As Integer) As StarSystem
        Dim added As StarSystem = Me.AddEntity(index.ToString(), 25000, VectorMath.RandomDirection(Me.GetWorld().Random) * 100000.0F, 1500000, Me.GetWorld().HostSpawn, True, index)

        ' Expects the system named index − 1 to exist.
        Dim link As New Tether(Me.GetEntity((index - 1).ToString()), added, Microsoft.Xna.Framework.Graphics.Color.White, 1024, 0)

        Return added
    End Function

    ''' <summary>
    ''' Shared base for the steps; GetScene casts the owner, so these steps only work when owned by
    ''' a TutorialScene.
    ''' </summary>
    Private Class StepBase
        Inherits GameState.StateBehavior

        Public Sub New()
        End Sub

        Friend Function GetScene() As TutorialScene
            Return CType(Me.GetOwner(), TutorialScene)
        End Function
    End Class

    Private NotInheritable Class IntroStep
        Inherits StepBase

        ''' <summary>
        ''' Counts rendered frames after setup; the fade lasts 280 of them.
        ''' </summary>
        Private _fadeFrames As Integer
        Private _splashTexture As Microsoft.Xna.Framework.Graphics.Texture2D
        Private _isReady As Boolean

        Public Sub New()
        End Sub

        ''' <summary>
        ''' Builds the whole opening in one call: it can advance the world many times before
        ''' returning, and it locks the scene until the fade in OnRender ends.
        ''' </summary>
        Friend Overrides Sub OnEnter()
            Me.GetScene()._isLocked = True
            Me.GetScene()._isVisible = True

            Dim firstSystem As StarSystem
            Dim secondSystem, thirdSystem As StarSystem
            ' First run: three systems with final arguments 1, 2 and 3, and six TargetSeekers (0
            ' To 5) at the first one.
            If Not Me.GetScene()._isRepeat Then
                firstSystem = Me.GetScene().AddEntity(StringResolver.Lookup(1016165357), 25000, New Microsoft.Xna.Framework.Vector3(30000, 0, 0), 1500000, Me.GetScene().GetWorld().HostSpawn, False, 1)
                Dim i As Integer
                For i = 0 To 5
                    TargetSeeker.Create(Me.GetScene().GetWorld(), firstSystem.GetPosition(), Me.GetScene().GetWorld().HostSpawn)
                Next
                secondSystem = Me.GetScene().AddEntity(StringResolver.Lookup(1016165349), 25000, New Microsoft.Xna.Framework.Vector3(0, -30000, 0), 1500000, Me.GetScene().GetWorld().HostSpawn, True, 2)

                thirdSystem = Me.GetScene().AddEntity(StringResolver.Lookup(1016165373), 25000, New Microsoft.Xna.Framework.Vector3(0, 0, -30000), 1500000, Me.GetScene().GetWorld().HostSpawn, True, 3)
            Else
                firstSystem = Me.GetScene().AddEntity(StringResolver.Lookup(1016165357), 25000, New Microsoft.Xna.Framework.Vector3(30000, 0, 0), 1500000, Me.GetScene().GetWorld().HostSpawn, True, 8)
                secondSystem = Me.GetScene().AddEntity(StringResolver.Lookup(1016165349), 25000, New Microsoft.Xna.Framework.Vector3(0, -30000, 0), 1500000, Me.GetScene().GetWorld().HostSpawn, True, 9)
                thirdSystem = Me.GetScene().AddEntity(StringResolver.Lookup(1016165373), 25000, New Microsoft.Xna.Framework.Vector3(0, 0, -30000), 1500000, Me.GetScene().GetWorld().HostSpawn, True, 10)

                ' Repeat run: two rank-11 seeker units placed on either side of the origin.
                SeekerUnit.Create(Me.GetScene().GetWorld(), New Microsoft.Xna.Framework.Vector3(0, 5000, -5000), Me.GetScene().GetWorld().HostSpawn, 1349999, 11)
                SeekerUnit.Create(Me.GetScene().GetWorld(), New Microsoft.Xna.Framework.Vector3(0, -5000, 5000), Me.GetScene().GetWorld().HostSpawn, 1349999, 11)

                If HighScoreManager._gameOptions.tutorials Then SpawnData.Catalog.QueueUnitCommand(SpawnData.SpawnKind05, AbilityController.AbilityKind.destroy)
            End If

            Dim link As New Tether(firstSystem, secondSystem, Microsoft.Xna.Framework.Graphics.Color.White, 1024, 0)
            link = New Tether(secondSystem, thirdSystem, Microsoft.Xna.Framework.Graphics.Color.White, 1024, 0)

            ' Advances the world with no upper bound until every slot in the first system is free,
            ' so the player spawns only after that.
            Do Until firstSystem.IsAllSlotsFree()
                Me.GetScene().GetWorld().Advance()
            Loop
            Me.GetScene().SetPlayerShip(Me.GetScene().GetWorld().SpawnPlayer(firstSystem.GetRandomPositionWithin(2000), Me.GetScene().GetWorld().PlayerSpawn))
            If Not Me.GetScene()._isRepeat Then
                ' On the first run the player starts at max \ 21 health, and every SpawnKind13
                ' object in the first system is set to 0; iterating backward keeps the loop valid
                ' if the list shrinks.
                Me.GetScene().GetWorld().GetPlayer().SetHealth(Me.GetScene().GetWorld().GetPlayer().GetMaxHealth() \ 21, StringResolver.Lookup(1016166603))
                Dim nests As System.Collections.Generic.IList(Of SpaceObject) = firstSystem._occupants.GetOfKind(SpawnData.SpawnKind13)
                Dim j As Integer
                For j = nests.Count - 1 To 0 Step -1
                    nests(j).SetHealth(0, StringResolver.Lookup(1016166618))
                Next
            End If

            BossController.Create(Me.GetScene().GetWorld())

            If Not Me.GetScene()._isRepeat Then
                ' Advances the world until the player's health exceeds max \ 20 (with max 2100:
                ' from 100 to above 105), giving up after 10 seconds of real time.
                Dim startTick As Integer = System.Environment.TickCount()
                Do Until Me.GetScene().GetWorld().GetPlayer().GetHealth() > (Me.GetScene().GetWorld().GetPlayer().GetMaxHealth() \ 20)
                    Me.GetScene().GetWorld().Advance()
                    If System.Environment.TickCount() - startTick > 10000 Then Exit Do
                Loop
            Else
                Me.GetScene().GetWorld().GetPlayer().Upgrade()
            End If

            Me.GetScene().ShowText(StringResolver.Lookup(1016166536), Microsoft.Xna.Framework.Graphics.Color.White)
            Me.GetScene().ShowText(StringResolver.Lookup(1016166572), Microsoft.Xna.Framework.Graphics.Color.White)
            Me.GetScene().ShowText(StringResolver.Lookup(1016166469), Microsoft.Xna.Framework.Graphics.Color.White)

            Me._isReady = True

            MyBase.OnEnter()
        End Sub

        Friend Overrides Sub OnRender()
            MyBase.OnRender()

            ' While fading, each render adds a frame and keeps the scene active; afterwards it
            ' unlocks, hides and deactivates, and a repeat run moves to DefenseCheckStep.
            If Me._isReady Then
                If Me.IsFading() Then
                    Me._fadeFrames += 1
                    Me.GetScene()._isActive = True
                Else
                    Me.GetScene()._isLocked = False
                    Me.GetScene()._isVisible = False
                    Me.GetScene()._isActive = False

                    If Me.GetScene()._isRepeat Then Me.GetScene().SetState(New DefenseCheckStep())
                End If
            End If
        End Sub

        ''' <summary>
        ''' Shared by OnRender and the drawing code, so both stop at the same frame.
        ''' </summary>
        Private Function IsFading() As Boolean
            Return Me._fadeFrames < 280
        End Function

        Protected Overrides Sub OnContentLoad(content As Microsoft.Xna.Framework.Content.ContentManager)
            MyBase.OnContentLoad(content)

            Me._splashTexture = content.Load(Of Microsoft.Xna.Framework.Graphics.Texture2D)(StringResolver.Lookup(1016166525))
        End Sub

        Friend Overrides Sub LoadContent(context As DrawContext)
            MyBase.LoadContent(context)


            If Me.IsFading() Then
                Dim game As DebugDrawGame = context.GetScreen().GetGame()
                Dim alpha As Byte
                ' Alpha falls linearly to 0; at frame 140 it is 255 × 0.5 = 127.5, truncated to
                ' 127.
                alpha = CByte(Fix(255.0F * (1.0F - Me._fadeFrames / 280.0F)))
                Dim overlay As New Microsoft.Xna.Framework.Graphics.Color(CByte(0), CByte(0), CByte(0), alpha)
                Dim bounds As Microsoft.Xna.Framework.Rectangle
                bounds = RectangleHelper.ViewportRect(game.GraphicsDevice.Viewport)
                game.FillRectangle(bounds, overlay)

                ' The splash is drawn only in the first view, at half the viewport width and
                ' centred: 1280 × 720 with a 640-wide texture gives X = 320.
                If context.GetView().GetIndex() = 0 Then
                    game.ShapeBatch.Begin()
                    bounds = DimensionScaler.FitWidthTexture(Me._splashTexture, game.GraphicsDevice.Viewport.Width \ 2).ToRectangle()
                    bounds.X = game.GraphicsDevice.Viewport.Width \ 2 - bounds.Width \ 2
                    bounds.Y = game.GraphicsDevice.Viewport.Height \ 2 - bounds.Height \ 2
                    game.ShapeBatch.Draw(Me._splashTexture, bounds, Microsoft.Xna.Framework.Graphics.Color.White)
                    game.ShapeBatch.[End]()
                End If
            End If
        End Sub

        ''' <summary>
        ''' Does nothing until OnEnter has spawned the player.
        ''' </summary>
        Friend Overrides Sub OnUpdate()
            If Me.GetScene().GetPlayerShip() Is Nothing Then Exit Sub

            ' On the first run, once the player is above half health, the energy and capture hints
            ' are queued.
            If Not Me.GetScene()._isRepeat AndAlso Me.GetScene().GetPlayerShip().GetHealth() > (Me.GetScene().GetPlayerShip().GetMaxHealth() \ 2) Then
                SpawnData.Catalog.QueueAbility(AbilityController.HintId.SpendEnergy)
                SpawnData.Catalog.QueueAbility(AbilityController.HintId.CaptureSystem)
            End If

            ' Losing either the second or the third named system ends the tutorial.
            If Not Me.GetScene().HasEntity(StringResolver.Lookup(1016165349)) OrElse Not Me.GetScene().HasEntity(StringResolver.Lookup(1016165373)) Then
                Me.GetScene().SetState(New DefenseCheckStep())
                Exit Sub
            End If


            ' Reaching the second system removes the first, adds system 4 tethered to the entity
            ' named "3", and starts wave 2.
            If Me.GetScene().IsAtStep(StringResolver.Lookup(1016165349)) Then
                If Me.GetScene().HasEntity(StringResolver.Lookup(1016165357)) Then Me.GetScene().GetEntity(StringResolver.Lookup(1016165357)).Destroy()

                Me.GetScene().AddLinkedSystem(4)
                Me.GetScene().SetState(New TutorialStep(2))
            End If

            MyBase.OnUpdate()
        End Sub
    End Class

    ''' <summary>
    ''' One stage per wave; _wave names the system the player is leaving, and wave + 1 names the one
    ''' to reach.
    ''' </summary>
    Private NotInheritable Class TutorialStep
        Inherits StepBase
        Private _wave As Integer


        Friend Sub New(wave As Integer)
            _wave = wave
        End Sub

        ''' <summary>
        ''' A dead player skips the wave's setup; unit commands are cleared before each wave queues
        ''' its own hints.
        ''' </summary>
        Friend Overrides Sub OnEnter()
            MyBase.OnEnter()

            If Not Me.GetScene().GetPlayerShip().IsAlive() Then
                Me.GetScene().SetState(New DefenseCheckStep())
                Exit Sub
            End If

            SpawnData.Catalog.ClearUnitCommands()

            Select Case _wave
                Case 2
                    Me.GetScene().GetPlayerShip().Upgrade()

                    If HighScoreManager._gameOptions.tutorials Then
                        SpawnData.Catalog.QueueAbility(AbilityController.HintId.HealAcrossTethers)
                        SpawnData.Catalog.QueueUnitCommand(SpawnData.SpawnKind05, AbilityController.AbilityKind.destroy)
                    End If
                ' Paired waves share hints; the first-unit hint is replaced once the player holds
                ' at least one SpawnKind05.
                Case 3, 4
                    If HighScoreManager._gameOptions.tutorials Then
                        If Me.GetScene().GetPlayerShip().GetItemTotal(SpawnData.SpawnKind05) < 1 Then
                            SpawnData.Catalog.QueueAbility(AbilityController.HintId.BuyFirstUnit)
                        Else
                            SpawnData.Catalog.QueueAbility(AbilityController.HintId.UnitsReady)
                        End If

                        Me.SuggestUnitOrDestroy(SpawnData.SpawnKind05)
                    End If
                Case 5, 6
                    If HighScoreManager._gameOptions.tutorials Then
                        SpawnData.Catalog.QueueAbility(AbilityController.HintId.Orbiters)
                        Me.SuggestUnit(SpawnData.SpawnKind15)
                    End If
                Case 7, 8
                    If HighScoreManager._gameOptions.tutorials Then
                        SpawnData.Catalog.QueueAbility(AbilityController.HintId.AnchoredParts)
                        Me.SuggestUnit(SpawnData.SpawnKind07)
                    End If
                Case 9
                    If HighScoreManager._gameOptions.tutorials Then
                        Me.SuggestUnit(SpawnData.SpawnKind13)
                        SpawnData.Catalog.QueueAbility(AbilityController.HintId.DestroyNest)
                    End If
                Case 10
                    ' Wave 10 removes every tether anchored at the player's sector and empties its
                    ' component list before any hints.
                    For Each tetherAnchor As Tether.Anchor In Me.GetScene().GetPlayerShip().GetSector()._components
                        tetherAnchor.GetTether().Remove()
                    Next
                    Me.GetScene().GetPlayerShip().GetSector()._components.Clear()

                    If HighScoreManager._gameOptions.tutorials Then
                        If Not Me.SuggestUnit(SpawnData.SpawnKind13) Then SpawnData.Catalog.QueueAbility(AbilityController.HintId.DestroyNest)
                        SpawnData.Catalog.QueueUnitCommand(SpawnData.SpawnKind05, AbilityController.AbilityKind.destroy)
                        SpawnData.Catalog.QueueAbility(AbilityController.HintId.NestLimit)
                        SpawnData.Catalog.QueueAbility(AbilityController.HintId.RivalWarning)
                    End If
                ' Entering wave 11 ends the tutorial at once.
                Case 11
                    Me.GetScene().SetState(New DefenseCheckStep())
            End Select
        End Sub

        ''' <summary>
        ''' Returns whether a command was queued: close-range shooting until a heal is assigned,
        ''' then energy stealing while the player holds fewer than two of the kind.
        ''' </summary>
        Private Function SuggestUnit(kind As EmitterConfig) As Boolean
            If HighScoreManager._gameOptions.tutorials Then
                If Not Me.GetScene().GetPlayerShip().HasAssignedHeal() Then
                    SpawnData.Catalog.QueueUnitCommand(kind, AbilityController.AbilityKind.shootAtCloseRange)
                    Return True
                ElseIf Me.GetScene().GetPlayerShip().GetItemTotal(kind) < 2 Then
                    SpawnData.Catalog.QueueUnitCommand(kind, AbilityController.AbilityKind.stealEnergy)
                    Return True
                End If
            End If
            Return False
        End Function

        ''' <summary>
        ''' Queues a destroy command only when SuggestUnit queued nothing.
        ''' </summary>
        Private Sub SuggestUnitOrDestroy(kind As EmitterConfig)
            If HighScoreManager._gameOptions.tutorials = False Then Exit Sub
            If Me.SuggestUnit(kind) Then Exit Sub
            SpawnData.Catalog.QueueUnitCommand(kind, AbilityController.AbilityKind.destroy)
        End Sub

        ''' <summary>
        ''' Continues only while the player is alive, the next system exists, and the player is in a
        ''' sector or on a path; wave 10 skips the sector-or-path condition.
        ''' </summary>
        Friend Overrides Sub OnUpdate()
            If Me.GetScene().GetPlayerShip().IsAlive() AndAlso Me.GetScene().HasEntity((_wave + 1).ToString()) AndAlso _
             (Not Me.GetScene().GetPlayerShip().GetSector() Is Nothing OrElse Me.GetScene().GetPlayerShip().HasPath() OrElse _wave = 10) Then
                ' Each wave watches for its lesson's action (task, heal, more than four shields,
                ' gates) and then swaps in the follow-up hints; these checks run on every update
                ' while the condition holds.
                If Me.GetScene().HasEntity(_wave.ToString()) Then
                    Select Case _wave
                        Case 3, 4
                            If Me.GetScene().GetPlayerShip().HasAssignedTask() Then
                                SpawnData.Catalog.ClearUnitCommands()
                                If HighScoreManager._gameOptions.tutorials Then SpawnData.Catalog.QueueUnitCommand(SpawnData.SpawnKind05, AbilityController.AbilityKind.destroy)
                            End If
                        Case 5, 6
                            If Me.GetScene().GetPlayerShip().HasAssignedHeal() Then
                                SpawnData.Catalog.ClearUnitCommands()

                                If HighScoreManager._gameOptions.tutorials Then
                                    Me.SuggestUnit(SpawnData.SpawnKind15)
                                    SpawnData.Catalog.QueueUnitCommand(SpawnData.SpawnKind05, AbilityController.AbilityKind.destroy)
                                End If
                            End If
                        Case 7, 8
                            If Me.GetScene().GetPlayerShip().GetShields() > 4 Then
                                SpawnData.Catalog.ClearUnitCommands()

                                If HighScoreManager._gameOptions.tutorials Then
                                    Me.SuggestUnit(SpawnData.SpawnKind07)
                                    SpawnData.Catalog.QueueUnitCommand(SpawnData.SpawnKind05, AbilityController.AbilityKind.destroy)
                                End If
                            End If
                        Case 9, 10
                            If Me.GetScene().GetPlayerShip().HasAssignedGates() Then
                                SpawnData.Catalog.ClearUnitCommands()

                                If HighScoreManager._gameOptions.tutorials Then
                                    Me.SuggestUnit(SpawnData.SpawnKind13)
                                    SpawnData.Catalog.QueueUnitCommand(SpawnData.SpawnKind05, AbilityController.AbilityKind.destroy)
                                End If
                            End If
                            ' Wave 10 is done once the player's sector has no SpawnKind05 and no
                            ' SpawnKind13 left; gate effects are applied if the player had none.
                            If _wave = 10 AndAlso Me.GetScene().GetPlayerShip().GetSector() IsNot Nothing AndAlso Me.GetScene().GetPlayerShip().GetSector()._occupants.GetOfKind(SpawnData.SpawnKind05).Count = 0 AndAlso Me.GetScene().GetPlayerShip().GetSector()._occupants.GetOfKind(SpawnData.SpawnKind13).Count = 0 Then
                                If Me.GetScene().GetPlayerShip().HasAssignedGates() = False Then Me.GetScene().GetPlayerShip().ApplyItemEffects(SpawnData.SpawnKind13)
                                SpawnData.Catalog.ClearUnitCommands()
                                If HighScoreManager._gameOptions.tutorials Then SpawnData.Catalog.QueueAbility(AbilityController.HintId.LastRival)
                            End If
                    End Select

                    ' Advancing: reaching system wave + 1 destroys system wave and adds system
                    ' wave + 3, e.g. wave 2 reaching "3" removes "2" and adds "5" tethered to "4".
                    If Me.GetScene().IsAtStep((_wave + 1).ToString()) Then
                        If Me.GetScene().HasEntity(_wave.ToString()) Then
                            Me.GetScene().GetEntity(_wave.ToString()).Destroy()
                        End If

                        Me.GetScene().AddLinkedSystem(_wave + 3)
                        Me.GetScene().SetState(New TutorialStep(_wave + 1))
                    End If

                    MyBase.OnUpdate()
                Else
                    ' The current system is gone; on wave 10 the nest-lost hint is queued before
                    ' ending.
                    If _wave = 10 Then SpawnData.Catalog.QueueAbility(AbilityController.HintId.NestLost)
                    Me.GetScene().SetState(New DefenseCheckStep())
                End If
            Else
                Me.GetScene().SetState(New DefenseCheckStep())
            End If
        End Sub
    End Class

    ''' <summary>
    ''' Final step: makes sure the host side has SpawnKind14 seeker units of ranks 9, 10 and 11.
    ''' </summary>
    Private NotInheritable Class DefenseCheckStep
        Inherits StepBase
        Friend Overrides Sub OnEnter()
            SpawnData.Catalog.ClearUnitCommands()
            Dim units As System.Collections.Generic.IList(Of SpaceObject) = Me.GetScene().GetWorld().Entities.GetOfKind(SpawnData.SpawnKind14)
            Dim rank As Integer
            ' After a loop that finds nothing, index equals units.Count, so the test below creates
            ' the missing rank; with an empty list every rank is created.
            For rank = 9 To 11
                Dim index As Integer
                For index = 0 To units.Count - 1
                    If units(index).GetCurrentRegion() Is Me.GetScene().GetWorld().HostSpawn AndAlso CType(units(index), SeekerUnit).GetRank() = rank Then Exit For
                Next

                ' Missing ranks are created at the origin with 1000 health; the list was read
                ' before any creation, which works because each rank is searched separately.
                If index >= units.Count Then SeekerUnit.Create(Me.GetScene().GetWorld(), Microsoft.Xna.Framework.Vector3.Zero, Me.GetScene().GetWorld().HostSpawn, 1000, rank)
            Next

            MyBase.OnEnter()
        End Sub
    End Class
End Class
