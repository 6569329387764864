''' <summary>
''' Keeps an ordered list of UiPanel objects tied to one DebugDrawGame host: Create builds a panel
''' from that host, while Add and Set throw unless the incoming panel's GetHost() is the same
''' instance as _host.
''' </summary>
<Reflection.DefaultMember("Item")>
Friend NotInheritable Class HandleList

    Public _host As DebugDrawGame

    Private _panels As New List(Of UiPanel)

    Public Sub New(ByVal host As DebugDrawGame)
        _host = host
    End Sub

    Public Function Create() As UiPanel
        Dim newItem As New UiPanel(_host)
        _panels.Add(newItem)

        Return newItem
    End Function

    ''' <summary>
    ''' Duplicates are not checked, so one panel can be added twice and Remove then drops only its
    ''' first occurrence.
    ''' </summary>
    Public Function Add(ByVal Old As UiPanel) As UiPanel
        If Old.GetHost() IsNot _host Then Throw New Exception(StringResolver.Lookup(1016173194))

        _panels.Add(Old)
        Return Old
    End Function

    ''' <summary>
    ''' Later panels shift down one index; an out-of-range Index throws from the List before
    ''' anything is removed.
    ''' </summary>
    Public Function TakeAt(ByVal Index As Integer) As UiPanel
        '// Remove the item and return it
        Dim oldItem As UiPanel = _panels.Item(Index)
        _panels.RemoveAt(Index)
        Return oldItem
    End Function

    Public Function Remove(ByVal Old As UiPanel) As Boolean
        '// Remove the specified item
        Return _panels.Remove(Old)
    End Function

    Public Sub Clear()
        _panels.Clear()
    End Sub

    Public Function [Get](ByVal Index As Integer) As UiPanel
        Return _panels.Item(Index)
    End Function

    Public Sub [Set](ByVal Index As Integer, ByVal value As UiPanel)
        If value.GetHost() IsNot _host Then Throw New Exception(StringResolver.Lookup(1016173194))
        _panels(Index) = value
    End Sub

    Public Function GetLevel() As DebugDrawGame
        Return _host
    End Function

End Class
