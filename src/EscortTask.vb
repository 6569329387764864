' A SpaceObject that picks an escort target and moves to it. Create returns Nothing when the map's
' entity collection is full. On each idle-motion update it does the first of these that applies:
' it follows a current path, it looks for a sector if it has none, or it patrols, travels to the
' target's sector or closes on the target. A target that is no longer alive is dropped first, so
' the search can run again on the same update.
Imports Microsoft.Xna.Framework

Friend NotInheritable Class EscortTask
    Inherits SpaceObject

    Private _target As SpaceObject

    Private Sub New(ByVal map As World, ByVal position As Vector3, ByVal spawn As SpawnInfo)
        Initialize(map, position, SpawnData.SpawnKind08, spawn)
    End Sub

    Friend Shared Function Create(ByVal map As World, ByVal position As Vector3, ByVal spawn As SpawnInfo) As EscortTask
        If map.Entities.IsFull() Then
            Return Nothing
        End If
        Return New EscortTask(map, position, spawn)
    End Function

    Protected Overrides Sub UpdateIdleMotion()
        If CurrentPath IsNot Nothing Then
            SnapToPathTarget()
            Return
        End If

        If _target IsNot Nothing AndAlso Not _target.IsAlive() Then
            _target = Nothing
        End If

        If GetSector() Is Nothing Then
            SeekNearestSector()
            Return
        End If

        If _target Is Nothing Then
            If IsCurrentWorldIndex() Then
                Dim nearby As IList(Of SpaceObject) = GetSector()._occupants.GetByFaction(GetCurrentRegion())
                For i As Integer = 0 To nearby.Count - 1
                    ' Each matching occupant gets its own 25% roll, so with two matches the chance
                    ' that one is picked is 1 - 0.75² = 0.4375. Patrol runs even on the update
                    ' that sets a target.
                    If nearby(i).GetDefinitionData() Is SpawnData.SpawnKind05 AndAlso World.Random.NextDouble() < 0.25 Then
                        _target = nearby(i)
                        Exit For
                    End If
                Next
            End If
            Patrol()
        ElseIf _target.GetSector() IsNot GetSector() Then
            ' If no route to the target's sector can be started, the target is dropped and a new
            ' one may be chosen on a later update.
            If Not TryHeadToSector(_target.GetSector()) Then
                _target = Nothing
            End If
        Else
            ' The stopping distance grows with the target's size: a bounds radius of 20 gives 30.
            ArriveAt(_target.GetPosition(), _target.GetModelInstance().GetBounds().GetRadius() * 1.5F)
        End If

        MyBase.UpdateIdleMotion()
    End Sub
End Class
