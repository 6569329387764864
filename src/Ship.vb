' A square frame moves through a StarSystem, spawns FadingObject children when it is built,
' bounces inside the system node's world box, and pools health between those children and whatever
' it touches. The constructor registers the ship as the system's _mapField and creates
' GetSliceCount children, so the world's level fixes their number and kinds. The health methods
' find children by scanning the system's occupants on each call. ShareHealth uses a per-ship
' CollisionTracker keyed on the owner's frame count to limit how often a target is healed or
' drained. The particle trail is created on the first Render.
Imports Microsoft.Xna.Framework
Imports Microsoft.Xna.Framework.Audio

Partial Friend NotInheritable Class Ship
    Friend Shared _primaryModel As InstancedModel2
    Friend Shared _secondaryModel As InstancedModel2
    Private _system As StarSystem
    Private _radius As Single
    Private _position As Vector3
    Private _direction As Vector3
    Private _speed As Single
    Private _bottomBounds As OrientedBox
    Private _topBounds As OrientedBox
    Private _leftBounds As OrientedBox
    Private _rightBounds As OrientedBox
    Private _fullBounds As OrientedBox
    Private _strength As Integer
    Private _spawnInfo As SpawnInfo
    Private _emitterConfig As EmitterConfig
    Private _trail As ParticleSwarm
    Private _audioEmitter As AudioEmitter
    Private _engineSound As SoundHandle
    Private _hits As New CollisionTracker()

    ''' <summary>
    ''' Half the thickness of each edge box; the boxes also overhang the frame's corners by this
    ''' amount.
    ''' </summary>
    Friend Shared ReadOnly HalfSize As Single = 256.0F

    Friend Sub New(ByVal aSystem As StarSystem, ByVal aiStrength As Integer, ByVal aPosition As Vector3, ByVal aRadius As Single, ByVal aDirection As Vector3, ByVal aSpeed As Single, ByVal aSpawnInfo As SpawnInfo)
        _spawnInfo = aSpawnInfo
        _system = aSystem
        _strength = aiStrength
        _audioEmitter = New AudioEmitter()
        ' Position is set before the engine cue starts, so the emitter already holds the ship's
        ' location when PlayCueAt uses it.
        SetPosition(aPosition)
        _engineSound = ExceptionReporter.Game.Audio.PlayCueAt(StringResolver.Lookup(1016161349), _audioEmitter, New AudioParameter() {})
        _radius = aRadius
        _speed = aSpeed
        _direction = aDirection
        ' Edge boxes are in ship-local space and straddle the square outline at plus or minus
        ' _radius, each 2 * HalfSize thick; with _radius 1000 the bottom box spans X -1256 to 1256
        ' and Y -1256 to -744. _fullBounds covers the interior with Z from -1024 to 1024.
        _bottomBounds = New OrientedBox(New Vector3(-_radius - HalfSize, -_radius - HalfSize, -HalfSize), New Vector3(_radius + HalfSize, -_radius + HalfSize, HalfSize))
        _topBounds = New OrientedBox(New Vector3(-_radius - HalfSize, _radius - HalfSize, -HalfSize), New Vector3(_radius + HalfSize, _radius + HalfSize, HalfSize))
        _leftBounds = New OrientedBox(New Vector3(-_radius - HalfSize, -_radius - HalfSize, -HalfSize), New Vector3(-_radius + HalfSize, _radius + HalfSize, HalfSize))
        _rightBounds = New OrientedBox(New Vector3(_radius - HalfSize, -_radius - HalfSize, -HalfSize), New Vector3(_radius + HalfSize, _radius + HalfSize, HalfSize))
        _fullBounds = New OrientedBox(New Vector3(-_radius, -_radius, -HalfSize * 4.0F), New Vector3(_radius, _radius, HalfSize * 4.0F))
        ' The ship registers itself on the system before any child below is created.
        _system._mapField = Me
        ' Each child gets aiStrength \ count by integer division, so the remainder is dropped:
        ' strength 100 over 17 slices gives 5 each, 85 in total.
        Dim count As Integer = GetSliceCount()
        For i As Integer = 0 To count - 1
            ' From level 12 on, slots 0 to 3 get four different kinds and every later slot a
            ' SpinningSprite; below level 12 every slot is a SpinningSprite. At level 12 there are
            ' 9 slots.
            If GetWorld().GetLevel() >= 12 Then
                Select Case i
                    Case 0
                        SpinningShooter.Create(aiStrength \ count, Me, i, aSpawnInfo)
                    Case 1
                        Turret.Create(aiStrength \ count, Me, i, aSpawnInfo)
                    Case 2
                        TurretUnit.Create(aiStrength \ count, Me, i, aSpawnInfo)
                    Case 3
                        CulledSprite.Create(aiStrength \ count, Me, i, aSpawnInfo)
                    Case Else
                        SpinningSprite.Create(aiStrength \ count, Me, i, aSpawnInfo)
                End Select
            Else
                SpinningSprite.Create(aiStrength \ count, Me, i, aSpawnInfo)
            End If
        Next

    End Sub

    Friend Shared Sub LoadContent(ByVal aGame As DebugDrawGame)
        _secondaryModel = New InstancedModel2(aGame.Content, StringResolver.Lookup(1016161521))
        _primaryModel = New InstancedModel2(aGame.Content, StringResolver.Lookup(1016161450))

    End Sub

    Friend Sub StopEngine()
        If _engineSound IsNot Nothing Then
            _engineSound.Stop(AudioStopOptions.Immediate)
        End If

    End Sub

    Friend Function GetSliceCount() As Integer
        ' 21 minus the level, never below 4: level 1 gives 20 slices, level 15 gives 6, and level
        ' 17 or higher gives 4.
        Dim count As Integer = 21 - GetWorld().GetLevel()
        If count < 4 Then
            count = 4
        End If
        Return count

    End Function

    Friend Sub CreateTrail(ByVal aGame As DebugDrawGame)
        _trail = New ParticleSwarm(aGame, SparkEmitter.Texture, 200, True, Me)

    End Sub

    Friend Function GetWorld() As StarSystem
        Return _system

    End Function

    Friend Function GetPosition() As Vector3
        Return _position

    End Function

    Friend Sub SetPosition(ByVal aPosition As Vector3)
        _position = aPosition
        ' Keeps the audio emitter on the ship so the engine cue follows it.
        _audioEmitter.Position = _position

    End Sub

    Friend Function GetOwner() As SpawnInfo
        Return _spawnInfo

    End Function

    Friend Function GetRadius() As Single
        Return _radius

    End Function

    Friend Function GetTranslation() As Matrix
        Return Matrix.CreateTranslation(_position)

    End Function

    Friend Sub Move()
        ' Trail particles advance even when the ship does not move, but only after Render has
        ' created the trail.
        If _trail IsNot Nothing Then
            _trail.MoveParticles()
        End If
        ' A ship with zero or negative speed neither moves nor bounces.
        If _speed > 0.0F Then
            SetPosition(GetPosition() + _direction * _speed)
            ' Up to 255 correction passes follow the step. Each pass tests the faces in fixed
            ' order, X then Y then Z, reflects _direction off the first face the ship's square
            ' extent crosses, and moves 2 * _speed along the new direction; the first pass with no
            ' crossing ends the loop. A corner hit takes at least two passes, one per axis.
            ' Example: direction (1,0,0) past max X becomes (-1,0,0).
            For attempt As Byte = 0 To 254
                Dim bounced As Boolean = False
                If _position.X + _radius > _system.GetNode().GetShape().GetWorldMax().X Then
                    _direction = Vector3.Reflect(_direction, Vector3.Left)
                    bounced = True
                ElseIf _position.X - _radius < _system.GetNode().GetShape().GetWorldMin().X Then
                    _direction = Vector3.Reflect(_direction, Vector3.Right)
                    bounced = True
                ElseIf _position.Y + _radius > _system.GetNode().GetShape().GetWorldMax().Y Then
                    _direction = Vector3.Reflect(_direction, Vector3.Down)
                    bounced = True
                ElseIf _position.Y - _radius < _system.GetNode().GetShape().GetWorldMin().Y Then
                    _direction = Vector3.Reflect(_direction, Vector3.Up)
                    bounced = True
                ElseIf _position.Z + _radius > _system.GetNode().GetShape().GetWorldMax().Z Then
                    _direction = Vector3.Reflect(_direction, Vector3.Forward)
                    bounced = True
                ElseIf _position.Z - _radius < _system.GetNode().GetShape().GetWorldMin().Z Then
                    _direction = Vector3.Reflect(_direction, Vector3.Backward)
                    bounced = True
                End If
                If Not bounced Then
                    Exit For
                End If
                SetPosition(GetPosition() + _direction * _speed * 2.0F)
            Next
        End If

    End Sub

    Friend Sub Render(ByVal aGame As DebugDrawGame, ByVal aCamera As Camera2)
        ' The trail needs the game object, which Move does not receive, so it is built on the
        ' first draw.
        If _trail Is Nothing Then
            CreateTrail(aGame)
        End If
        _trail.Draw(aCamera)

    End Sub

    ''' <summary>
    ''' Each bounds getter reapplies the current position as a pure translation before returning, so
    ''' the boxes are not rotated to follow _direction.
    ''' </summary>
    Friend Function GetBottomBounds() As OrientedBox
        _bottomBounds.SetTransform(GetTranslation())
        Return _bottomBounds

    End Function

    Friend Function GetTopBounds() As OrientedBox
        _topBounds.SetTransform(GetTranslation())
        Return _topBounds

    End Function

    Friend Function GetLeftBounds() As OrientedBox
        _leftBounds.SetTransform(GetTranslation())
        Return _leftBounds

    End Function

    Friend Function GetRightBounds() As OrientedBox
        _rightBounds.SetTransform(GetTranslation())
        Return _rightBounds

    End Function

    Friend Function GetFullBounds() As OrientedBox
        _fullBounds.SetTransform(GetTranslation())
        Return _fullBounds

    End Function

    ''' <summary>
    ''' Corners lie in the XY plane at the ship's Z, with top meaning +Y.
    ''' </summary>
    Friend Function GetTopLeftCorner() As Vector3
        Dim corner As Vector3 = _position
        corner.X = corner.X - _radius
        corner.Y = corner.Y + _radius
        Return corner

    End Function

    Friend Function GetTopRightCorner() As Vector3
        Dim corner As Vector3 = _position
        corner.X = corner.X + _radius
        corner.Y = corner.Y + _radius
        Return corner

    End Function

    Friend Function GetBottomLeftCorner() As Vector3
        Dim corner As Vector3 = _position
        corner.X = corner.X - _radius
        corner.Y = corner.Y - _radius
        Return corner

    End Function

    Friend Function GetBottomRightCorner() As Vector3
        Dim corner As Vector3 = _position
        corner.X = corner.X + _radius
        corner.Y = corner.Y - _radius
        Return corner

    End Function

    ''' <summary>
    ''' Missing health is max minus current; a target at or above max returns before any child is
    ''' touched or any cue plays. Otherwise the missing amount goes to SpreadHealth and is dealt as
    ''' damage across the FadingObject occupants, with the target as the source.
    ''' </summary>
    Private Sub RestoreHealth(ByVal aTarget As SpaceObject)
        Dim missing As Integer = aTarget.GetMaxHealth() - aTarget.GetHealth()
        If missing <= 0 Then
            Return
        End If
        SpreadHealth(missing, aTarget)
        ExceptionReporter.Game.Audio.PlayCueAt(StringResolver.Lookup(1016161367), aTarget.GetEmitter(), New AudioParameter() {})

    End Sub

    ''' <summary>
    ''' Acts on a given target at most once per 40-frame window, because the hit is recorded only
    ''' after WasRecentlyHit lets it through. A FadingObject target is ignored unless it is fading.
    ''' </summary>
    Friend Sub ShareHealth(ByVal aTarget As SpaceObject)
        If TypeOf aTarget Is FadingObject AndAlso Not DirectCast(aTarget, FadingObject).IsFading() Then
            Return
        End If
        If _hits.WasRecentlyHit(aTarget, _system.GetOwner().GetFrameCount()) Then
            Return
        End If
        _hits.RecordHit(aTarget, _system.GetOwner().GetFrameCount())
        ' Below 95% of max the target goes to RestoreHealth. A PlayerShip in this ship's SpawnInfo
        ' region is the exception: the children's pooled health must cover its missing amount, so
        ' with max 100 and health 90 they must hold at least 10. Between 95% and max nothing
        ' happens.
        If aTarget.GetHealth() < aTarget.GetMaxHealth() * 0.95F Then
            If TypeOf aTarget Is PlayerShip AndAlso GetOwner() Is aTarget.GetCurrentRegion() Then
                Dim available As Integer = 0
                Dim children As List(Of FadingObject) = GetChildren()
                For i As Integer = 0 To children.Count - 1
                    available += children(i).GetHealth()
                Next
                If available < aTarget.GetMaxHealth() - aTarget.GetHealth() Then
                    Return
                End If
            End If
            RestoreHealth(aTarget)
            Return
        End If
        ' Health above max is cut back by dealing the excess as damage from the weakest child.
        If aTarget.GetHealth() > aTarget.GetMaxHealth() Then
            Dim candidates As List(Of FadingObject) = GetChildren()
            Dim weakest As FadingObject = Nothing
            For j As Integer = 0 To candidates.Count - 1
                If weakest Is Nothing Then
                    weakest = candidates(j)
                ElseIf candidates(j).GetHealth() < weakest.GetHealth() Then
                    weakest = candidates(j)
                End If
            Next
            ' With no FadingObject occupants, weakest stays Nothing and is passed as the damage
            ' source.
            aTarget.ApplyDamage(aTarget.GetHealth() - aTarget.GetMaxHealth(), weakest, 64.0F, StringResolver.Lookup(1016161384))
            ExceptionReporter.Game.Audio.PlayCueAt(StringResolver.Lookup(1016161392), aTarget.GetEmitter(), New AudioParameter() {})
        End If

    End Sub

    ''' <summary>
    ''' Each child takes floor(share * amount), where share is its fraction of the summed health, so
    ''' healthier children lose more. Health 30 and 10 with amount 10 give shares 0.75 and 0.25, so
    ''' the children take 7 and 2; flooring drops the remaining 1.
    ''' </summary>
    Friend Sub SpreadHealth(ByVal aiAmount As Integer, ByVal aSource As SpaceObject)
        Dim children As List(Of FadingObject) = GetChildren()
        Dim shares As Single() = New Single(children.Count - 1) {}
        Dim total As Integer = 0
        For i As Integer = 0 To children.Count - 1
            total += children(i).GetHealth()
        Next
        For j As Integer = 0 To children.Count - 1
            shares(j) = CSng(children(j).GetHealth()) / CSng(total)
            children(j).ApplyDamage(CInt(Math.Floor(CDbl(shares(j) * aiAmount))), aSource, 192.0F, StringResolver.Lookup(1016161283))
        Next

    End Sub

    Private Function GetRandomPoint(ByVal aBox As OrientedBox) As Vector3
        ' Draws three values from the owner's Random in X, Y, Z order and maps each to min + r *
        ' (max - min) of the box's world extent, giving a uniform point in that range.
        Return New Vector3(CSng(_system.GetOwner().Random.NextDouble()) * (aBox.GetWorldMax().X - aBox.GetWorldMin().X) + aBox.GetWorldMin().X, CSng(_system.GetOwner().Random.NextDouble()) * (aBox.GetWorldMax().Y - aBox.GetWorldMin().Y) + aBox.GetWorldMin().Y, CSng(_system.GetOwner().Random.NextDouble()) * (aBox.GetWorldMax().Z - aBox.GetWorldMin().Z) + aBox.GetWorldMin().Z)

    End Function

    Friend Function GetTotalHealth() As Integer
        Dim total As Integer = 0
        Dim children As List(Of FadingObject) = GetChildren()
        For i As Integer = 0 To children.Count - 1
            total += children(i).GetHealth()
        Next
        Return total

    End Function

    ''' <summary>
    ''' Builds a new list on every call by scanning all system occupants for FadingObject; these
    ''' occupants are what the health methods here treat as children.
    ''' </summary>
    Friend Function GetChildren() As List(Of FadingObject)
        Dim result As New List(Of FadingObject)(4)
        For i As Integer = 0 To GetWorld()._occupants.GetAll().Count - 1
            If TypeOf GetWorld()._occupants.GetAll()(i) Is FadingObject Then
                result.Add(DirectCast(GetWorld()._occupants.GetAll()(i), FadingObject))
            End If
        Next
        Return result

    End Function

    Friend Enum Corner
        TopLeft
        TopRight
        BottomLeft
        BottomRight
    End Enum

    Friend Function GetCornerPosition(ByVal aCorner As Corner) As Vector3
        Dim selected As Corner = aCorner
        Select Case selected
            Case Corner.TopLeft
                Return GetTopLeftCorner()
            Case Corner.TopRight
                Return GetTopRightCorner()
            Case Corner.BottomLeft
                Return GetBottomLeftCorner()
            Case Else
                Return GetBottomRightCorner()
        End Select

    End Function

    Friend Function HasChildren() As Boolean
        ' A destroyed system reports no children even while FadingObject occupants remain;
        ' GetChildren makes no such check.
        If GetWorld().IsDestroyed() Then
            Return False
        End If
        For i As Integer = 0 To GetWorld()._occupants.GetAll().Count - 1
            If TypeOf GetWorld()._occupants.GetAll()(i) Is FadingObject Then
                Return True
            End If
        Next
        Return False

    End Function

    ''' <summary>
    ''' Deals aiCount points round-robin onto the four sides, clockwise from the top-left corner:
    ''' point i goes to side i Mod 4, in a slot equal to the number of earlier points on that side.
    ''' fraction is slot / side count, so points start at a side's first corner and stop short of
    ''' the next. Example: aiCount 6 and aiIndex 5 give side counts 2, 2, 1, 1, and point 5 is slot
    ''' 1 of side 1. That gives fraction 0.5, which is the top-right corner moved down by _radius.
    ''' </summary>
    Friend Function GetPerimeterPoint(ByVal aiIndex As Integer, ByVal aiCount As Integer) As Vector3
        Dim sideCounts As Integer() = New Integer(3) {}
        Dim side As Integer
        For side = 0 To sideCounts.Length - 1
            sideCounts(side) = 0
        Next
        Dim targetSide As Integer = -1
        Dim targetSlot As Integer = -1
        Dim i, currentSide As Integer
        For i = 0 To aiCount - 1
            currentSide = i Mod sideCounts.Length
            sideCounts(currentSide) += 1
            If i = aiIndex Then
                targetSide = currentSide
                targetSlot = sideCounts(currentSide) - 1
            End If
        Next
        ' An aiIndex outside 0 to aiCount - 1 leaves targetSide at -1, and indexing sideCounts
        ' with it throws.
        Dim fraction As Single = CSng(targetSlot) / CSng(sideCounts(targetSide))
        Dim chosen As Integer = targetSide
        Select Case chosen
            Case 0
                Return GetTopLeftCorner() + Vector3.Right * (GetRadius() * 2.0F * fraction)
            Case 1
                Return GetTopRightCorner() + Vector3.Down * (GetRadius() * 2.0F * fraction)
            Case 2
                Return GetBottomRightCorner() + Vector3.Left * (GetRadius() * 2.0F * fraction)
            Case 3
                Return GetBottomLeftCorner() + Vector3.Up * (GetRadius() * 2.0F * fraction)
            Case Else
                Throw New Exception(StringResolver.Lookup(1016161318))
        End Select

    End Function

    ''' <summary>
    ''' Remembers which targets were recently handled and on which frame, in pooled HitRecord
    ''' entries.
    ''' </summary>
    Private NotInheritable Class CollisionTracker
        Private _records As New ObjectPool2(Of HitRecord)(64)

        Friend Function WasRecentlyHit(ByVal aTarget As SpaceObject, ByVal aiFrame As Integer) As Boolean
            ' Walks backward so that RemoveAt does not skip entries. A record for this target from
            ' within 40 frames returns True at once. An older record is removed, and records of
            ' dead targets are pruned until a match returns. After a hit at frame 100, frame 140
            ' returns True, while frame 141 removes the record and returns False.
            For i As Integer = _records.Count() - 1 To 0 Step -1
                If _records.Item(i)._target Is aTarget Then
                    If aiFrame - _records.Item(i)._frame <= 40 Then
                        Return True
                    End If
                    _records.RemoveAt(i)
                ElseIf Not _records.Item(i)._target.IsAlive() Then
                    _records.RemoveAt(i)
                End If
            Next
            Return False

        End Function

        Friend Sub RecordHit(ByVal aTarget As SpaceObject, ByVal aiFrame As Integer)
            Dim record As HitRecord = _records.Add()
            record._target = aTarget
            record._frame = aiFrame

        End Sub

        Friend NotInheritable Class HitRecord
            Friend _target As SpaceObject
            Friend _frame As Integer = Integer.MinValue

        End Class

    End Class

End Class
