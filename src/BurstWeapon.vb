' Drives an entity that patrols until it finds the closest opponent in its region, then stops,
' turns toward it and fires three-shot bursts that cost it health. Create refuses to build one
' when the entity list is full. _fireCooldown is shared by both update overrides and spaces the
' bursts.
Imports Microsoft.Xna.Framework

Friend NotInheritable Class BurstWeapon
    Inherits LinkedEntity

    ''' <summary>
    ''' Counts ticks until the next burst may fire. FireBurst sets it to 200, and each of the two
    ''' update overrides decrements it.
    ''' </summary>
    Private _fireCooldown As Integer

    Private Sub New(ByVal gameWorld As World, ByVal location As Vector3, ByVal spawn As SpawnInfo)
        Initialize(gameWorld, location, SpawnData.SpawnKind17, spawn)
    End Sub

    Friend Shared Function Create(ByVal gameWorld As World, ByVal location As Vector3, ByVal spawn As SpawnInfo) As BurstWeapon
        ' Returns Nothing instead of constructing when the world's entity list is full, so callers
        ' must check the result.
        If gameWorld.Entities.IsFull() Then Return Nothing
        Return New BurstWeapon(gameWorld, location, spawn)
    End Function

    Protected Overrides Sub OnPostUpdate()
        If _fireCooldown > 0 Then _fireCooldown -= 1
        MyBase.OnPostUpdate()
    End Sub

    Protected Overrides Sub UpdateIdleMotion()
        If _fireCooldown > 0 Then _fireCooldown -= 1
        ValidateTarget(_linkedEntity)
        If _linkedEntity Is Nothing Then
            If IsCurrentWorldIndex() Then
                Dim potentialTargets As IList(Of SpaceObject) = World.Entities.GetOpponents(GetCurrentRegion())
                TryFindClosest(potentialTargets, _linkedEntity)
            End If
            Patrol()
            Return
        End If
        SetThrustForward(0.0F)
        Turn(_linkedEntity.GetPosition())
        ' Health must stay above the cost of one shot. The check is made only once per burst, so
        ' the three shots can still remove up to three times SpawnKind11._maxHealth.
        If _fireCooldown <= 0 AndAlso GetHealth() > SpawnData.SpawnKind11._maxHealth Then
            FireBurst()
        End If
    End Sub

    Private Sub FireBurst()
        Dim slackDistance As Single = GetForwardSpeed() + 1536.0F
        Dim acceleration As Single = 16.0F
        For shot As Integer = 0 To 2
            Dim fired As Projectile = Projectile.Create(World, Me, GetPosition(), Vector3.Normalize(GetForwardVector() * 300.0F + VectorMath.RandomDirection(World.Random)), slackDistance, False, acceleration)
            If fired IsNot Nothing Then
                AdjustHealth(-SpawnData.SpawnKind11._maxHealth, StringResolver.Lookup(1016150838))
            End If
        Next
        _fireCooldown = 200
    End Sub
End Class
