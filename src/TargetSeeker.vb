' An AI unit that works inside a sector. On each idle step it either serves a claimed MoveOrder,
' chases a chosen opponent, or patrols. It moves to its order's owner or its target and latches on
' when their bounds overlap. Once tethered it heads to the order's position or to the sector's
' position. Claimed orders move from World.PendingOrders to World.ActiveOrders and leave through
' ReleaseOrder, which also runs on death or when the order's owner or target dies.
Imports Microsoft.Xna.Framework

Friend NotInheritable Class TargetSeeker
    Inherits SpaceObject
    Private Sub New(ByVal world_ As World, ByVal pos_ As Vector3, ByVal spawn_ As SpawnInfo)
        Me.Initialize(world_, pos_, SpawnData.SpawnKind13, spawn_)
    End Sub
    Friend Shared Function Create(ByVal world_ As World, ByVal pos_ As Vector3, ByVal spawn_ As SpawnInfo) As TargetSeeker
        If (world_.Entities.IsFull) Then
            Return Nothing
        End If
        Return New TargetSeeker(world_, pos_, spawn_)
    End Function

    Protected Overrides Sub OnDeath()
        If (_order IsNot Nothing) Then ReleaseOrder()
    End Sub

    Protected Overrides Sub OnPostUpdate()
        If (_order IsNot Nothing) Then
            If (_order.Owner.IsAlive = False OrElse (_order.Target IsNot Nothing AndAlso _order.Target.IsAlive = False)) Then
                ReleaseOrder()
            End If
        End If

        MyBase.OnPostUpdate()
    End Sub

    Protected Overrides Sub UpdateIdleMotion()
        ' Without a sector the seeker only looks for one and skips the base idle motion.
        If (GetSector Is Nothing) Then
            SeekNearestSector()
            Return
        End If

        If (_order Is Nothing AndAlso _target Is Nothing) Then
            If (GetTether IsNot Nothing) Then Release(False)

            If (GetSector IsNot Nothing) Then
                ' Order first, then target, then patrol. A pending order is claimed when possible;
                ' otherwise only about 5% of steps try FindTarget. Patrol runs when both fail, and
                ' none of this runs unless IsCurrentWorldIndex is true.
                If (IsCurrentWorldIndex AndAlso _
                    ((World.PendingOrders.Count <= 0 OrElse ClaimNearestOrder() = False) AndAlso _
                    (World.Random.NextDouble > 0.05 OrElse FindTarget() = False))) Then
                    Patrol()
                End If
            Else
                SeekNearestSector()
            End If
        Else
            Dim tar_ As SpaceObject

            If (_order IsNot Nothing) Then
                If (_order.Owner.IsAlive) Then
                    tar_ = _order.Owner
                Else
                    ReleaseOrder()
                    Return
                End If
            Else
                ' A target that has died or has a path definition is dropped, and the step ends
                ' without base idle motion.
                If (_target.IsAlive = True AndAlso _target.GetPathDefinition Is Nothing) Then
                    tar_ = _target
                Else
                    _target = Nothing
                    Return
                End If
            End If

            If (GetTether Is Nothing) Then
                ' Latching is tried only when the bounding volumes overlap. Otherwise, or when
                ' latching fails, the seeker keeps moving closer.
                If (GetModelInstance.GetBounds.Overlaps(tar_.GetModelInstance.GetBounds)) Then
                    If (TryLatchOn(tar_) = False) Then MoveToward(tar_.GetPosition)
                Else
                    MoveToward(tar_.GetPosition)
                End If
            Else

                If (_order IsNot Nothing) Then 'tracking a remote AI
                    MoveToward(_order.GetPosition)
                    ' Release needs an exact match with the order's position.
                    If (GetPosition = _order.GetPosition) Then
                        Release(True)
                        ReleaseOrder()
                    End If
                Else
                    MoveToward(GetSector.GetPosition())
                End If
            End If
        End If

        MyBase.UpdateIdleMotion()
    End Sub

    Private Function ClaimNearestOrder() As Boolean
        Dim bestdistsq_ As Single = Single.MaxValue

        For i As Integer = 0 To World.PendingOrders.Count - 1

            'which are on our team...
            If (World.PendingOrders(i).Owner.GetSector Is GetSector AndAlso World.PendingOrders(i).Owner.GetTether IsNot Me) Then
                Dim distsq_ As Single = Vector3.DistanceSquared(GetPosition, World.PendingOrders(i).Owner.GetPosition)
                'the closest of them becomes a new candidate teammate
                If (distsq_ < bestdistsq_) Then
                    bestdistsq_ = distsq_
                    _order = World.PendingOrders(i)
                End If
            End If
        Next

        ' _order is Nothing on entry from UpdateIdleMotion, so a value here means an order was
        ' claimed.
        If (_order IsNot Nothing) Then
            World.PendingOrders.Remove(_order)
            World.ActiveOrders.Add(_order)

            Return True
        End If

        Return False
    End Function
    Private _order As MoveOrder
    Private _target As SpaceObject
    Private Function FindTarget() As Boolean
        Dim candidates_ As Collections.Generic.IList(Of SpaceObject) = GetSector._occupants.GetOpponents(GetCurrentRegion)
        For i As Integer = 0 To candidates_.Count - 1
            If (candidates_(i).GetPathDefinition Is Nothing) Then
                _target = candidates_(i)
                ' Player ships with a score of zero or less are skipped. The first other opponent
                ' without a path definition is taken.
                If (TypeOf (_target) Is PlayerShip) Then If (DirectCast(_target, PlayerShip).Record.Score <= 0) Then Continue For
                Return True
            End If
        Next

        _target = Nothing
        Return False
    End Function

    Private Sub ReleaseOrder()
        World.ActiveOrders.Remove(_order)
        ' Release is called only on an order that is not already free.
        If (_order.IsFree = False) Then _order.Release()
        _order = Nothing
    End Sub
End Class
