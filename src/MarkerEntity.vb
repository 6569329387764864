Imports Microsoft.Xna.Framework

Friend NotInheritable Class MarkerEntity
    Inherits SpaceObject
    ''' <summary>
    ''' Owner inventory is stored once in the constructor and only read back through GetOwner.
    ''' </summary>
    Private _owner As PlayerShip.Inventory2
    ''' <summary>
    ''' Being private, the constructor is reached only through CreateIfAllowed, which checks entity
    ''' capacity first.
    ''' </summary>
    Private Sub New(ByVal world As World, ByVal Location As Vector3, ByVal Spawn As SpawnInfo, ByVal Owner As PlayerShip.Inventory2)
        ' The base setup runs with the fixed kind SpawnKind29 before the owner is stored.
        Initialize(world, Location, SpawnData.SpawnKind29, Spawn)
        _owner = Owner
    End Sub
    ''' <summary>
    ''' Returns Nothing when world.fhs.eut() is true, so callers must handle a missing marker.
    ''' </summary>
    Friend Shared Function CreateIfAllowed(ByVal world As World, ByVal Location As Vector3, ByVal Spawn As SpawnInfo, ByVal Owner As PlayerShip.Inventory2) As MarkerEntity
        ' When the entity list is full, no marker is made and Nothing is returned.
        If world.Entities.IsFull() Then Return Nothing
        Return New MarkerEntity(world, Location, Spawn, Owner)
    End Function
    Friend Function GetOwner() As PlayerShip.Inventory2
        Return _owner
    End Function
End Class
