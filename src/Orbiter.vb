' Drives a space object that hovers in its sector, locks onto a heavily damaged, non-idle occupant
' of its own region, and calls ApplyDamage with amount 8 on random rolls while spinning its extra
' model parts. Each instance owns a pooled OrbitRing whose four corners follow the owner's world
' transform and whose 25 beam sprites hop between them. The ring is refreshed after each update
' and released on death or removal, which removes its sprites.
Imports Microsoft.Xna.Framework
Imports Microsoft.Xna.Framework.Graphics

Friend NotInheritable Class Orbiter
    Inherits SpaceObject

    Dim TargetEntity As SpaceObject
    Dim RotationAddition As Single
    Dim _ring As OrbitRing

    Private Sub New(ByVal world As World, ByVal Pos As Vector3, ByVal spawn As SpawnInfo)
        Initialize(world, Pos, SpawnData.SpawnKind15, spawn)
        ' Each instance owns one pooled ring; ReleaseRing gives it back on death or removal.
        _ring = PoolableObject.Create(Of OrbitRing)(New Object() {Me})
    End Sub

    ''' <summary>
    ''' Returns Nothing when the world's entity list is full, so callers must check the result.
    ''' </summary>
    Friend Shared Function Create(ByVal world As World, ByVal Pos As Vector3, ByVal spawn As SpawnInfo) As Orbiter
        If world.Entities.IsFull() Then Return Nothing
        Return New Orbiter(world, Pos, spawn)
    End Function

    Friend Overrides Sub OnRemoved()
        MyBase.OnRemoved()
        ReleaseRing()
    End Sub

    ''' <summary>
    ''' OnRemoved and OnDeath both call this; clearing _ring makes a second call do nothing, and
    ''' Release is skipped for a ring no longer reporting in use.
    ''' </summary>
    Private Sub ReleaseRing()
        If _ring IsNot Nothing Then
            If _ring.IsInUse() Then
                _ring.Release()
            End If
            _ring = Nothing
        End If
    End Sub

    Friend Overrides Function GetLowHealthThreshold() As Integer
        Return GetDefinitionData()._maxHealth \ 2
    End Function

    Protected Overrides Sub OnPostUpdate()
        If _ring IsNot Nothing Then
            _ring.Refresh()
        End If
    End Sub

    Protected Overrides Sub UpdateIdleMotion()
        ' The spin angle grows 0.1 per call and wraps once past 6.28, so about 63 calls make one
        ' turn; 6.3 wraps to about 0.02.
        RotationAddition += 0.1F
        If RotationAddition > 6.28F Then RotationAddition -= 6.28F
        ' Each call has a 25% chance to act on a carrier in the same region whose health is below
        ' its maximum.
        If GetCarrier() IsNot Nothing AndAlso GetCarrier().GetCurrentRegion() Is GetCurrentRegion() AndAlso GetCarrier().GetHealth() < GetCarrier().GetMaxHealth() AndAlso World.Random.NextDouble < 0.25 Then
            ApplyDamage(8, GetCarrier(), 0.0F, StringResolver.Lookup(1016161575))
        End If
        If GetSector() Is Nothing Then
            SeekNearestSector()
            Return
        End If
        If TargetEntity Is Nothing Then
            If IsCurrentWorldIndex() Then
                Dim distanceToBeat As Single = Single.MaxValue
                Dim allEntities As Generic.IList(Of SpaceObject) = GetSector()._occupants.GetByFaction(GetCurrentRegion())
                For i As Integer = 0 To allEntities.Count - 1
                    ' Candidates must be under half their maximum health, not idle, unable to
                    ' retreat, not SpawnKind15 or SpawnKind05, not a FadingObject, and slower than
                    ' _range.
                    If allEntities(i).GetHealth() < allEntities(i).GetMaxHealth() * 0.5F AndAlso allEntities(i).IsIdle() = False AndAlso allEntities(i).CanRetreat() = False AndAlso allEntities(i).GetDefinitionData() IsNot SpawnData.SpawnKind15 AndAlso allEntities(i).GetDefinitionData() IsNot SpawnData.SpawnKind05 AndAlso TypeOf allEntities(i) IsNot FadingObject AndAlso allEntities(i).GetForwardSpeed() < GetDefinitionData()._range Then
                        If TargetEntity Is Nothing OrElse TargetEntity.GetDefinitionData() IsNot SpawnData.SpawnKind07 Then
                            Dim testDist As Single = Vector3.DistanceSquared(GetPosition(), allEntities(i).GetPosition())
                            If testDist < distanceToBeat Then
                                Dim isSelected As Boolean = False
                                ' A candidate already held by another SpawnKind15 occupant is
                                ' skipped so two orbiters do not share a target; the DirectCast
                                ' requires every SpawnKind15 occupant to be an Orbiter.
                                For k As Integer = 0 To allEntities.Count - 1
                                    If allEntities(k).GetDefinitionData() Is SpawnData.SpawnKind15 AndAlso DirectCast(allEntities(k), Orbiter).TargetEntity Is allEntities(i) Then
                                        isSelected = True
                                        Exit For
                                    End If
                                Next
                                If isSelected = False Then
                                    TargetEntity = allEntities(i)
                                    distanceToBeat = testDist
                                End If
                            End If
                        End If
                    End If
                Next
            End If
            ' This runs even when a target was just found; moving toward the target starts on the
            ' next call.
            ArriveAt(GetSector().GetPosition(), GetSector().GetMinSize())
        Else
            ' Keeping a target is looser than finding one: a target picked at 400 of 1000 health
            ' stays until it reaches 900, since SelectionEligible only needs below 90% and the
            ' same sector.
            If SelectionEligible(TargetEntity) = False Then
                TargetEntity = Nothing
                Return
            End If
            Dim DistanceTo As Single = Vector3.DistanceSquared(GetPosition(), TargetEntity.GetPosition())
            ' Distances are squared; anything above 2396304 moves toward the target and returns,
            ' so every distance reaching the ElseIf is at most 2396304 and passes its test.
            If DistanceTo > 2396304.0F Then
                MoveToward(TargetEntity.GetPosition())
                Return
            ElseIf DistanceTo <= 9585216.0F Then
                SetThrustForward(0.0F)
                SetOrientation(Quaternion.Lerp(GetOrientation(), RotationHelper.RotationBetween(GetPosition(), TargetEntity.GetPosition()), GetDefinitionData()._turnRate))
                ' Half of these calls act: in the same region this object calls ApplyDamage on the
                ' target, otherwise the target calls ApplyDamage with this object as argument.
                If World.Random.NextDouble < 0.5 Then
                    If GetCurrentRegion() Is TargetEntity.GetCurrentRegion() Then
                        ApplyDamage(8, TargetEntity, 0.0F, StringResolver.Lookup(1016151416))
                    Else
                        TargetEntity.ApplyDamage(8, Me, 0.0F, StringResolver.Lookup(1016161585))
                    End If
                End If
            End If
        End If
        MyBase.UpdateIdleMotion()
    End Sub

    Friend Function TryAssignTarget(ByVal NewTarget As SpaceObject) As Boolean
        If SelectionEligible(NewTarget) = False Then Return False
        TargetEntity = NewTarget
        Return True
    End Function

    Private Function SelectionEligible(ByVal Test As SpaceObject) As Boolean
        Return Test.IsAlive() AndAlso Test.CheckDisabled() = False AndAlso Test.GetCarrier() Is Nothing AndAlso Test.GetHealth() < Test.GetMaxHealth() * 0.9F AndAlso Test.IsIdle() = False AndAlso Test.GetSector() Is GetSector()
    End Function

    Protected Overrides Sub DrawSegment(ByVal ModelIndex As Integer, ByVal Batch As FrustumCuller)
        If ModelIndex = 0 Then
            MyBase.DrawSegment(ModelIndex, Batch)
            Return
        End If
        ' Model 0 draws as usual; other parts are spun about Y before the draw transform, since
        ' XNA multiplies row vectors left to right.
        DrawPart(ModelIndex, Matrix.CreateRotationY(RotationAddition) * GetDrawTransform(), Batch)
    End Sub

    Protected Overrides Sub OnDeath()
        MyBase.OnDeath()
        ReleaseRing()
    End Sub

#Region "Sub-classes"
    ''' <summary>
    ''' Inside this class the name Orbiter means the nested sprite class, which is why the owner is
    ''' typed Global.Orbiter.
    ''' </summary>
    Friend NotInheritable Class OrbitRing
        Inherits PoolableObject

        Private Shared BeamTexture As Texture2D
        Private Shared CornerOffsets() As Vector3

        Friend _points() As Vector3
        Friend _owner As Global.Orbiter
        Friend _orbiters As List(Of Orbiter)

        Public Sub New()
            _points = New Vector3(0 To 3) {}
            _orbiters = New List(Of Orbiter)
        End Sub

        ''' <summary>
        ''' Must run before any ring initializes, since the shared texture and offsets are read
        ''' then; the offsets are four points 256 units out along -Y, +X, +Y and -X of the owner's
        ''' frame.
        ''' </summary>
        Friend Shared Sub LoadAssets(ByVal Device As DebugDrawGame, ByVal Beam As Texture2D)
            BeamTexture = Beam
            Dim beamVectors() As Vector3 = {New Vector3(0, -256, 0), New Vector3(256, 0, 0), New Vector3(0, 256, 0), New Vector3(-256, 0, 0)}
            CornerOffsets = beamVectors
        End Sub

        Protected Overrides Sub Initialize(ByRef Forced As Boolean, ByVal args() As Object)
            _owner = DirectCast(args(0), Global.Orbiter)
            MyBase.Initialize(Forced, args)
            ' Corners are computed before the 25 sprites spawn at the owner's position, so each
            ' has a point to head for on its first tick.
            UpdateModelPositions()

            For i As Integer = 0 To 24
                _owner.GetWorld().SpriteRenderer.Spawn(Of Orbiter)(BeamTexture, _owner.GetPosition(), New Object() {Me})
            Next
        End Sub

        Protected Overrides Sub OnReleased()
            _owner = Nothing
            ' The loop ends only because each sprite's OnRemoving takes itself out of _orbiters.
            While _orbiters.Count > 0
                _orbiters(0).Remove()
            End While
            MyBase.OnReleased()
        End Sub

        Private Sub UpdateModelPositions()
            Dim result As Matrix = _owner.GetWorldTransform()
            Vector3.Transform(CornerOffsets, result, _points)
        End Sub

        Friend Sub Refresh()
            UpdateModelPositions()
        End Sub

        Friend NotInheritable Class Orbiter
            Inherits InstancedSpriteRenderer.BatchedSprite

            Dim _ring As OrbitRing
            Dim _cornerIndex As Integer

            Public Sub New()
            End Sub

            Public Overrides Sub Configure(ByVal args() As Object)
                MyBase.Configure(args)
                _ring = DirectCast(args(0), OrbitRing)
                _ring._orbiters.Add(Me)

                SetColor(New Color(New Vector4(CSng(_ring._owner.GetWorld().Random.NextDouble) * 0.5F + 0.5F, CSng(_ring._owner.GetWorld().Random.NextDouble) * 0.5F + 0.5F, CSng(_ring._owner.GetWorld().Random.NextDouble) * 0.5F, 1.0F)))

                SetScale(128.0F)
            End Sub

            Public Overrides Sub OnRemoving()
                MyBase.OnRemoving()
                SetPosition(Vector3.Zero)
                _ring._orbiters.Remove(Me)
                _ring = Nothing
            End Sub

            Public Overrides Sub Tick()
                MyBase.Tick()

                ' _cornerIndex starts at 0; within a tenth of the owner's bounds radius of its
                ' corner, a sprite snaps there and steps to the next or previous corner with equal
                ' chance, wrapping 3 to 0 and 0 to 3, so a radius of 200 gives a snap distance of
                ' 20.
                Dim distanceTo As Single = Vector3.Distance(GetPosition(), _ring._points(_cornerIndex))
                If distanceTo < _ring._owner.GetModelInstance().GetBounds().GetRadius() * 0.1F Then
                    SetPosition(_ring._points(_cornerIndex))
                    If _ring._owner.GetWorld().Random.NextDouble < 0.5 Then
                        _cornerIndex += 1
                        If _cornerIndex > 3 Then
                            _cornerIndex = 0
                        End If
                    Else
                        If _cornerIndex = 0 Then
                            _cornerIndex = 3
                        Else
                            _cornerIndex -= 1
                        End If
                    End If
                Else
                    ' Otherwise it closes half the gap each tick, 400 to 200 to 100, plus the
                    ' owner's forward vector times its speed so the sprites keep up with a moving
                    ' owner.
                    SetPosition(Vector3.Lerp(GetPosition(), _ring._points(_cornerIndex), 0.5F) + _ring._owner.GetForwardVector() * _ring._owner.GetForwardSpeed())
                End If
            End Sub

        End Class
    End Class
#End Region
End Class
