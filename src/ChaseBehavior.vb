Option Strict On
Option Explicit On
Option Infer On

Imports Microsoft.Xna.Framework
Imports Microsoft.Xna.Framework.Graphics

''' <summary>
''' Moves forward and, once it is farther than the vortex radius from _creator, turns into a vortex
''' when any non-projectile object comes near.
''' </summary>
Friend NotInheritable Class ChaseBehavior
  Inherits SpaceObject
  Private _creator As SpaceObject
  Private _strength As Integer
  Private _level As Integer
  Private Sub New(ByVal world As World, ByVal center As Vector3, ByVal facing As Vector3, ByVal spawn As SpawnInfo, ByVal creator As SpaceObject, ByVal level As Integer, ByVal strength As Integer)
    _creator = creator
    _strength = strength
    _level = level
    Call Initialize(world, center, SpawnData.SpawnKind12, spawn)
    Call SetOrientation(RotationHelper.RotationToward(facing))
    Call SetHealth(strength, StringResolver.Lookup(1016147012))
  End Sub
  Friend Shared Function TryCreate(ByVal world As World, ByVal center As Vector3, ByVal facing As Vector3, ByVal spawn As SpawnInfo, ByVal creator As SpaceObject, ByVal level As Integer, ByVal strength As Integer) As ChaseBehavior
    ' Returns Nothing when world.fhs.eut() is true, so callers must check the result.
    If world.Entities.IsFull() Then
      Return Nothing
    Else
      Return New ChaseBehavior(world, center, facing, spawn, creator, level, strength)
    End If
  End Function
  ''' <summary>
  ''' Maximum health is strength, which is the same value the constructor passes to SetHealth.
  ''' </summary>
  Friend Overrides Function GetMaxHealth() As Integer
    Return _strength
  End Function
  Protected Overrides Sub UpdateIdleMotion()
    Call SetThrustForward(1)
    Dim rad As Single = Vortex.ComputeRadius(GetHealth(), _level)

    ' No conversion happens within rad of _creator. For example, a rad of 200 means checks start only
    ' beyond 200, with a trigger radius of 50.
    If Vector3.DistanceSquared(GetPosition(), _creator.GetPosition()) > rad * rad Then
      Dim opponents As IList(Of SpaceObject)
      If GetSector() Is Nothing Then
        opponents = World.Unsectored.GetOpponents(GetCurrentRegion())
      Else
        opponents = GetSector()._occupants.GetOpponents(GetCurrentRegion())
      End If

      Dim sphere As Single = Vortex.ComputeRadius(GetHealth(), _level) * 0.25F

      For i As Integer = 0 To opponents.Count - 1
        If TypeOf opponents(i) Is Projectile Then Continue For
        ' Returns after converting, so the base idle motion does not run on that update.
        If Vector3.DistanceSquared(GetPosition(), opponents(i).GetPosition()) < sphere * sphere Then BecomeVortex() : Return
      Next
    End If

    Call MyBase.UpdateIdleMotion()
  End Sub
  Protected Overrides Function GetBaseColor() As Color
    Return Definition._tint
  End Function
  Private Sub BecomeVortex()
    ' The vortex receives the current health, so it must be spawned before health is set to zero.
    Call Vortex.Spawn(GetWorld(), GetPosition(), GetHealth(), _level, _creator)
    Call SetHealth(0, StringResolver.Lookup(1016147045))
    If TypeOf _creator Is PlayerShip Then CType(_creator, PlayerShip).Record.AddVortexesBuilt()
  End Sub
  Protected Overrides Function GetCollisionDamage(ByVal actor As SpaceObject) As Integer
    ' Collisions deal no damage here, and any collision causes a conversion instead.
    Return 0
  End Function
  Protected Overrides Sub ApplyCollisionDamage(ByVal actor As SpaceObject, ByVal md As Integer, ByVal prev As SpaceObject)
    Call BecomeVortex()
  End Sub
End Class
