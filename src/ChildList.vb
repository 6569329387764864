<Reflection.DefaultMember("Item")>
Public NotInheritable Class ChildList
    Public ReadOnly Owner As Widget

    Private links As New List(Of Widget)

    Friend Sub New(parent As Widget)
        Me.Owner = parent
    End Sub

    ''' <summary>
    ''' Adds a child and joins it to the owner's group.
    ''' </summary>
    Public Sub Add(toAdd As Widget)
        links.Add(toAdd)
        ' The list does not check for duplicates, so a widget added twice appears twice.
        toAdd.JoinGroupOf(Me.Owner)
    End Sub

    ''' <summary>
    ''' Removes a child and returns whether it was removed.
    ''' </summary>
    Public Function Remove(toRemove As Widget) As Boolean
        ' The search runs from the end, so only the last occurrence of a duplicated widget is
        ' removed.
        For i = links.Count - 1 To 0 Step -1
            If links(i) Is toRemove Then
                RemoveAt(i)
                Return True
            End If
        Next i
        Return False
    End Function

    ''' <summary>
    ''' Removes the child at the given index and takes it out of the owner's group.
    ''' </summary>
    Public Sub RemoveAt(index As Integer)
        ' The widget leaves the group before it leaves the list. An out-of-range index throws
        ' here, before anything changes.
        links(index).JoinGroupOf(Nothing)
        links.RemoveAt(index)
    End Sub

    ''' <summary>
    ''' Removes all children.
    ''' </summary>
    Public Sub Clear()
        While links.Count > 0
            ' Every child goes through RemoveAt, so each one also leaves the owner's group.
            RemoveAt(0)
        End While
    End Sub

    ''' <summary>
    ''' Returns the number of children.
    ''' </summary>
    Public Function GetCount() As Integer
        Return links.Count
    End Function

    ''' <summary>
    ''' Returns the child at a given index.
    ''' </summary>
    Public Function GetChild(index As Integer) As Widget
        Return links(index)
    End Function

    ''' <summary>
    ''' Passes the given input to every child.
    ''' </summary>
    Public Sub UpdateAll(input As InputEvent)
        For i = 0 To links.Count - 1
            links(i).HandleMouse(input)
        Next i
    End Sub

    ''' <summary>
    ''' Hands all children to the control group.
    ''' </summary>
    Public Sub SaveAll()
        ControlGroup.Save(links)
    End Sub

    ''' <summary>
    ''' Clears the neighbour links of every child.
    '''</summary>
    Public Sub DetachAll()
        For i = 0 To links.Count - 1
            ' Children stay in the list and in the group; only their neighbour links are cleared.
            links(i).SetUp(Nothing)
            links(i).SetRight(Nothing)
            links(i).SetDown(Nothing)
            links(i).SetLeft(Nothing)
        Next i
    End Sub
End Class
