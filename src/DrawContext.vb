Imports Coniclysm.HighScores
Imports Microsoft.Xna.Framework
Imports Microsoft.Xna.Framework.Input

''' <summary>
''' One player's context: that player's input (the keyboard and mouse, and the game pad of the same
''' index), the player's view settings and the camera of the view, the player's menu, and the
''' player's controls in play. Menu input is edge-triggered: one step, confirm or back per press.
''' </summary>
Friend NotInheritable Class DrawContext
    Private Const NearPlane As Single = 10.0F
    Private Const FarPlane As Single = 4000000.0F
    ''' <summary>
    ''' With no ship, the camera looks at the centre of the World from this far out on the Z axis.
    ''' </summary>
    Private Const OverviewDistance As Single = 100000.0F
    ''' <summary>
    ''' Radians per pixel of mouse movement per point of the sensitivity option (default 5, so 5
    ''' pixels turn 0.01 radians).
    ''' </summary>
    Private Const MouseTurnScale As Single = 0.0004F
    ''' <summary>
    ''' Radians per update while an arrow key is held; 40 updates a second make 1.2 radians a second.
    ''' </summary>
    Private Const KeyTurnRate As Single = 0.03F
    ''' <summary>
    ''' Updates between shots while fire is held.
    ''' </summary>
    Private Const FireInterval As Integer = 10

    Private _screen As GameHost
    Private _index As Integer
    Private _sceneController As SceneController
    Private _camera As FreeCamera
    Private _target As SpaceObject
    Private _entry As New CEntryData()
    Private _fireCooldown As Integer

    Friend Sub New(ByVal screen As GameHost, ByVal index As Integer)
        _screen = screen
        _index = index
        _camera = New FreeCamera(screen.GetGame(), NearPlane, FarPlane)
        ' Built last: its pages read the screen's fonts and this context.
        _sceneController = New SceneController(screen, Me)
    End Sub

    Friend Function GetScreen() As GameHost
        Return _screen
    End Function

    ''' <summary>
    ''' Each context draws one view, so the view is the context itself; GetIndex numbers it.
    ''' </summary>
    Friend Function GetView() As DrawContext
        Return Me
    End Function

    Friend Function GetIndex() As Integer
        Return _index
    End Function

    Friend Function GetSceneController() As SceneController
        Return _sceneController
    End Function

    ''' <summary>
    ''' The player's ship, or Nothing outside a game. Each call that finds a ship keeps its record, so
    ''' GetEntry still has it after the ship is gone.
    ''' </summary>
    Friend Function GetShip() As PlayerShip
        Dim ship As PlayerShip = _screen.Map.GetPlayer()
        If ship IsNot Nothing Then _entry = ship.Record
        Return ship
    End Function

    ''' <summary>
    ''' The record of the current or last ship; an empty record before the first game.
    ''' </summary>
    Friend Function GetEntry() As CEntryData
        GetShip()
        Return _entry
    End Function

    Friend Function GetFieldOfView() As Single
        Return HighScoreManager._gameOptions.fieldOfView
    End Function

    Friend Sub SetFieldOfView(ByVal value As Single)
        HighScoreManager._gameOptions.fieldOfView = value
    End Sub

    Friend Function GetAutosave() As Boolean
        Return HighScoreManager._gameOptions.autosave
    End Function

    Friend Sub SetAutosave(ByVal value As Boolean)
        HighScoreManager._gameOptions.autosave = value
    End Sub

    Friend Sub SetTarget(ByVal target As MarkerEntity)
        _target = target
    End Sub

    ''' <summary>
    ''' Before a new game: the chosen target, the shot cooldown and the hints of the last game go.
    ''' </summary>
    Friend Sub Reset()
        _target = Nothing
        _fireCooldown = 0
        SpawnData.Catalog.ResetAbilities()
        SpawnData.Catalog.ClearPointCommands()
    End Sub

#Region "Input"

    Private Function GetKeyboard() As KeyboardTracker
        Return _screen.GetGame().GetInput().GetKeyboard()
    End Function

    Private Function GetGamePad() As GamePadTracker
        Return _screen.GetGame().GetInput().GetGamePad(CType(_index, PlayerIndex))
    End Function

    ''' <summary>
    ''' True only on the update in which the key went down.
    ''' </summary>
    Friend Function IsKeyPressed(ByVal key As Keys) As Boolean
        Return GetKeyboard().WasKeyPressed(key)
    End Function

    ''' <summary>
    ''' -1 on the update Up (or the pad's up) is pressed, 1 for Down, else 0.
    ''' </summary>
    Friend Function GetVerticalInput() As Single
        If IsKeyPressed(Keys.Up) OrElse GetGamePad().WasUpPressed() Then Return -1.0F
        If IsKeyPressed(Keys.Down) OrElse GetGamePad().WasDownPressed() Then Return 1.0F
        Return 0.0F
    End Function

    ''' <summary>
    ''' -1 on the update Left (or the pad's left) is pressed, 1 for Right, else 0.
    ''' </summary>
    Friend Function GetHorizontalInput() As Single
        If IsKeyPressed(Keys.Left) OrElse GetGamePad().WasLeftPressed() Then Return -1.0F
        If IsKeyPressed(Keys.Right) OrElse GetGamePad().WasRightPressed() Then Return 1.0F
        Return 0.0F
    End Function

    ''' <summary>
    ''' Enter or the pad's A. With held set, whether it is down now; otherwise whether it went down
    ''' on this update.
    ''' </summary>
    Friend Function IsPrimaryPressed(ByVal held As Boolean) As Boolean
        If held Then Return GetKeyboard()._currentState.IsKeyDown(Keys.Enter) OrElse GetGamePad()._current.IsButtonDown(Buttons.A)
        Return IsKeyPressed(Keys.Enter) OrElse GetGamePad().WasPressed(Buttons.A)
    End Function

    ''' <summary>
    ''' Escape, or the pad's B or Back, on the update it went down. Backspace is not back: the name
    ''' page uses it to delete.
    ''' </summary>
    Friend Function IsBackPressed() As Boolean
        Return IsKeyPressed(Keys.Escape) OrElse GetGamePad().WasPressed(Buttons.B) OrElse GetGamePad().WasPressed(Buttons.Back)
    End Function

    ''' <summary>
    ''' 1 while only the first key is down, -1 while only the second is, else 0.
    ''' </summary>
    Private Shared Function AxisValue(ByVal keyboard As KeyboardState, ByVal positive As Keys, ByVal negative As Keys) As Single
        Dim value As Single = 0.0F
        If keyboard.IsKeyDown(positive) Then value += 1.0F
        If keyboard.IsKeyDown(negative) Then value -= 1.0F
        Return value
    End Function

#End Region
#Region "Controls"

    ''' <summary>
    ''' The player's controls in play, once per update before the World advances. W/S thrust, A/D
    ''' strafe, the mouse or the arrow keys steer, Space or the left button fires, T targets, E
    ''' latches on or drops, R warps to the target, Q leaves a tether, holding Enter dismisses a
    ''' hint. A ship on a tether moves along it by itself and answers only Q.
    ''' </summary>
    Friend Sub UpdateControls()
        SpawnData.Catalog.ResolveCast(IsPrimaryPressed(True))
        Dim ship As PlayerShip = GetShip()
        If ship Is Nothing OrElse Not ship.IsAlive() Then Return

        If ship.HasPath() Then
            If IsKeyPressed(Keys.Q) Then ship.LeavePath()
            Return
        End If

        Dim keyboard As KeyboardState = GetKeyboard()._currentState
        Dim pointer As MouseHub = _screen.GetGame().GetInput().Mouse
        ship.SetThrustForward(AxisValue(keyboard, Keys.W, Keys.S))
        ' Positive strafe thrust moves the ship along its negative right vector, to the left.
        ship.SetThrustStrafe(AxisValue(keyboard, Keys.A, Keys.D))
        Steer(ship, keyboard, pointer)

        If _fireCooldown > 0 Then _fireCooldown -= 1
        If keyboard.IsKeyDown(Keys.Space) OrElse pointer.LeftIsPressed() Then Fire(ship)

        If _target IsNot Nothing AndAlso Not _target.IsAlive() Then _target = Nothing
        If IsKeyPressed(Keys.T) Then _target = FindTarget(ship)
        If IsKeyPressed(Keys.E) Then LatchOrDrop(ship)
        ' Only a far target gets a warp; CanWarpToTarget refuses near ones.
        If IsKeyPressed(Keys.R) AndAlso _target IsNot Nothing Then ship.CanWarpToTarget(_target)
    End Sub

    ''' <summary>
    ''' Turns the ship about its own axes by the mouse's movement from the centre of the window, then
    ''' puts the pointer back there (the menu centres it on closing), and by the arrow keys. Moving
    ''' the mouse up or pressing Up raises the nose unless the invert option is set.
    ''' </summary>
    Private Sub Steer(ByVal ship As PlayerShip, ByVal keyboard As KeyboardState, ByVal pointer As MouseHub)
        Dim window As Rectangle = _screen.GetGame().Window.ClientBounds
        Dim center As New Point(window.Width \ 2, window.Height \ 2)
        Dim pointerAt As Point = pointer.GetPosition()
        Dim perPixel As Single = HighScoreManager._gameOptions.sensitivity * MouseTurnScale

        Dim yaw As Single = (center.X - pointerAt.X) * perPixel + AxisValue(keyboard, Keys.Left, Keys.Right) * KeyTurnRate
        Dim pitch As Single = (center.Y - pointerAt.Y) * perPixel + AxisValue(keyboard, Keys.Up, Keys.Down) * KeyTurnRate
        If HighScoreManager._gameOptions.invertY Then pitch = -pitch
        Mouse.SetPosition(center.X, center.Y)

        If yaw = 0.0F AndAlso pitch = 0.0F Then Return
        Dim turned As Quaternion = Quaternion.Concatenate(Quaternion.CreateFromYawPitchRoll(yaw, pitch, 0.0F), ship.GetOrientation())
        turned.Normalize()
        ship.SetOrientation(turned)
    End Sub

    ''' <summary>
    ''' A shot costs the ship a shot's health, as the hostile ships' shots do, so it fires only while
    ''' its health is above that; one shot every FireInterval updates while fire is held.
    ''' </summary>
    Private Sub Fire(ByVal ship As PlayerShip)
        If _fireCooldown > 0 OrElse ship.GetHealth() <= SpawnData.SpawnKind11._maxHealth Then Return
        Dim speed As Single = ship.GetForwardSpeed() + 1024.0F
        Dim lifetime As Single = 12.0F
        ' Spawned ahead by the speed plus twice the bounding radius, clear of the ship.
        Projectile.Create(ship.GetWorld(), ship, ship.GetPosition() + ship.GetForwardVector() * (speed + ship.GetModelInstance().GetBounds().GetRadius() * 2.0F), ship.GetForwardVector(), speed, False, lifetime)
        ship.AdjustHealth(-SpawnData.SpawnKind11._maxHealth, StringResolver.Lookup(1016147408))
        ship.Record.AddShotsFired()
        _fireCooldown = FireInterval
    End Sub

    ''' <summary>
    ''' The living object closest to the ship's line of sight (the smallest angle off its forward
    ''' vector), leaving out shots and the ship itself; Nothing when there is none.
    ''' </summary>
    Private Function FindTarget(ByVal ship As PlayerShip) As SpaceObject
        Dim best As SpaceObject = Nothing
        Dim bestAngle As Single = Single.MaxValue
        For Each candidate As SpaceObject In _screen.Map.Entities.GetAll()
            If candidate Is ship OrElse Not candidate.IsAlive() OrElse candidate.GetDefinitionData() Is SpawnData.SpawnKind11 Then Continue For
            Dim angle As Single = VectorMath.AngleBetween(ship.GetForwardVector(), VectorMath.Direction(ship.GetPosition(), candidate.GetPosition()))
            If angle < bestAngle Then
                best = candidate
                bestAngle = angle
            End If
        Next
        Return best
    End Function

    ''' <summary>
    ''' Drops what the ship carries where the ship is; or else latches onto the target when it is in
    ''' reach, or onto the nearest object in reach. Reach is twice the distance a carried object
    ''' keeps behind its carrier.
    ''' </summary>
    Private Sub LatchOrDrop(ByVal ship As PlayerShip)
        If ship.GetTether() IsNot Nothing Then
            ship.Release(True)
            ship.Record.AddEntitiesDroppedOff()
            Return
        End If

        Dim cargo As SpaceObject = Nothing
        If _target IsNot Nothing AndAlso IsInReach(ship, _target) Then
            cargo = _target
        Else
            Dim nearest As Single = Single.MaxValue
            For Each candidate As SpaceObject In _screen.Map.Entities.GetAll()
                Dim distance As Single = Vector3.DistanceSquared(ship.GetPosition(), candidate.GetPosition())
                If distance < nearest AndAlso IsInReach(ship, candidate) Then
                    cargo = candidate
                    nearest = distance
                End If
            Next
        End If
        If cargo IsNot Nothing AndAlso ship.TryLatchOn(cargo) Then ship.Record.AddEntitiesPickedUp()
    End Sub

    Private Shared Function IsInReach(ByVal ship As PlayerShip, ByVal other As SpaceObject) As Boolean
        If other Is ship OrElse Not other.IsAlive() OrElse other.GetCarrier() IsNot Nothing OrElse other.GetDefinitionData() Is SpawnData.SpawnKind11 Then Return False
        Dim reach As Single = SpaceObject.GetFormationSpacing(other, ship) * 2.0F
        Return Vector3.DistanceSquared(ship.GetPosition(), other.GetPosition()) <= reach * reach
    End Function

#End Region
#Region "View"

    ''' <summary>
    ''' Places the camera of this player's view and returns it. On the target-view menu page it
    ''' circles that page's choice; in a game it follows behind and above the ship, farther back the
    ''' larger the field of view (1 to 10); with no ship it looks at the centre of the World.
    ''' </summary>
    Friend Function UpdateCamera() As FreeCamera
        Dim ship As PlayerShip = GetShip()
        If _sceneController.GetMode() = SceneController.Mode.StartScreen Then
            _camera.Position2 = _sceneController._startScreen.GetLeadPosition()
            _camera.LookAt(_sceneController._startScreen.FindTarget(), Vector3.Up)
        ElseIf ship IsNot Nothing Then
            Dim distance As Single = ship.GetModelInstance().GetBounds().GetWorldRadius() * (2.0F + GetFieldOfView())
            _camera.Position2 = ship.GetPosition() - ship.GetForwardVector() * distance + ship.GetUpVector() * (distance * 0.25F)
            _camera.LookAt(ship.GetPosition() + ship.GetForwardVector() * distance, ship.GetUpVector())
        Else
            _camera.Position2 = New Vector3(0.0F, 0.0F, OverviewDistance)
            _camera.LookAt(Vector3.Zero, Vector3.Up)
        End If
        Return _camera
    End Function

#End Region
End Class
