' Ship entity that links with others of its type into leader/follower chains. On each idle update
' it does one of three things: it seeks a sector, it follows its leader, or, as a chain root, it
' tries to attach to another chain's tail before hunting or patrolling. Both ends of a link store
' it, and each end drops the link lazily once the linked member is no longer alive.
Imports Microsoft.Xna.Framework

Friend NotInheritable Class SquadMember : Inherits LinkedEntity
    Private _leader As SquadMember
    Private _follower As SquadMember

    Private Sub New(ByVal world As World, ByVal position As Vector3, ByVal info As SpawnInfo)
        Initialize(world, position, SpawnData.SpawnKind04, info)
    End Sub

    Friend Shared Function Create(ByVal world As World, ByVal position As Vector3, ByVal info As SpawnInfo) As SquadMember
        ' Returns Nothing instead of constructing when the world's entity collection is full.
        If world.Entities.IsFull() Then Return Nothing

        Return New SquadMember(world, position, info)
    End Function

    Protected Overrides Sub UpdateIdleMotion()
        If GetSector() Is Nothing AndAlso GetRoot() Is Me Then
            SeekNearestSector()
            Return
        ElseIf Leader() IsNot Nothing Then
            ' Compares the squared distance with the squared world radius, which avoids a square
            ' root; inside that radius, thrust stops.
            If Vector3.DistanceSquared(Leader().GetPosition(), GetPosition()) > GetModelInstance().GetBounds().GetWorldRadius() * GetModelInstance().GetBounds().GetWorldRadius() Then
                Orientation = RotationHelper.RotationBetween(GetPosition(), Leader().GetPosition())
                ForwardSpeed = Definition._range * 2.0F

                SetThrustForward(1.0F)
            Else
                SetThrustForward(0.0F)
            End If
        Else
            ' Reaching this branch means Leader() is Nothing, so this member is its own root and
            ' the first branch has already ensured a sector. Only a lone member tries to join; it
            ' attaches to a tail whose chain is shorter than 5, so the joined chain has at most 5
            ' members.
            If GetChainLength() <= 1 Then
                Dim candidates As IList(Of SpaceObject) = GetSector()._occupants.GetByFaction(GetCurrentRegion())
                For i As Integer = 0 To candidates.Count - 1
                    If TypeOf candidates(i) Is SquadMember AndAlso candidates(i) IsNot Me Then
                        Dim other As SquadMember = CType(candidates(i), SquadMember)
                        If other.Follower() Is Nothing AndAlso other.GetChainLength() < 5 Then
                            SetLeader(other)
                            other.SetFollower(Me)
                            ' Once attached, the method returns before the base idle update runs.
                            Return
                        End If
                    End If
                Next
            End If

            If ForwardSpeed > Definition._range Then ForwardSpeed = Definition._range

            TryFindPriorityTarget(False, _linkedEntity)
            If _linkedEntity IsNot Nothing Then
                ' Chains shorter than four use ArriveAt, and longer chains use MoveToward.
                If GetChainLength() < 4 Then
                    ArriveAt(_linkedEntity.GetPosition(), 3000.0F)
                Else
                    MoveToward(_linkedEntity.GetPosition())
                End If
            Else
                If IsCurrentWorldIndex() Then TryFindTarget(False, _linkedEntity)
                Patrol()
            End If
        End If

        MyBase.UpdateIdleMotion()
    End Sub

    Public Function Leader() As SquadMember
        If _leader Is Nothing Then Return Nothing
        ' A dead leader is cleared here, so from then on this member is the root of its own chain.
        If Not _leader.IsAlive() Then _leader = Nothing
        Return _leader
    End Function

    Public Sub SetLeader(ByVal member As SquadMember)
        _leader = member
    End Sub

    Public Function Follower() As SquadMember
        If _follower Is Nothing Then Return Nothing
        If Not _follower.IsAlive() Then _follower = Nothing
        Return _follower
    End Function

    Public Sub SetFollower(ByVal member As SquadMember)
        _follower = member
    End Sub

    Public Function GetRoot() As SquadMember
        Dim current As SquadMember = Me
        Do
            If current.Leader() Is Nothing Then Exit Do
            current = current.Leader()
        Loop

        Return current
    End Function

    Public Function GetChainLength() As Integer
        ' Counting starts at the root and follows follower links, so every member of one chain
        ' reports the same length.
        Dim current As SquadMember = GetRoot()
        Dim length As Integer = 0
        Do
            length += 1
            If current.Follower() Is Nothing Then Exit Do
            current = current.Follower()
        Loop

        Return length
    End Function
End Class
