' Joins two star systems with a wandering path of waypoints spaced two Radius apart, with an
' Anchor at each end that registers itself with its site. Update runs a grow or shrink animation:
' SetActive sets _scale to 50, and each update lowers it by 0.1 until it reaches 1, which moves
' the state from Activating to Active or from Deactivating to Inactive. While the tether is active
' it hands itself to the map's Couriers collection at intervals. Couriers travel along Waypoints
' in the direction that GetDirection gives from the player's position. Remove unhooks path users,
' couriers and anchors from the map.
Imports Microsoft.Xna.Framework
Imports Microsoft.Xna.Framework.Graphics

Partial Friend NotInheritable Class Tether
    ''' <summary>
    ''' Ordered from anchor 0's position to anchor 1's position. Each neighbouring pair is a segment
    ''' used by DistanceToPath, couriers and waypoint rotations.
    ''' </summary>
    Friend Waypoints As List(Of Waypoint)
    ''' <summary>
    ''' Counts updates until the next courier. SetActive sets it to 0, so the first courier comes on
    ''' the next active update.
    ''' </summary>
    Private _spawnCountdown As Integer
    Private _state As TetherState
    ''' <summary>
    ''' Two elements: index 0 is the start of the path and index 1 is its end.
    ''' </summary>
    Private _anchors(1) As Anchor
    ''' <summary>
    ''' Half the spacing between waypoints, the tolerance for IsWithinRadius, and the scale of the
    ''' courier and anchor models.
    ''' </summary>
    Friend Radius As Single = 1024.0F
    ''' <summary>
    ''' Rests at 1. After SetActive it falls from 50 by 0.1 per update, so a transition lasts about
    ''' 490 updates.
    ''' </summary>
    Private _scale As Single = 1.0F
    Private _shade As Color = Color.Cyan
    ''' <summary>
    ''' Inactive comes first: a new tether starts there, so the constructor's SetActive(True)
    ''' begins an activation.
    ''' </summary>
    Private Enum TetherState
        Inactive
        Activating
        Active
        Deactivating
    End Enum

    Friend Sub New(ByVal first As StarSystem, ByVal second As StarSystem, ByVal shade As Color, ByVal tetherRadius As Single, ByVal wander As Single)
        ' Radius is set before the anchors are created because the two-argument Anchor constructor
        ' reads owner.Radius to place itself.
        Radius = tetherRadius
        _anchors(0) = New Anchor(Me, first)
        _anchors(1) = New Anchor(Me, second)
        _shade = shade
        BuildPath(wander)
        ' A new tether is Inactive, so this starts an activation at scale 50.
        SetActive(True)
    End Sub

    Friend Sub New(ByVal first As StarSystem, ByVal firstPosition As Vector3, ByVal second As StarSystem, ByVal secondPosition As Vector3, ByVal shade As Color, ByVal tetherRadius As Single, ByVal wander As Single)
        _anchors(0) = New Anchor(Me, first, firstPosition)
        _anchors(1) = New Anchor(Me, second, secondPosition)
        Radius = tetherRadius
        _shade = shade
        BuildPath(wander)
        SetActive(True)
    End Sub

    ''' <summary>
    ''' Returns the first anchor that is not the given one. If the given anchor belongs to neither
    ''' end, this is anchor 0.
    ''' </summary>
    Friend Function OtherAnchor(ByVal current As Anchor) As Anchor
        For i As Integer = 0 To _anchors.Length - 1
            If _anchors(i) IsNot current Then
                Return _anchors(i)
            End If
        Next
        Return Nothing
    End Function

    Friend Function GetMap() As World
        Return _anchors(0).GetMap()
    End Function

    Friend Function Anchors() As Anchor()
        Return _anchors
    End Function

    Friend Sub Update()
        ' A scale above 1 shrinks toward 1, and reaching 1 ends the current transition.
        If _scale > 1.0F Then
            _scale -= 0.1F
            If _scale <= 1.0F Then
                _scale = 1.0F
                Select Case _state
                    Case TetherState.Activating
                        _state = TetherState.Active
                    Case TetherState.Deactivating
                        _state = TetherState.Inactive
                End Select
            End If
        ElseIf _scale < 1.0F Then
            ' A scale below 1 is pushed to 1.01, so the next update drops it to 0.91, snaps it to
            ' 1 and completes the state change.
            _scale = 1.01F
        End If

        If IsActive() Then
            ' Couriers are only spawned while Active or Activating, and the countdown does not
            ' move in the other states.
            If _spawnCountdown <= 0 Then
                GetMap().Couriers.Add(Me)
                ' The interval is 175 / scale, truncated. At scale 1 this gives one courier per
                ' 175 updates. Right after SetActive, at scale 50, Fix(3.5) = 3, so couriers come
                ' quickly while the tether grows in.
                _spawnCountdown = CInt(Fix(175.0F * (1.0F / _scale)))
            End If
            _spawnCountdown -= 1
        End If

        ' Anchors keep pulsing and spinning in every state.
        For i As Integer = 0 To _anchors.Length - 1
            _anchors(i).Animate()
        Next
    End Sub

    ''' <summary>
    ''' Returns 1 for travel from anchor 0 to anchor 1 and -1 for the reverse. With no player, or
    ''' with a player in neither anchor's sector, it returns 1. A player on a path gets 1 only when
    ''' its route is anchor 0.
    ''' </summary>
    Friend Function GetDirection() As SByte
        If GetMap().GetPlayer() Is Nothing Then
            Return 1
        End If

        If GetMap().GetPlayer().GetPathDefinition() Is Nothing Then
            For i As Integer = 0 To _anchors.Length - 1
                If _anchors(i).GetSite() Is GetMap().GetPlayer().GetSector() Then
                    If i = 0 Then
                        Return 1
                    End If
                    Return -1
                End If
            Next
        Else
            If GetMap().GetPlayer().GetPathRoute() Is _anchors(0) Then
                Return 1
            End If
            Return -1
        End If
        Return 1
    End Function

    ''' <summary>
    ''' Each pass of the outer loop rebuilds the whole path and widens wander by 0.1 first, so the
    ''' first pass already uses the caller's value plus 0.1.
    ''' </summary>
    Private Sub BuildPath(ByVal wander As Single)
        Do
            wander += 0.1F
            Waypoints = New List(Of Waypoint)
            Waypoints.Add(New Waypoint(Me, _anchors(0).GetPosition()))
            Dim heading As Vector3 = VectorMath.Direction(_anchors(0).GetPosition(), _anchors(1).GetPosition())
            Dim remaining As Single
            Dim attempt As Integer
            Dim pull As Single
            Dim candidate As Vector3
            Dim other As Integer

            Do
                ' Points are added until the newest one is within two Radius of the far anchor.
                remaining = Vector3.Distance(Waypoints.Item(Waypoints.Count - 1).Position, _anchors(1).GetPosition())
                If remaining <= Radius * 2.0F Then
                    Exit Do
                End If

                For attempt = 0 To 255
                    ' Yaw and pitch are each random in [0, wander), both never negative. The lerp
                    ' below pulls the heading back toward the far anchor.
                    heading = Vector3.TransformNormal(heading, Matrix.CreateFromYawPitchRoll(CSng(GetMap().Random.NextDouble()) * wander, CSng(GetMap().Random.NextDouble()) * wander, 0.0F))

                    'steer back towards the far anchor, harder as it gets close
                    pull = 0.5F
                    ' Pull is 0.5 beyond ten Radius from the far anchor. Inside that range it is
                    ' 0.5 + 0.5 * (1 - remaining / (10 * Radius)). With Radius 1024, 7680 left
                    ' gives 0.625 and 3072 left gives 0.85.
                    If remaining < Radius * 2.0F * 5.0F Then
                        pull += 0.5F * (1.0F - remaining / (Radius * 2.0F * 5.0F))
                    End If
                    heading = Vector3.Normalize(Vector3.Lerp(heading, VectorMath.Direction(Waypoints.Item(Waypoints.Count - 1).Position, _anchors(1).GetPosition()), pull))

                    ' Each step is exactly two Radius long, for example 2048 with Radius 1024.
                    candidate = Waypoints.Item(Waypoints.Count - 1).Position + heading * Radius * 2.0F
                    ' The second waypoint has no earlier segment to clear, so it is accepted at
                    ' once.
                    If Waypoints.Count = 1 Then
                        Waypoints.Add(New Waypoint(Me, candidate))
                        Exit For
                    End If

                    'the new point must keep clear of all earlier segments
                    For other = 0 To Waypoints.Count - 3
                        ' The range stops at Count - 3, which skips the newest segment; that
                        ' segment ends where the candidate starts.
                        If Vector3.Distance(ClosestPointOnSegment(Waypoints.Item(other).Position, Waypoints.Item(other + 1).Position, candidate), candidate) < Radius * 2.0F Then
                            Exit For
                        End If
                    Next
                    ' When the loop finishes without Exit For, VB leaves other at Count - 2, which
                    ' means no earlier segment was closer than two Radius.
                    If other >= Waypoints.Count - 2 Then
                        Waypoints.Add(New Waypoint(Me, candidate))
                        Exit For
                    End If
                Next
            Loop While attempt <= 256

            If attempt > 256 Then
                Continue Do
            End If

            ' The far anchor's position is appended as the last waypoint.
            Waypoints.Add(New Waypoint(Me, _anchors(1).GetPosition()))
            ' The angle between the final segment and the one before it.
            Dim bend As Single = VectorMath.AngleBetween(Vector3.Normalize(Waypoints.Item(Waypoints.Count - 1).Position - Waypoints.Item(Waypoints.Count - 2).Position), _
                                                         Vector3.Normalize(Waypoints.Item(Waypoints.Count - 2).Position - Waypoints.Item(Waypoints.Count - 3).Position))
            ' A bend of 1.25 or less is accepted. A sharper final bend rebuilds the path with a
            ' larger wander.
            If Not (bend > 1.25F) Then
                Exit Do
            End If
        Loop
    End Sub

    ''' <summary>
    ''' Projects the point onto the segment's axis and clamps it to the segment. For the segment
    ''' (0,0,0)-(10,0,0) and the point (15,3,0), along is 15, which is clamped to 10 and gives
    ''' (10,0,0).
    ''' </summary>
    Private Function ClosestPointOnSegment(ByVal segmentStart As Vector3, ByVal segmentEnd As Vector3, ByVal point As Vector3) As Vector3
        Dim axis As Vector3 = Vector3.Normalize(segmentEnd - segmentStart)
        Dim along As Single = Vector3.Dot(point, axis) - Vector3.Dot(segmentStart, axis)
        If along < 0.0F Then
            along = 0.0F
        End If
        Dim length As Single = Vector3.Distance(segmentStart, segmentEnd)
        If along > length Then
            along = length
        End If
        Return segmentStart + axis * along
    End Function

    Friend Function IsWithinRadius(ByVal point As Vector3) As Boolean
        Return DistanceToPath(point) <= Radius
    End Function

    ''' <summary>
    ''' Compares squared distances and takes one square root at the end. With fewer than two
    ''' waypoints it returns the root of Single.MaxValue.
    ''' </summary>
    Friend Function DistanceToPath(ByVal point As Vector3) As Single
        Dim nearest As Single = Single.MaxValue
        For i As Integer = 0 To Waypoints.Count - 2
            Dim distanceSq As Single = Vector3.DistanceSquared(ClosestPointOnSegment(Waypoints.Item(i).Position, Waypoints.Item(i + 1).Position, point), point)
            If distanceSq < nearest Then
                nearest = distanceSq
            End If
        Next
        Return CSng(Math.Sqrt(nearest))
    End Function

    ''' <summary>
    ''' Activating counts as active so that couriers spawn during the grow-in. Deactivating does not
    ''' count.
    ''' </summary>
    Friend Function IsActive() As Boolean
        Return _state = TetherState.Active OrElse _state = TetherState.Activating
    End Function

    ''' <summary>
    ''' A call that matches the current activity does nothing. Otherwise it picks the transition
    ''' state and restarts the scale animation. For example, False while Activating gives
    ''' Deactivating, and True while Deactivating gives Activating.
    ''' </summary>
    Friend Sub SetActive(ByVal value As Boolean)
        If IsActive() = value Then
            Return
        End If

        If IsActive() AndAlso Not value Then
            _state = TetherState.Deactivating
        ElseIf Not IsActive() Then
            If value Then
                _state = TetherState.Activating
            End If
        End If
        _scale = 50.0F
        _spawnCountdown = 0
    End Sub

    Friend Function GetScale() As Single
        Return _scale
    End Function

    Friend Function GetShade() As Color
        Return _shade
    End Function

    ''' <summary>
    ''' Outside Active, the result is (scale - 1) / 50, inverted while activating. At scale 25.5
    ''' this is 0.49, or 0.51 when activating. At scale 50 the most it reaches is 0.98.
    ''' </summary>
    Friend Function GetProgress() As Single
        If _state = TetherState.Active Then
            Return 1.0F
        End If
        Dim elapsed As Single = Math.Abs(_scale) - 1.0F
        Dim progress As Single = elapsed / 50.0F
        If _state = TetherState.Activating Then
            progress = 1.0F - progress
        End If
        Return progress
    End Function

    Friend Sub Remove()
        ' Objects whose path is this tether leave it before the tether goes away.
        For Each obj As SpaceObject In GetMap().Entities.GetAll()
            If obj.GetPathDefinition() Is Me Then
                obj.LeavePath()
            End If
        Next

        ' Walks backwards so that RemoveAt does not shift the entries still to be checked.
        For i As Integer = GetMap().Couriers.GetCount() - 1 To 0 Step -1
            If GetMap().Couriers.GetAt(i).GetTether() Is Me Then
                GetMap().Couriers.RemoveAt(i)
            End If
        Next

        For Each endpoint As Anchor In _anchors
            endpoint.GetSite()._components.RemoveAllMatching(endpoint, 1)
        Next
    End Sub

    ''' <summary>
    ''' A moving marker that travels waypoint to waypoint along a tether and removes itself from the
    ''' map's Couriers when it runs off either end.
    ''' </summary>
    Friend NotInheritable Class Courier
        Friend Shared CourierRenderer As InstancedModel2
        Private _tether As Tether
        Private _targetIndex As Integer
        Private _position As Vector3
        Private _direction As Vector3
        Private _transform As Matrix
        Private _speed As Single
        Private _spin As Single

        Public Sub New()
        End Sub

        Friend Sub Start(ByVal creator As Tether)
            _tether = creator

            ' A positive direction starts at the first waypoint and aims at the second. Otherwise
            ' it starts at the last waypoint and aims at the one before it.
            If _tether.GetDirection() > 0 Then
                _targetIndex = 1
                _position = _tether.Waypoints.Item(0).Position
            Else
                _targetIndex = _tether.Waypoints.Count - 2
                _position = _tether.Waypoints.Item(_tether.Waypoints.Count - 1).Position
            End If
            _direction = VectorMath.Direction(_position, _tether.Waypoints.Item(_targetIndex).Position)


            _speed = 45
            UpdateTransform()
        End Sub

        Friend Function GetTether() As Tether
            Return _tether
        End Function

        ''' <summary>
        ''' Moves one step and returns False once the courier has finished. GetDirection is read
        ''' again on every step.
        ''' </summary>
        Friend Function Advance() As Boolean

            _spin -= 0.07F

            Dim toTarget As Vector3 = VectorMath.Direction(_position, _tether.Waypoints.Item(_targetIndex).Position)

            'turn towards the next waypoint gradually
            Dim remainingSq As Single = Vector3.DistanceSquared(_position, _tether.Waypoints.Item(_targetIndex).Position)
            Dim progress As Single 'share of the current segment already travelled
            Dim segmentSq As Single

            ' The previous waypoint is targetIndex minus the direction. When that index falls
            ' outside the list, the turn is taken at full strength.
            If (_targetIndex - _tether.GetDirection()) >= 0 AndAlso (_targetIndex - _tether.GetDirection()) < _tether.Waypoints.Count Then
                segmentSq = Vector3.DistanceSquared(_tether.Waypoints.Item(_targetIndex - _tether.GetDirection()).Position, _
                                                 _tether.Waypoints.Item(_targetIndex).Position)
                ' This is a ratio of squared lengths. Halfway along a segment, remainingSq is
                ' segmentSq / 4, so progress is 0.75.
                progress = 1.0F - remainingSq / segmentSq

            Else
                segmentSq = remainingSq
                progress = 1
            End If

            ' The clamp turns the heading at least halfway toward the target on each step.
            _direction = Vector3.Lerp(_direction, toTarget, MathHelper.Clamp(progress, 0.5F, 1.0F))

            'when this step would pass the waypoint, stop on it and aim at the next one;
            'running off either end of the path finishes the courier
            Dim stepLength As Single = _speed * _tether.GetScale()
            ' The step scales with the tether's scale, so at scale 50 it is 2250 units. An
            ' overshoot is cut to land exactly on the waypoint.
            If stepLength * stepLength > remainingSq Then
                _direction = toTarget
                stepLength = CSng(Math.Sqrt(remainingSq))

                ' The next target follows the current direction, and running past either end
                ' finishes the courier.
                _targetIndex += _tether.GetDirection()

                If _targetIndex >= _tether.Waypoints.Count Then
                    Finish()
                    Return False
                ElseIf _targetIndex < 0 Then
                    Finish()
                    Return False
                End If
            End If

            _position += _direction * stepLength
            UpdateTransform()
            Return True
        End Function

        Friend Function GetTransform() As Matrix
            Return _transform
        End Function

        Friend Function GetPosition() As Vector3
            Return _position
        End Function

        ''' <summary>
        ''' Spins about Z, scales to Radius, turns along the direction of travel, then moves to the
        ''' position.
        ''' </summary>
        Private Sub UpdateTransform()
            _transform = Matrix.CreateRotationZ(_spin) * _
                  Matrix.CreateScale(_tether.Radius) * _
                  DirectionMath.CreateRotation(_direction) * _
                  Matrix.CreateTranslation(_position)
        End Sub

        Friend Sub Finish()
            _tether.GetMap().Couriers.Remove(Me)
        End Sub

        Friend Function GetTint() As Color
            ' The colour blends along the path. With 10 waypoints and a target of 5, the blend is
            ' halfway between the two anchors' beam colours.
            Dim fraction As Single = CSng(_targetIndex) / CSng(GetTether().Waypoints.Count)

            Return New Color(Vector3.Lerp(GetTether()._anchors(0).GetBeamColor(), GetTether()._anchors(1).GetBeamColor(), fraction))

        End Function

        Friend Sub Draw(ByVal culler As FrustumCuller)
            culler.QueuePoint(GetPosition(), CourierRenderer.InstancingEffect, GetTransform(), GetTint(), False, True)

        End Sub
    End Class

    Friend NotInheritable Class Waypoint
        Private _tether As Tether
        Friend Position As Vector3
        Private _rotation As Matrix = Matrix.Identity

        Friend Sub New(ByVal owner As Tether, ByVal therealpos As Vector3)
            _tether = owner
            Position = therealpos
        End Sub

        ''' <summary>
        ''' Computed on first use and cached, with Identity meaning not yet computed. The first and
        ''' middle waypoints face their next point, and the last faces away from its previous one. A
        ''' waypoint missing from its tether's list throws.
        ''' </summary>
        Friend Function GetRotation() As Matrix
            If _rotation = Matrix.Identity Then
                Dim findex As Integer = -1

                For i = 0 To _tether.Waypoints.Count - 1
                    If _tether.Waypoints.Item(i) Is Me Then findex = i : Exit For
                Next
                If findex = -1 Then Throw New Exception(StringResolver.Lookup(1016160489))

                If findex = 0 Then
                    Dim newvector As Vector3 = VectorMath.Direction(Me.Position, _tether.Waypoints.Item(findex + 1).Position)

                    _rotation = DirectionMath.CreateRotation(newvector)
                ElseIf findex = _tether.Waypoints.Count - 1 Then
                    Dim newvector As Vector3 = VectorMath.Direction(_tether.Waypoints.Item(findex - 1).Position, Me.Position)

                    _rotation = DirectionMath.CreateRotation(newvector)
                Else
                    Dim newvector As Vector3 = VectorMath.Direction(Me.Position, _tether.Waypoints.Item(findex + 1).Position)

                    _rotation = DirectionMath.CreateRotation(newvector)

                End If
            End If
            Return _rotation
        End Function
    End Class

    ''' <summary>
    ''' The marker at one end of a tether. Its constructor checks that its position lies inside its
    ''' site's node shape and adds it to the site's _components, which Remove later undoes.
    ''' </summary>
    Friend NotInheritable Class Anchor
        Friend Shared AnchorRenderer As InstancedModel2
        Private _tether As Tether
        Private _site As StarSystem
        Private _position As Vector3
        Private _bounds As BoundsTransform
        Private _spin As Single
        Private _pulse As Single = 1.0F
        Private _pulseStep As Single = 0.016F

        Friend Sub New(ByVal owner As Tether, ByVal site As StarSystem, ByVal location As Vector3)

            _tether = owner
            _site = site
            If Not _site.GetNode().GetShape().ContainsPoint(location, Matrix.Identity) Then
                Throw New Exception(StringResolver.Lookup(1016161062))
            End If
            _position = location

            ' The bounds come from the renderer, so AnchorRenderer must be set before any anchor
            ' is made.
            _bounds = BoundsTransform.CreateFromBox(AnchorRenderer.GetBounds())

            _site._components.Add(Me)
        End Sub

        Friend Sub New(ByVal owner As Tether, ByVal site As StarSystem)
            ' Places the anchor at a random spot within three Radius, using the Radius already set
            ' on the owner.
            Me.New(owner, site, site.GetRandomPositionWithin(owner.Radius * 3.0F))
        End Sub

        Friend Function GetMap() As World
            Return _site.GetOwner()
        End Function

        Friend Function GetModel() As BoundsTransform
            ' The transform is refreshed on every call, so the bounds follow the pulse and spin.
            _bounds.SetTransform(Me.BuildTransform())
            Return _bounds
        End Function

        Friend Function BuildTransform() As Matrix
            ' The scale is Radius times pulse: with Radius 1024 and pulse 1.2 it is 1228.8.
            Dim retrans As Matrix = Matrix.CreateScale(Me._tether.Radius)

            retrans *= Matrix.CreateScale(_pulse)

            ' Anchor 0's position is copied into waypoint 0, so this test picks anchor 0. That end
            ' spins the opposite way and takes the first waypoint's rotation; the other end takes
            ' the last waypoint's.
            If Me._position = _tether.Waypoints.Item(0).Position Then
                Return retrans * Matrix.CreateRotationZ(-1 * _spin) * Me._tether.Waypoints.Item(0).GetRotation() * Matrix.CreateTranslation(_position)
            Else
                Return retrans * Matrix.CreateRotationZ(_spin) * Me._tether.Waypoints.Item(Me._tether.Waypoints.Count - 1).GetRotation() * Matrix.CreateTranslation(_position)
            End If
        End Function

        Friend Function GetTether() As Tether
            Return _tether
        End Function

        Friend Function GetPosition() As Vector3
            Return Me._position
        End Function

        Friend Function GetSite() As StarSystem
            Return _site
        End Function

        Friend Function GetOtherAnchor() As Anchor
            Return Me._tether.OtherAnchor(Me)
        End Function

        Friend Sub Animate()
            'pulse the size back and forth between 1 and 1.5
            If Me._pulse > 1.5 OrElse Me._pulse < 1 Then
                ' The step flips only after pulse leaves [1, 1.5], so it overshoots by up to one
                ' step and peaks at about 1.51.
                Me._pulseStep *= -1
            End If
            Me._pulse += Me._pulseStep

            ' The spin grows by 0.07 per update, and BuildTransform negates it for anchor 0.
            _spin += 0.07F
        End Sub

        Friend Function GetBeamColor() As Vector3
            ' leftIndex ends up as this anchor's own index and rightIndex as the other's.
            Dim leftIndex As Integer = 0
            Dim rightIndex As Integer = 1

            If Me.GetTether()._anchors(1) Is Me Then
                leftIndex = 1
                rightIndex = 0
            End If


            'the end at the lower level shows green, the other red
            If Me.GetTether()._anchors(leftIndex).GetSite().GetLevel() < Me.GetTether()._anchors(rightIndex).GetSite().GetLevel() Then
                ' Equal levels make both ends red.
                Return New Vector3(0, 1, 0)
            Else
                Return New Vector3(1, 0, 0)
            End If
        End Function

        Friend Function GetPulseColor() As Vector3
            ' Maps pulse 1 to 1.5 onto 0 to 1. For example, pulse 1.125 gives a phase of 0.25,
            ' which is halfway through the fade-in.
            Dim phase As Single = _
                (Me._pulse - 1.0F) / 0.5F

            'first half fades in from black, second half fades out to white
            If phase < 0.5F Then
                Return Vector3.SmoothStep(Vector3.Zero, Me.GetBeamColor(), phase / 0.5F)
            Else
                Return Vector3.SmoothStep(Me.GetBeamColor(), Vector3.One, (phase - 0.5F) / 0.5F)
            End If
        End Function

        Friend Sub Draw(ByVal culler As FrustumCuller)

            culler.QueuePoint(Me.GetPosition(), AnchorRenderer.InstancingEffect, Me.BuildTransform(), New Color(Me.GetPulseColor()), False, False)

        End Sub
    End Class


End Class
