' Controls a unit that travels out to found new star systems, and Create builds one only while the
' world's entity list has room. Each idle update turns its spinning parts, then takes one of two
' courses. Below a health threshold it returns to the origin and heals inside the home base.
' Otherwise it goes on only if its rank is highest in its region: it picks a spot through
' AcquireTarget, moves onto it, rechecks it with CreateSpatial and founds a star system there with
' its own health. DrawSegment rotates every part except index 0 by the spin angle.
Imports Microsoft.Xna.Framework

''' <summary>
''' Unit that heads home while weak, and otherwise looks for a free spot to found a new star system.
''' </summary>
Friend NotInheritable Class SeekerUnit
    Inherits SpaceObject

    ''' <summary>
    ''' Nothing until AcquireTarget succeeds; cleared when health drops below the threshold or when
    ''' CreateSpatial returns Nothing, so a later update looks for a new spot.
    ''' </summary>
    Private _targetSpot As SpatialObject
    ''' <summary>
    ''' Compared with other units of this kind in the same region to choose who goes on, and passed
    ''' to the star system this unit founds.
    ''' </summary>
    Private _rank As Integer

    'Speed at which the unit rotates
    Private _spin As Single

#Region "Creation"

    Private Sub New(ByVal gameWorld As World, ByVal location As Vector3, ByVal spawn As SpawnInfo, ByVal health As Integer, ByVal rank As Integer)
        Initialize(gameWorld, location, SpawnData.SpawnKind14, spawn)
        SetHealth(health, StringResolver.Lookup(1016146972))
        _rank = rank
    End Sub

    Friend Shared Function Create(ByVal gameWorld As World, ByVal location As Vector3, ByVal spawn As SpawnInfo, ByVal health As Integer, ByVal rank As Integer) As SeekerUnit
        If gameWorld.Entities.IsFull() Then
            Return Nothing
        End If
        Return New SeekerUnit(gameWorld, location, spawn, health, rank)
    End Function
#End Region

#Region "SpaceObject Overrides"

    Protected Overrides Sub UpdateIdleMotion()
        ' 0.01 per update, wrapping near 2π, so a full turn takes about 628 updates.
        _spin += 0.01F
        If _spin > 6.28F Then
            _spin -= 6.28F
        End If

        ' Below 1,200,000 health the unit drops its spot on every update and returns to the origin
        ' at base speed.
        If GetHealth() < 1200000.0F Then
            'Too weak: head home and heal there
            _targetSpot = Nothing
            ArriveAt(Vector3.Zero, World.Rules.GetBaseSpeed())
            ' Any overlap with the home base's bounding sphere counts, not only full containment;
            ' healing is 100 per update while it holds.
            If World.Rules.GetHomeBase().GetBounds().ToBoundingSphere().Contains(GetPosition()) <> ContainmentType.Disjoint Then
                AdjustHealth(100, StringResolver.Lookup(1016146976))
            End If
        Else
            'Count the star systems in this region
            Dim systemCount As Integer = 0
            For index As Integer = World.StarSystems.GetFirstIndex() To World.StarSystems.GetLastIndex()
                ' A system counts when its map field's owner is the very region object this unit
                ' is in.
                If World.StarSystems.GetAt(index) IsNot Nothing AndAlso World.StarSystems.GetAt(index)._mapField.GetOwner() Is GetCurrentRegion() Then
                    systemCount += 1
                End If
            Next

            'Only the highest ranked unit of the region goes on
            Dim isLeader As Boolean = False
            ' With at most one system in the region, every unit goes on without the rank check.
            If systemCount <= 1 Then
                isLeader = True
            Else
                Dim peers As IList(Of SpaceObject) = World.Entities.GetOfKind(GetDefinitionData())
                ' Starts at 0, so ranks of 0 or below never raise it; ranks 2, 5 and 5 in a region
                ' give 5, and both rank 5 units lead.
                Dim highestRank As Integer = 0
                For p As Integer = 0 To peers.Count - 1
                    Dim peer As SeekerUnit = CType(peers(p), SeekerUnit)
                    If peer.GetCurrentRegion() Is GetCurrentRegion() AndAlso peer.GetRank() > highestRank Then
                        highestRank = CType(peers(p), SeekerUnit).GetRank()
                    End If
                Next
                isLeader = GetRank() >= highestRank
            End If

            If Not isLeader Then
                ' Units that do not lead head to the origin at twice base speed.
                ArriveAt(Vector3.Zero, World.Rules.GetBaseSpeed() * 2.0F)
            ElseIf _targetSpot Is Nothing Then
                If IsCurrentWorldIndex() Then
                    AcquireTarget()
                End If
            ElseIf GetPosition() <> _targetSpot.GetPosition() Then
                ' Moves until the position equals the spot exactly; the next branch runs only once
                ' it arrives.
                MoveToward(_targetSpot.GetPosition())
            ElseIf IsCurrentWorldIndex() Then
                Dim previousPosition As Vector3 = _targetSpot.GetPosition()
                ' Requests the spot again at the same size and position. Only an unchanged
                ' position lets the founding go on. A moved spot becomes the next destination, and
                ' Nothing makes a later update acquire a new one.
                _targetSpot = World.CreateSpatial(_targetSpot.GetSize(), _targetSpot.GetPosition(), Integer.MaxValue, 100, 3)
                If _targetSpot IsNot Nothing AndAlso _targetSpot.GetPosition() = previousPosition Then
                    ' When systems fill all but one slot of their buffer, a system is destroyed
                    ' first to make room.
                    If systemCount >= World.StarSystems.Length() - 1 Then
                        'No room left: destroy the weakest unguarded system without players
                        Dim weakest As StarSystem = Nothing
                        For s As Integer = World.StarSystems.GetFirstIndex() To World.StarSystems.GetLastIndex()
                            ' Only systems with no SpawnKind05 occupants are candidates.
                            If World.StarSystems.GetAt(s) IsNot Nothing AndAlso World.StarSystems.GetAt(s)._occupants.GetOfKind(SpawnData.SpawnKind05).Count = 0 Then
                                Dim players As IList(Of SpaceObject) = World.Entities.GetOfKind(SpawnData.SpawnKind02)
                                Dim playerIndex As Integer
                                For playerIndex = 0 To players.Count - 1
                                    Dim player As PlayerShip = CType(players(playerIndex), PlayerShip)
                                    If player.GetSector() Is World.StarSystems.GetAt(s) OrElse player.GetPathDefinition() IsNot Nothing AndAlso (player.GetPathDefinition().Anchors()(0).GetSite() Is World.StarSystems.GetAt(s) OrElse player.GetPathDefinition().Anchors()(1).GetSite() Is World.StarSystems.GetAt(s)) Then
                                        Exit For
                                    End If
                                Next
                                ' A finished loop leaves playerIndex at players.Count, while Exit
                                ' For leaves it lower for a system a player is in or has a path
                                ' anchored at.
                                If playerIndex >= players.Count Then
                                    ' Keeps the lowest level; on a tie the first system found
                                    ' stays.
                                    If weakest Is Nothing OrElse weakest.GetLevel() > World.StarSystems.GetAt(s).GetLevel() Then
                                        weakest = World.StarSystems.GetAt(s)
                                    End If
                                End If
                            End If
                        Next
                        If weakest IsNot Nothing Then
                            weakest.DestroyByAttacker(Nothing)
                        Else
                            ' Without any candidate the update ends here and the base idle motion
                            ' is skipped for this update.
                            Return
                        End If
                    End If
                    If StarSystem.Create(World, _targetSpot, GetHealth(), GetCurrentRegion(), True, _rank) IsNot Nothing Then
                        ' Health drops to 0 only when the system was actually created with this
                        ' unit's health.
                        SetHealth(0, StringResolver.Lookup(1016147395))
                    End If
                End If
            End If
        End If

        MyBase.UpdateIdleMotion()
    End Sub

    Protected Overrides Sub DrawSegment(ByVal index As Integer, ByVal culler As FrustumCuller)
        If index = 0 Then
            MyBase.DrawSegment(index, culler)
            Return
        End If
        ' Parts other than index 0 turn about Y by the spin before the draw transform; part 0 uses
        ' the base drawing.
        MyBase.DrawPart(index, Matrix.CreateRotationY(_spin) * GetDrawTransform(), culler)
    End Sub

#End Region

    Friend Function AcquireTarget() As Boolean
        ' The spot's size is a random vector from three RandomDistance draws, placed at the unit's
        ' position; the result tells whether a spot was made.
        _targetSpot = World.CreateSpatial(New Vector3(SpawnData.RandomDistance(World.Random), SpawnData.RandomDistance(World.Random), SpawnData.RandomDistance(World.Random)), GetPosition(), 1000, 100, 3)
        Return Not (_targetSpot Is Nothing)
    End Function

    Friend Function GetRank() As Integer
        Return _rank
    End Function

End Class
