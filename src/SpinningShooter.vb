' Makes a fading enemy whose two parts spin in opposite directions. It spends its own health to
' spawn chaser units. Each time OnTargetLost runs, it advances the spin angle and counts down a
' spawn timer. When the timer runs out it spawns one chaser, and if ten or more chasers are
' chasing it, it clears all their targets. It then steers toward its target or the nearest sector.
' When the fade completes, it spawns a ring of chasers around itself.
Imports Microsoft.Xna.Framework

Friend NotInheritable Class SpinningShooter
    Inherits FadingObject
    ''' <summary>
    ''' The spin angle in radians read by DrawSegment. It is kept between 0 and 6.28.
    ''' </summary>
    Private _angle As Single
    ''' <summary>
    ''' Counts down calls to OnTargetLost. It starts at 0, so the first call spawns at once.
    ''' </summary>
    Private _spawnTimer As Integer
    Private Sub New(ByVal ID As Integer, ByVal Ship As Ship, ByVal Index As Integer, ByVal Spawn As SpawnInfo)
        MyBase.New(SpawnData.SpawnKind22, ID, Ship, Index, Spawn)
    End Sub
    Public Shared Function Create(ByVal ID As Integer, ByVal Ship As Ship, ByVal Index As Integer, ByVal Spawn As SpawnInfo) As SpinningShooter
        Return New SpinningShooter(ID, Ship, Index, Spawn)
    End Function
    Protected Overrides Sub OnFadeComplete()
        SpawnRing()
        MyBase.OnFadeComplete()
    End Sub
    Private Sub SpawnRing()
        ' At most nine chasers. Each is paid for by subtracting its health from this object's
        ' health, and spawning stops once health is no longer above the chaser kind's maximum. For
        ' example, health 500, maximum 100 and chasers at 100 give four spawns (500, 400, 300,
        ' 200, then 100).
        For i As Integer = 0 To 8
            If GetHealth() > SpawnData.SpawnKind26._maxHealth Then
                ' Each ring chaser is placed 64 units from the centre in a random direction.
                Dim AC As ChaserUnit = ChaserUnit.Create(World, GetPosition() + VectorMath.RandomDirection(World.Random) * 64.0F, GetCurrentRegion(), Me)
                AdjustHealth(-AC.GetHealth(), StringResolver.Lookup(1016150197))
            End If
        Next
    End Sub
    Private Sub SpawnOne()
        If GetHealth() > SpawnData.SpawnKind26._maxHealth Then
            Dim AC As ChaserUnit = ChaserUnit.Create(World, GetPosition(), GetCurrentRegion(), Me)
            AdjustHealth(-AC.GetHealth(), StringResolver.Lookup(1016150197))
        End If
    End Sub
    Protected Overrides Sub OnTargetLost()
        _angle += 0.1F
        ' At 0.1 per call, one full turn takes about 63 calls.
        If _angle > 6.28F Then _angle -= 6.28F
        If _spawnTimer > 0 Then _spawnTimer -= 1
        If _spawnTimer <= 0 Then
            SpawnOne()
            _spawnTimer = 200
            Dim ChaserList As New List(Of ChaserUnit)
            Dim X As IList(Of SpaceObject) = World.Entities.GetOfKind(SpawnData.SpawnKind26)
            For i As Integer = 0 To X.Count - 1
                Dim DA As ChaserUnit = CType(X(i), ChaserUnit)
                If DA.GetTarget() Is Me Then
                    ChaserList.Add(DA)
                End If
            Next
            ' Once ten or more chasers target this object, every one of them has its target
            ' cleared.
            If (ChaserList.Count >= 10) Then
                For i As Integer = 0 To ChaserList.Count - 1
                    ChaserList(i).ClearTarget()
                Next
            End If

        End If

        If _target Is Nothing Then SeekNearestSector() Else SeekWithLead(_target.GetPosition(), _offset)

        MyBase.OnTargetLost()
    End Sub
    Protected Overrides Sub DrawSegment(ByVal Section As Integer, ByVal Culler As FrustumCuller)
        Select Case Section
            ' Each part rotates about Z by the angle, in opposite directions, before the draw
            ' transform is applied.
            Case 0 : DrawPart(0, Matrix.CreateFromYawPitchRoll(0.0F, 0.0F, -_angle) * GetDrawTransform(), Culler)
            Case 1 : DrawPart(1, Matrix.CreateFromYawPitchRoll(0.0F, 0.0F, _angle) * GetDrawTransform(), Culler)
        End Select
    End Sub
End Class
