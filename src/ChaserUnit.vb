Imports Microsoft.Xna.Framework 'Used for Vector3 and Matrix Objects

''' <summary>
''' Unit that stays with its shooter while it lives, and otherwise chases a target of its own.
''' </summary>
Friend NotInheritable Class ChaserUnit
    Inherits LinkedEntity

    ''' <summary>
    ''' Shooter the unit stays with
    ''' </summary>
    Private _shooter As SpinningShooter

    ''' <summary>
    ''' Offset used when seeking the target
    ''' </summary>
    Private _leadOffset As Vector3

#Region "Creation"

    ''' <summary>
    ''' Sets up the unit by calling Initialize
    ''' </summary>
    Private Sub New(ByVal gameWorld As World, ByVal location As Vector3, ByVal spawn As SpawnInfo, ByVal shooter As SpinningShooter)
        Initialize(gameWorld, location, SpawnData.SpawnKind26, spawn)
        ' Chosen once at creation and scaled by 2500.
        _leadOffset = VectorMath.RandomDirection(World.Random) * 2500.0F
        _shooter = shooter
    End Sub

    ''' <summary>
    ''' Spawner for the unit
    ''' </summary>
    Friend Shared Function Create(ByVal gameWorld As World, ByVal location As Vector3, ByVal spawn As SpawnInfo, ByVal shooter As SpinningShooter) As ChaserUnit
        If gameWorld.Entities.IsFull() Then
            Return Nothing
        End If
        Return New ChaserUnit(gameWorld, location, spawn, shooter)
    End Function

#End Region

    ''' <summary>
    ''' Returns the shooter, forgetting it once it is no longer alive.
    ''' </summary>
    Friend Function GetTarget() As SpinningShooter
        ' A dead shooter is forgotten for good, so the unit stays in chase mode from then on.
        If _shooter IsNot Nothing AndAlso Not _shooter.IsAlive() Then
            _shooter = Nothing
        End If
        Return _shooter
    End Function

#Region "SpaceObject Overrides"
    Protected Overrides Sub UpdateIdleMotion()
        If GetTarget() Is Nothing Then
            ' Without a shooter the linked entity is refreshed. A new one is searched for only
            ' when IsCurrentWorldIndex is true.
            TryFindPriorityTarget(True, _linkedEntity)
            If _linkedEntity Is Nothing Then
                If IsCurrentWorldIndex() Then
                    TryFindTarget(True, _linkedEntity)
                End If
            Else
                SeekWithLead(_linkedEntity.GetPosition(), _leadOffset)
            End If
        Else
            ' Passes twice the shooter's transformed bounding radius, so a radius of 50 gives 100.
            ArriveAt(_shooter.GetPosition(), GetTarget().GetModelInstance().GetBounds().GetWorldRadius() * 2.0F)
        End If

        MyBase.UpdateIdleMotion()
    End Sub
#End Region

    Friend Sub ClearTarget()
        ' The next update then switches to chasing.
        _shooter = Nothing
    End Sub

End Class
