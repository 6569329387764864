' Movement order that sends an owner either to a fixed point or after another object. Instances
' come from a shared pool through the two factories and return to it through Release, which marks
' them free.
Imports Microsoft.Xna.Framework

Friend NotInheritable Class MoveOrder
    Private _owner As SpaceObject
    Private _VectorDestination As Vector3
    Private _PointerDestination As SpaceObject
    Private _empty As Boolean = True

    Private Shared knownValues As New ObjectPool2(Of MoveOrder)

    Friend Shared Function CreateFromPosition(ByVal owner As SpaceObject, ByVal destination As Vector3) As MoveOrder
        ' Each factory writes every field, so a reused pooled instance carries no destination from
        ' an earlier order.
        Dim order As MoveOrder = knownValues.Add()
        order._owner = owner
        order._VectorDestination = destination
        order._PointerDestination = Nothing
        order._empty = False
        Return order
    End Function

    Friend Shared Function CreateFromTarget(ByVal owner As SpaceObject, ByVal target As SpaceObject) As MoveOrder
        Dim order As MoveOrder = knownValues.Add()
        order._owner = owner
        order._VectorDestination = Vector3.Zero
        order._PointerDestination = target
        order._empty = False
        Return order
    End Function

    ''' <summary>
    ''' _empty is set after removal so that IsFree reports True once the order is back in the pool.
    ''' </summary>
    Friend Sub Release()
        knownValues.Remove(Me)
        _empty = True
    End Sub

    Friend Function IsFree() As Boolean
        Return _empty
    End Function

    Friend Function Owner() As SpaceObject
        Return _owner
    End Function

    Friend Function Target() As SpaceObject
        Return _PointerDestination
    End Function

    Friend Function GetPosition() As Vector3
        ' A target takes priority over the stored vector and is read live on every call, so the
        ' destination follows a moving target.
        If _PointerDestination IsNot Nothing Then Return _PointerDestination.GetPosition()
        Return _VectorDestination
    End Function
End Class
