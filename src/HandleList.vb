''' <summary>
''' Ordered list of UI panels that must all be hosted by the same game.
''' </summary>
<Reflection.DefaultMember("Item")>
Friend NotInheritable Class HandleList

    Public _level As DebugDrawGame

    Private MyHash As New List(Of UiPanel)

    Public Sub New(ByVal Map As DebugDrawGame)
        _level = Map
    End Sub

    Public Function Create() As UiPanel
        Dim newItem As New UiPanel(_level)
        MyHash.Add(newItem)

        Return newItem
    End Function

    Public Function Add(ByVal Old As UiPanel) As UiPanel
        ' Panels from another game are rejected. The same panel can still be added twice.
        If Old.GetHost() IsNot _level Then Throw New Exception(StringResolver.Lookup(1016173194))

        MyHash.Add(Old)
        Return Old
    End Function

    ''' <summary>
    ''' An index out of range throws, and later items shift down by one.
    ''' </summary>
    Public Function TakeAt(ByVal Index As Integer) As UiPanel
        '// Remove the item and return it
        Dim oldItem As UiPanel = MyHash.Item(Index)
        MyHash.RemoveAt(Index)
        Return oldItem
    End Function

    ''' <summary>
    ''' Only the first match is removed; returns False if the panel is absent.
    ''' </summary>
    Public Function Remove(ByVal Old As UiPanel) As Boolean
        '// Remove the specified item
        Return MyHash.Remove(Old)
    End Function

    Public Sub Clear()
        MyHash.Clear()
    End Sub

    Public Function [Get](ByVal Index As Integer) As UiPanel
        Return MyHash.Item(Index)
    End Function

    Public Sub [Set](ByVal Index As Integer, ByVal value As UiPanel)
        ' Same host rule as Add; Index must already exist.
        If value.GetHost() IsNot _level Then Throw New Exception(StringResolver.Lookup(1016173194))
        MyHash(Index) = value
    End Sub

    Public Function GetLevel() As DebugDrawGame
        Return _level
    End Function

End Class
