Imports Microsoft.Xna.Framework

''' <summary>
''' Unit that holds its target under a beam: within 5000 units it stops, faces the target and
''' drains 1 health from it on every update. Without a target it stays with its source while that
''' lives, and patrols otherwise.
''' </summary>
Friend NotInheritable Class Beam
    Inherits LinkedEntity

    ''' <summary>
    ''' The object that made the beam; Nothing when it was summoned without one.
    ''' </summary>
    Private _source As SpaceObject

    Private Sub New(ByVal gameWorld As World, ByVal position As Vector3, ByVal spawn As SpawnInfo, ByVal source As SpaceObject)
        Initialize(gameWorld, position, SpawnData.SpawnKind03, spawn)
        _source = source
    End Sub

    ''' <summary>
    ''' Returns Nothing when the entity list is full, so callers must check the result.
    ''' </summary>
    Friend Shared Function Create(ByVal gameWorld As World, ByVal position As Vector3, ByVal spawn As SpawnInfo, ByVal source As SpaceObject) As Beam
        If gameWorld.Entities.IsFull Then Return Nothing
        Return New Beam(gameWorld, position, spawn, source)
    End Function

    Protected Overrides Sub UpdateIdleMotion()
        ' A dead source is forgotten for good.
        If _source IsNot Nothing AndAlso Not _source.IsAlive() Then _source = Nothing

        Select Case TrackTarget(_linkedEntity, True)
            Case MoveResult.TargetValid
                ' 25,000,000 is 5000 squared.
                Dim distanceSq As Single = Vector3.DistanceSquared(GetPosition(), _linkedEntity.GetPosition())
                If distanceSq > 25000000.0F Then
                    MoveToward(_linkedEntity.GetPosition())
                Else
                    SetThrustForward(0.0F)
                    Turn(_linkedEntity.GetPosition())
                    ' The drain goes through ApplyDamage with this beam as the attacker, so the
                    ' health taken flies back to it. The lightning has one segment per 512 units.
                    World.Particles.EmitWithDrift(GetPosition(), VectorMath.Direction(GetPosition(), _linkedEntity.GetPosition()), 512.0F, GetTintColor(), True, CInt(Fix(Math.Sqrt(distanceSq) / 512.0F)))
                    _linkedEntity.ApplyDamage(1, Me, 64.0F, GetDefinitionData().GetName())
                End If
            Case MoveResult.NoTarget, MoveResult.TargetLost
                If _source IsNot Nothing Then
                    ArriveAt(_source.GetPosition(), GetFormationSpacing(Me, _source))
                Else
                    Patrol()
                End If
        End Select
        MyBase.UpdateIdleMotion()
    End Sub
End Class
