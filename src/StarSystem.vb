''' <summary>
''' A star system is a box-shaped spatial object registered in the world's StarSystems collection,
''' and its registration id doubles as its alive flag, with -1 meaning destroyed. Create turns away
''' a full registry or a small hitpoint budget; the constructor then spends that budget on spawned
''' units and passes whatever is left to a new Ship. While alive, the system counts occupants by
''' faction and kind, works out which of its six anchor faces hold parts, and on each
''' ReleaseResources call updates tethers, the map field and the slot flags. Destroy and
''' DestroyByAttacker both end it through Unregister, which detaches everything and clears
''' occupants' sectors.
''' </summary>
Friend NotInheritable Class StarSystem
    Inherits SpatialObject

    Friend Shared StarSystemModel As InstancedModel2
    Private _world As World
    Private _registrationId As Integer
    Private _level As Integer
    Friend _mapField As Ship
    Private _allSlotsFree As Boolean
    Private _bounds As Microsoft.Xna.Framework.BoundingSphere
    Friend _ordinal As Integer
    Friend _tint As Microsoft.Xna.Framework.Graphics.Color
    Friend _components As New RingBuffer(Of Tether.Anchor)
    Friend _occupants As New OccupantIndex(0)
    ''' <summary>
    ''' One flag per anchor face, indices 0 to 5. FindFreeSlot and UpdateSlotState each rebuild it
    ''' from scratch.
    ''' </summary>
    Private _freeSlots(5) As Boolean
    Friend _attachments As New List(Of PlacementSearcher)


    Private Sub New(ByVal world As World, _
                    ByVal fromSphere As SpatialObject, _
                    ByVal maxHitpoints As Integer, _
                    ByVal elementType As SpawnInfo, _
                    ByVal starter As Boolean, _
                    ByVal level As Integer)
        MyBase.New(fromSphere.GetPosition, fromSphere.GetSize)
        _world = world
        ' The id returned by the registry is kept until Unregister sets it to -1.
        _registrationId = _world.StarSystems.Add(Me)
        _level = level

        _bounds = New Microsoft.Xna.Framework.BoundingSphere(GetPosition(), GetMaxCorner().Length() + GetMinCorner().Length())

        '--Add pre-built structures
        Dim number As Integer = Math.Floor(CSng(maxHitpoints) / CSng(SpawnData.SpawnKind05._maxHealth * 4))
        ' The number of prebuilt structures is the budget divided by four times their health,
        ' clamped to the allowed count and to level + 1. For example, 10000 hitpoints with a
        ' health of 500 gives 5, which is cut to 3 at level 2.
        If number < 0 Then number = 0
        If number > SpawnData.SpawnKind05._maxCount Then number = SpawnData.SpawnKind05._maxCount
        If number > level + 1 Then number = level + 1
        For n0 As Integer = 0 To number - 1
            ' The 512 inset keeps spawn points away from the box faces.
            Dim p As Microsoft.Xna.Framework.Vector3 = GetRandomPositionWithin(512)
            Dim newUnit As SpaceObject = HostileShip.TrySpawn(_world, p, elementType, SpawnData.SpawnKind05._maxHealth)
            ' Each spawned unit's health is taken out of the budget, so whatever remains after all
            ' spawns goes to the Ship below.
            maxHitpoints -= newUnit.GetHealth
        Next

        '--Add cannon drones
        If starter = False Then
            ' Non-starter systems get six parts at random interior points. Starters instead get
            ' parts placed on faces, eight rather than six from level 7, plus optional extra
            ' units.
            For n As Integer = 0 To 5
                Dim p As Microsoft.Xna.Framework.Vector3 = GetRandomPositionWithin(512)
                Dim newUnit As SpaceObject = AnchoredPart.CreateAt(Me, p, elementType)
                maxHitpoints -= newUnit.GetHealth
            Next
        Else
            Dim number2 As Integer = 6
            If _level >= 7 Then
                number2 += 2
            End If
            For n As Integer = 0 To number2 - 1
                Dim newUnit As SpaceObject = AnchoredPart.CreateOnFace(Me, elementType)
                maxHitpoints -= newUnit.GetHealth
            Next
            ' Extra units are considered only when the remaining budget exceeds 100 plus the
            ' health of all three kinds, and each one still needs its own CanSpawn check.
            If maxHitpoints > 100 + SpawnData.SpawnKind10._maxHealth + SpawnData.SpawnKind13._maxHealth + SpawnData.SpawnKind15._maxHealth Then
                If SpawnData.SpawnKind10.CanSpawn(Me, elementType) Then
                    Dim p As Microsoft.Xna.Framework.Vector3 = GetRandomPositionWithin(512)
                    Dim newHunter As SpaceObject = Hunter.TryCreate(_world, p, elementType)
                    maxHitpoints -= newHunter.GetHealth
                End If
                If SpawnData.SpawnKind13.CanSpawn(Me, elementType) Then
                    Dim p As Microsoft.Xna.Framework.Vector3 = GetRandomPositionWithin(512)
                    Dim newSeeker As SpaceObject = TargetSeeker.Create(_world, p, elementType)
                    maxHitpoints -= newSeeker.GetHealth
                End If
                If SpawnData.SpawnKind15.CanSpawn(Me, elementType) Then
                    Dim p As Microsoft.Xna.Framework.Vector3 = GetRandomPositionWithin(512)
                    Dim newOrbiter As SpaceObject = Orbiter.Create(_world, p, elementType)
                    maxHitpoints -= newOrbiter.GetHealth
                End If
            End If
        End If

        '--Initialise resources
        Dim shieldRes As New Ship(Me, maxHitpoints, GetPosition(), Math.Max(GetMinSize() / 12, 1024), Microsoft.Xna.Framework.Vector3.Up, 0, elementType)

        '--Initialise static material colour
        If elementType.HasColor Then
            _tint = elementType.GetColor
        Else
            ' Random.Next excludes its upper bound, so each channel is 128 to 199.
            _tint = New Microsoft.Xna.Framework.Graphics.Color(CByte(_world.Random.Next(128, 200)), _
                                      CByte(_world.Random.Next(128, 200)), _
                                      CByte(_world.Random.Next(128, 200)))
            ' Depth shading: Z divided by 105000, capped at 1 and halved, gives a blend of up to
            ' one half. For Z = -52500 the factor is 0.25 toward white; for Z = 210000 it is 0.5
            ' toward black.
            Dim s As Single = GetPosition.Z / 105000
            If s > 1 Then s = 1
            s *= 0.5
            If s < 0 Then s *= -1
            If GetPosition.Z < 0 Then
                _tint = Microsoft.Xna.Framework.Graphics.Color.Lerp(_tint, Microsoft.Xna.Framework.Graphics.Color.White, s)
            Else
                _tint = Microsoft.Xna.Framework.Graphics.Color.Lerp(_tint, Microsoft.Xna.Framework.Graphics.Color.Black, s)
            End If
        End If
    End Sub

    Friend Shared Function Create(ByVal world As World, _
                               ByVal fromSphere As SpatialObject, _
                               ByVal maxHitpoints As Integer, _
                               ByVal elementType As SpawnInfo, _
                               ByVal starter As Boolean, _
                               ByVal level As Integer) As StarSystem
        ' Returns Nothing instead of building when the registry has no room, or when the budget is
        ' at most one SpawnKind05 health plus six SpawnKind07 healths plus 1000.
        If world.StarSystems.IsFull Then Return Nothing
        If maxHitpoints <= SpawnData.SpawnKind05._maxHealth + 6 * SpawnData.SpawnKind07._maxHealth + 1000 Then Return Nothing
        Return New StarSystem(world, fromSphere, maxHitpoints, elementType, starter, level)
    End Function

    Friend Function GetLevel() As Integer
        Return _level
    End Function

    Friend Function GetMaxCount() As Integer
        ' A base of 35 plus the level, so 40 at level 5.
        Return 35 + GetLevel()
    End Function

    Friend Function GetRegistrationId() As Integer
        Return _registrationId
    End Function

    Friend Sub AddOccupant(ByVal a As SpaceObject)
        _occupants.Add(a)
    End Sub

    Friend Sub RemoveOccupant(ByVal a As SpaceObject)
        _occupants.Remove(a)
    End Sub

    Friend Function CountOccupantsOfFaction(ByVal elementType As SpawnInfo, ByVal structType As EmitterConfig) As Integer
        Dim number As Integer = 0
        Dim q As IList(Of SpaceObject) = _occupants.GetByFaction(elementType)
        For n0 As Integer = 0 To q.Count - 1
            ' Matching is by reference identity of the definition object, not by value.
            If q(n0).GetDefinitionData Is structType Then number += 1
        Next
        Return number
    End Function

    Friend Function HasOccupantOfFaction(ByVal elementType As SpawnInfo, ByVal structType As EmitterConfig) As Boolean
        Dim q As IList(Of SpaceObject) = _occupants.GetByFaction(elementType)
        For n As Integer = 0 To q.Count - 1
            If q(n).GetDefinitionData Is structType Then Return True
        Next
        Return False
    End Function

    Friend Function FindFreeSlot() As Nullable(Of AnchoredPart.AnchorFace)
        ' Faces held by this system's SpawnKind07 parts that report a face are marked taken. The
        ' first face still free is returned in index order, or an empty Nullable when all six are
        ' taken.
        For n As Integer = 0 To _freeSlots.Length - 1 : _freeSlots(n) = True : Next
        Dim q As IList(Of AnchoredPart) = _occupants.GetByKind(Of AnchoredPart)(SpawnData.SpawnKind07)
        For n As Integer = 0 To q.Count - 1
            If q(n).GetAnchor Is Me Then
                If q(n).GetAnchorFace.HasValue Then _freeSlots(q(n).GetAnchorFace().Value) = False
            End If
        Next
        For n As Integer = 0 To _freeSlots.Length - 1
            If _freeSlots(n) = True Then
                Return CType(n, AnchoredPart.AnchorFace)
            End If
        Next
        Return Nothing
    End Function

    Private Sub UpdateSlotState()
        For n As Integer = 0 To _freeSlots.Length - 1 : _freeSlots(n) = True : Next
        Dim q As IList(Of AnchoredPart) = _occupants.GetByKind(Of AnchoredPart)(SpawnData.SpawnKind07)
        For n As Integer = 0 To q.Count - 1
            If q(n).GetAnchor Is Me Then
                ' Unlike FindFreeSlot, only aligned parts count as occupying their face here.
                If q(n).IsAligned Then
                    _freeSlots(q(n).GetAnchorFace().Value) = False
                End If
            End If
        Next
        For n As Integer = 0 To _freeSlots.Length - 1
            If _freeSlots(n) = True Then
                _allSlotsFree = False : Exit Sub
            End If
        Next
        _allSlotsFree = True
    End Sub

    Friend Function IsAllSlotsFree() As Boolean
        Return _allSlotsFree
    End Function

    Friend Function GetOwner() As World
        Return _world
    End Function

    Friend Function GetAverageSize() As Single
        Return (_size.X + _size.Y + _size.Z) / 3
    End Function

    Friend Function GetMinSize() As Single
        Dim bestAxis As Single = _size.X
        If _size.Y < bestAxis Then bestAxis = _size.Y
        If _size.Z < bestAxis Then bestAxis = _size.Z
        Return bestAxis
    End Function

    Friend Sub ReleaseResources()
        ' Walks the ring buffer from its first to its last index, skipping empty entries. Slot
        ' flags are refreshed only after the tethers and the map field have been updated.
        For n As Integer = _components.GetFirstIndex To _components.GetLastIndex
            If _components.GetAt(n) IsNot Nothing Then
                _components.GetAt(n).GetTether.Update()
            End If
        Next
        If _mapField IsNot Nothing Then _mapField.Move()
        UpdateSlotState()
    End Sub

    Friend Function GetRandomPosition() As Microsoft.Xna.Framework.Vector3
        Return GetRandomPositionWithin(0)
    End Function

    Friend Function GetRandomPositionWithin(ByVal modifier As Single) As Microsoft.Xna.Framework.Vector3
        Dim mni As Microsoft.Xna.Framework.Vector3 = GetMinCorner()
        Dim mxi As Microsoft.Xna.Framework.Vector3 = GetMaxCorner()
        ' Each axis is drawn uniformly between the corners shrunk inward by modifier. With a size
        ' of 2048 and a modifier of 512, a coordinate lands in the central 1024.
        Return New Microsoft.Xna.Framework.Vector3( _
                    RandomBetween(mni.X + modifier, mxi.X - modifier), _
                    RandomBetween(mni.Y + modifier, mxi.Y - modifier), _
                    RandomBetween(mni.Z + modifier, mxi.Z - modifier))
    End Function

    Private Function RandomBetween(ByVal mn As Single, ByVal mx As Single) As Single
        ' NextDouble is in [0, 1), so the result runs from mn up to but not including mx.
        Return CSng(_world.Random.NextDouble()) * (mx - mn) + mn
    End Function

    Friend Function GetMinCorner() As Microsoft.Xna.Framework.Vector3
        ' The position is the box centre, so each corner lies half the size away on every axis.
        Return GetPosition() - New Microsoft.Xna.Framework.Vector3(_size.X / 2, _size.Y / 2, _size.Z / 2)
    End Function

    Friend Function GetMaxCorner() As Microsoft.Xna.Framework.Vector3
        Return GetPosition() + New Microsoft.Xna.Framework.Vector3(_size.X / 2, _size.Y / 2, _size.Z / 2)
    End Function

    Friend Sub Destroy()
        ' Calling this on an already destroyed system throws.
        If IsDestroyed() Then Throw New Exception(StringResolver.Lookup(1016150876))
        ExceptionReporter.Game.Audio.PlayCueAt(StringResolver.Lookup(1016150793), _emitter, New AudioParameter() {})

        ' Occupants are copied into an array first, so the loop walks a fixed snapshot even if
        ' SetHealth or Unregister changes the occupant index.
        Dim t(_occupants.GetAll().Count - 1) As SpaceObject
        _occupants.GetAll().CopyTo(t, 0)
        If Not IsDestroyed() Then Unregister()
        For Each bpp As SpaceObject In t
            bpp.SetHealth(0, StringResolver.Lookup(1016150803))
        Next
    End Sub

    Friend Sub DestroyByAttacker(ByVal killer As PlayerShip)
        If IsDestroyed() Then Throw New Exception(StringResolver.Lookup(1016150876))
        If killer IsNot Nothing Then
            If killer.IsAlive Then
                ' Credit goes only to a living killer whose assigned region is not the owner of
                ' this system's map field. This reads _mapField before Unregister clears it.
                If _mapField.GetOwner IsNot killer.GetAssignedRegion Then
                    killer.Record.AddGatesDestroyed()
                    killer.Record.AddMultiplier(GetLevel())
                End If
            End If
        End If
        ExceptionReporter.Game.Audio.PlayCueAt(StringResolver.Lookup(1016150793), _emitter, New AudioParameter() {})
        Unregister()
    End Sub

    Friend Sub Unregister()
        ' The map field is stopped and dropped, tethers are removed and the registry entry is
        ' deleted before the id becomes -1, after which IsDestroyed reports True.
        _mapField.StopEngine()
        _mapField = Nothing
        For Each by As Tether.Anchor In _components
            by.GetTether.Remove()
        Next
        _world.StarSystems.RemoveAllMatching(Me, 1)
        _registrationId = -1
        For Each bpp As SpaceObject In _occupants.GetAll()
            bpp.ClearSector()
        Next
    End Sub

    Friend Function IsDestroyed() As Boolean
        Return _registrationId = -1
    End Function

    Friend Function GetTint() As Microsoft.Xna.Framework.Graphics.Color
        Return _tint
    End Function
End Class
