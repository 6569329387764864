''' <summary>
''' Index of the SpaceObjects in one place: the whole world (World.Entities), the space outside every
''' star system (World.Unsectored) or one star system (StarSystem._occupants). Objects are looked up
''' by faction (the SpawnInfo they are filed under, compared by reference) and by kind (their
''' EmitterConfig). GetAll is a live read-only view; every other query returns a new list, so a
''' caller may kill or move the objects it walks without upsetting the walk.
''' </summary>
Friend NotInheritable Class OccupantIndex

    ''' <summary>
    ''' Where one object is filed. The kind is taken once, when the object is added, and the faction
    ''' follows ChangeRegion.
    ''' </summary>
    Private NotInheritable Class Entry
        Friend Slot As Integer
        Friend Kind As EmitterConfig
        Friend Faction As SpawnInfo
    End Class

    ''' <summary>
    ''' Zero or less means no limit, so IsFull is never True.
    ''' </summary>
    Private ReadOnly _capacity As Integer
    ''' <summary>
    ''' Every object, in the order they were added.
    ''' </summary>
    Private ReadOnly _all As New List(Of SpaceObject)
    Private ReadOnly _allView As System.Collections.ObjectModel.ReadOnlyCollection(Of SpaceObject)
    Private ReadOnly _entries As New Dictionary(Of SpaceObject, Entry)
    ''' <summary>
    ''' Factions are few, so they are kept in a list and matched with Is; a Nothing faction is a
    ''' bucket like any other.
    ''' </summary>
    Private ReadOnly _factions As New List(Of SpawnInfo)
    Private ReadOnly _factionMembers As New List(Of List(Of SpaceObject))
    Private ReadOnly _kindMembers As New Dictionary(Of EmitterConfig, List(Of SpaceObject))
    ''' <summary>
    ''' Slots given back by Remove. Add hands out the lowest of them before opening a new one, so
    ''' slot numbers stay below the most objects ever held at once.
    ''' </summary>
    Private ReadOnly _freeSlots As New SortedSet(Of Integer)
    Private _nextSlot As Integer

    Friend Sub New(ByVal capacity As Integer)
        _capacity = capacity
        _allView = _all.AsReadOnly()
    End Sub

    ''' <summary>
    ''' Files obj under its current region and its definition, and returns its slot number (the
    ''' number SpaceObject keeps as its world index). An object already held keeps its slot.
    ''' </summary>
    Friend Function Add(ByVal obj As SpaceObject) As Integer
        Dim entry As Entry = Nothing
        If _entries.TryGetValue(obj, entry) Then Return entry.Slot

        entry = New Entry
        If _freeSlots.Count > 0 Then
            entry.Slot = _freeSlots.Min
            _freeSlots.Remove(entry.Slot)
        Else
            entry.Slot = _nextSlot
            _nextSlot += 1
        End If
        entry.Kind = obj.GetDefinitionData()
        entry.Faction = obj.GetCurrentRegion()
        _entries.Add(obj, entry)
        _all.Add(obj)
        GetFactionMembers(entry.Faction, True).Add(obj)
        If entry.Kind IsNot Nothing Then GetKindMembers(entry.Kind, True).Add(obj)
        Return entry.Slot
    End Function

    ''' <summary>
    ''' An object that is not held is ignored, so a Remove from the wrong index does no harm.
    ''' </summary>
    Friend Sub Remove(ByVal obj As SpaceObject)
        Dim entry As Entry = Nothing
        If Not _entries.TryGetValue(obj, entry) Then Return

        _entries.Remove(obj)
        _all.Remove(obj)
        GetFactionMembers(entry.Faction, False).Remove(obj)
        If entry.Kind IsNot Nothing Then GetKindMembers(entry.Kind, False).Remove(obj)
        _freeSlots.Add(entry.Slot)
    End Sub

    ''' <summary>
    ''' Moves obj from the faction it was filed under (previous, which the index also remembers) to
    ''' its current region. An object that is not held is ignored.
    ''' </summary>
    Friend Sub ChangeRegion(ByVal previous As SpawnInfo, ByVal obj As SpaceObject)
        Dim entry As Entry = Nothing
        If Not _entries.TryGetValue(obj, entry) Then Return

        GetFactionMembers(entry.Faction, False).Remove(obj)
        entry.Faction = obj.GetCurrentRegion()
        GetFactionMembers(entry.Faction, True).Add(obj)
    End Sub

    ''' <summary>
    ''' True once the index holds its capacity; the entity factories then create nothing.
    ''' </summary>
    Friend Function IsFull() As Boolean
        Return _capacity > 0 AndAlso _all.Count >= _capacity
    End Function

    Friend Function Count() As Integer
        Return _all.Count
    End Function

    ''' <summary>
    ''' Every object, in the order they were added. The view follows later changes, so a caller that
    ''' kills while it walks copies it first (as StarSystem.Destroy does).
    ''' </summary>
    Friend Function GetAll() As IList(Of SpaceObject)
        Return _allView
    End Function

    ''' <summary>
    ''' The objects whose definition is kind, matched by reference.
    ''' </summary>
    Friend Function GetOfKind(ByVal kind As EmitterConfig) As IList(Of SpaceObject)
        Dim members As List(Of SpaceObject) = GetKindMembers(kind, False)
        If members Is Nothing Then Return New List(Of SpaceObject)
        Return New List(Of SpaceObject)(members)
    End Function

    ''' <summary>
    ''' GetOfKind cast to the class that every object of that kind is, such as PlayerShip for
    ''' SpawnKind02.
    ''' </summary>
    Friend Function GetByKind(Of T As SpaceObject)(ByVal kind As EmitterConfig) As IList(Of T)
        Dim result As New List(Of T)
        Dim members As List(Of SpaceObject) = GetKindMembers(kind, False)
        If members Is Nothing Then Return result
        For Each obj As SpaceObject In members
            result.Add(DirectCast(obj, T))
        Next
        Return result
    End Function

    ''' <summary>
    ''' The objects filed under faction.
    ''' </summary>
    Friend Function GetByFaction(ByVal faction As SpawnInfo) As IList(Of SpaceObject)
        Dim members As List(Of SpaceObject) = GetFactionMembers(faction, False)
        If members Is Nothing Then Return New List(Of SpaceObject)
        Return New List(Of SpaceObject)(members)
    End Function

    ''' <summary>
    ''' The objects filed under any other faction than faction.
    ''' </summary>
    Friend Function GetOpponents(ByVal faction As SpawnInfo) As IList(Of SpaceObject)
        Dim result As New List(Of SpaceObject)
        For i As Integer = 0 To _factions.Count - 1
            If _factions(i) IsNot faction Then result.AddRange(_factionMembers(i))
        Next
        Return result
    End Function

    Private Function GetFactionMembers(ByVal faction As SpawnInfo, ByVal create As Boolean) As List(Of SpaceObject)
        For i As Integer = 0 To _factions.Count - 1
            If _factions(i) Is faction Then Return _factionMembers(i)
        Next
        If Not create Then Return Nothing
        Dim members As New List(Of SpaceObject)
        _factions.Add(faction)
        _factionMembers.Add(members)
        Return members
    End Function

    Private Function GetKindMembers(ByVal kind As EmitterConfig, ByVal create As Boolean) As List(Of SpaceObject)
        Dim members As List(Of SpaceObject) = Nothing
        If kind Is Nothing Then Return Nothing
        If _kindMembers.TryGetValue(kind, members) OrElse Not create Then Return members
        members = New List(Of SpaceObject)
        _kindMembers.Add(kind, members)
        Return members
    End Function

End Class
