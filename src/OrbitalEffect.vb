Imports Microsoft.Xna.Framework 'Used for Vector3 and Matrix Objects

''' <summary>
''' Effect that follows its linked object with two counter-rotating parts.
''' </summary>
''' <remarks></remarks>
Friend NotInheritable Class OrbitalEffect
    Inherits LinkedEntity

    ''' <summary>
    ''' Offset used when seeking the linked object.
    ''' </summary>
    Private _leadOffset As Vector3

    ''' <summary>
    ''' Angle of the rotating parts.
    ''' </summary>
    ''' <remarks></remarks>
    Private _spin As Single

#Region "Creation"

    Private Sub New(ByVal gameWorld As World, ByVal location As Vector3, ByVal spawn As SpawnInfo)
        Initialize(gameWorld, location, SpawnData.SpawnKind09, spawn)
        ' The offset is picked once at creation and scaled by 1000, so each effect keeps its own
        ' approach offset.
        _leadOffset = VectorMath.RandomDirection(World.Random) * 1000.0F
    End Sub

    Friend Shared Function Create(ByVal gameWorld As World, ByVal location As Vector3, ByVal spawn As SpawnInfo) As OrbitalEffect
        If gameWorld.Entities.IsFull() Then
            Return Nothing
        End If
        Return New OrbitalEffect(gameWorld, location, spawn)
    End Function

#End Region

#Region "SpaceObject Overrides"

    Protected Overrides Sub UpdateIdleMotion()
        ' Seeking happens only while the target reports Tracking, and the spin continues either
        ' way.
        If TrackTarget(_linkedEntity, False) = MoveResult.TargetValid Then
            SeekWithLead(_linkedEntity.GetPosition(), _leadOffset)
        End If

        ' At 0.1 radians per update a full turn takes about 63 updates.
        _spin += 0.1F
        If _spin > 6.28F Then
            _spin -= 6.28F
        End If

        MyBase.UpdateIdleMotion()
    End Sub

    Protected Overrides Sub DrawSegment(ByVal index As Integer, ByVal culler As FrustumCuller)
        'Both parts turn in opposite directions
        Select Case index
            Case 0
                MyBase.DrawPart(index, Matrix.CreateRotationZ(_spin) * GetDrawTransform(), culler)
            Case 1
                MyBase.DrawPart(index, Matrix.CreateRotationZ(-_spin) * GetDrawTransform(), culler)
        End Select
    End Sub

#End Region

End Class
