Option Strict On
Option Explicit On
Option Infer On

Imports Microsoft.Xna.Framework
Imports Microsoft.Xna.Framework.Graphics

''' <summary>
''' Moves forward and, once it is farther than the vortex radius from _cobe, turns into a vortex
''' when any non-projectile object comes near.
''' </summary>
Friend NotInheritable Class ChaseBehavior
  Inherits SpaceObject
  Private _cobe As SpaceObject
  Private _typeId As Integer
  Private _radius As Integer
  Private Sub New(ByVal world As World, ByVal center As Vector3, ByVal facing As Vector3, ByVal archetype As SpawnInfo, ByVal cobe As SpaceObject, ByVal radius As Integer, ByVal typeId As Integer)
    _cobe = cobe
    _typeId = typeId
    _radius = radius
    Call Initialize(world, center, SpawnData.SpawnKind12, archetype)
    Call SetOrientation(RotationHelper.RotationToward(facing))
    Call SetHealth(typeId, StringResolver.Lookup(1016147012))
  End Sub
  Friend Shared Function TryCreate(ByVal world As World, ByVal center As Vector3, ByVal facing As Vector3, ByVal archetype As SpawnInfo, ByVal cobe As SpaceObject, ByVal radius As Integer, ByVal typeId As Integer) As ChaseBehavior
    ' Returns Nothing when world.fhs.eut() is true, so callers must check the result.
    If world.Entities.IsFull() Then
      Return Nothing
    Else
      Return New ChaseBehavior(world, center, facing, archetype, cobe, radius, typeId)
    End If
  End Function
  ''' <summary>
  ''' Maximum health is typeId, which is the same value the constructor passes to SetHealth.
  ''' </summary>
  Friend Overrides Function GetMaxHealth() As Integer
    Return _typeId
  End Function
  Protected Overrides Sub UpdateIdleMotion()
    Call SetThrustForward(1)
    Dim rad As Single = Vortex.ComputeRadius(GetHealth(), _radius)

    ' No conversion happens within rad of _cobe. For example, a rad of 200 means checks start only
    ' beyond 200, with a trigger radius of 50.
    If Vector3.DistanceSquared(GetPosition(), _cobe.GetPosition()) > rad * rad Then
      Dim actorsChk As IList(Of SpaceObject)
      If GetSector() Is Nothing Then
        actorsChk = World.Unsectored.GetOpponents(GetCurrentRegion())
      Else
        actorsChk = GetSector()._occupants.GetOpponents(GetCurrentRegion())
      End If

      Dim sphere As Single = Vortex.ComputeRadius(GetHealth(), _radius) * 0.25F

      For i As Integer = 0 To actorsChk.Count - 1
        If TypeOf actorsChk(i) Is Projectile Then Continue For
        ' Returns after converting, so the base idle motion does not run on that update.
        If Vector3.DistanceSquared(GetPosition(), actorsChk(i).GetPosition()) < sphere * sphere Then Persuade() : Return
      Next
    End If

    Call MyBase.UpdateIdleMotion()
  End Sub
  Protected Overrides Function GetBaseColor() As Color
    Return Definition._tint
  End Function
  Private Sub Persuade()
    ' The vortex receives the current health, so it must be spawned before health is set to zero.
    Call Vortex.Spawn(GetWorld(), GetPosition(), GetHealth(), _radius, _cobe)
    Call SetHealth(0, StringResolver.Lookup(1016147045))
    If TypeOf _cobe Is PlayerShip Then CType(_cobe, PlayerShip).Record.AddVortexesBuilt()
  End Sub
  Protected Overrides Function GetCollisionDamage(ByVal actor As SpaceObject) As Integer
    ' Collisions deal no damage here, and any collision causes a conversion instead.
    Return 0
  End Function
  Protected Overrides Sub ApplyCollisionDamage(ByVal actor As SpaceObject, ByVal md As Integer, ByVal prev As SpaceObject)
    Call Persuade()
  End Sub
End Class
