Imports Microsoft.Xna.Framework

''' <summary>
''' The widgets among which one selection and keyboard navigation are shared. Selecting a member
''' deselects the others.
''' </summary>
Public NotInheritable Class ControlGroup
    Private ReadOnly _members As New List(Of Widget)

    Public Sub Add(ByVal widget As Widget)
        _members.Add(widget)
    End Sub

    Public Sub Remove(ByVal widget As Widget)
        _members.Remove(widget)
    End Sub

    Public Function Contains(ByVal widget As Widget) As Boolean
        Return _members.Contains(widget)
    End Function

    Public Function GetCount() As Integer
        Return _members.Count
    End Function

    Public Function GetItem(ByVal index As Integer) As Widget
        Return _members(index)
    End Function

    ''' <summary>
    ''' Sets the flags directly, so disabled members are deselected without the throw of
    ''' Widget.SetSelected.
    ''' </summary>
    Public Sub [Select](ByVal widget As Widget)
        For Each member As Widget In _members
            member.SetSelectedInternal(member Is widget)
        Next
    End Sub

    ''' <summary>
    ''' The first selected member, or Nothing.
    ''' </summary>
    Public Function GetSelected() As Widget
        For Each member As Widget In _members
            If member.IsSelected() Then Return member
        Next
        Return Nothing
    End Function

    Public Function IsInside(ByVal p As Point) As Boolean
        For Each member As Widget In _members
            If member.ContainsPoint(p) Then Return True
        Next
        Return False
    End Function

    ''' <summary>
    ''' Links the members again after their layout has changed.
    ''' </summary>
    Public Sub Refresh()
        Save(_members)
    End Sub

    ''' <summary>
    ''' Selects the first enabled member. With none, the selection stays as it is.
    ''' </summary>
    Public Sub ResetFocus()
        For Each member As Widget In _members
            If member.IsEnabled() Then
                [Select](member)
                Return
            End If
        Next
    End Sub

    ''' <summary>
    ''' Links each enabled widget to the nearest enabled one on each side, measured between centres:
    ''' another widget lies left or right when it is farther off sideways than up or down, else above
    ''' or below. Disabled widgets are neither linked nor linked to, because selecting one throws.
    ''' ChildList.DetachAll undoes the links.
    ''' </summary>
    Public Shared Sub Save(ByVal widgets As List(Of Widget))
        For Each widget As Widget In widgets
            If Not widget.IsEnabled() Then Continue For
            ' Indexed 0 left, 1 up, 2 right, 3 down, as Widget._neighbours.
            Dim nearest(3) As Widget
            Dim distances(3) As Single
            For Each other As Widget In widgets
                If other Is widget OrElse Not other.IsEnabled() Then Continue For
                Dim offset As Vector2 = other.GetCenter() - widget.GetCenter()
                Dim distance As Single = Vector2.DistanceSquared(other.GetCenter(), widget.GetCenter())
                Dim side As Integer
                If Math.Abs(offset.X) >= Math.Abs(offset.Y) Then
                    side = If(offset.X < 0, 0, 2)
                Else
                    side = If(offset.Y < 0, 1, 3)
                End If
                If nearest(side) Is Nothing OrElse distance < distances(side) Then
                    nearest(side) = other
                    distances(side) = distance
                End If
            Next
            widget.SetLeft(nearest(0))
            widget.SetUp(nearest(1))
            widget.SetRight(nearest(2))
            widget.SetDown(nearest(3))
        Next
    End Sub
End Class
