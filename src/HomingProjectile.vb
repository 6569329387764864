' Defines a projectile that spins as it moves, steering toward a random point around its sector's
' map field or toward an occupant within twice its own bounding radius. Create is the entry point
' and returns Nothing when the world's entity list is full. The constructor picks the aim offset
' once, and each idle update advances the spin and chooses the move target before handing over to
' the base motion.
Imports Microsoft.Xna.Framework

''' <summary>
''' A spinning projectile that homes in on nearby objects.
''' </summary>
Friend NotInheritable Class HomingProjectile
	Inherits SpaceObject
    Private spin As Single
    Private targetOffset As Vector3 = Vector3.Zero

    Private Sub New(owner As World, pos As Vector3, info As SpawnInfo)
        Initialize(owner, pos, SpawnData.SpawnKind01, info)

        'Projectiles aim at an offset around the target.
        If Me.GetSector() IsNot Nothing AndAlso Me.GetSector()._mapField IsNot Nothing Then
            ' The offset takes a random direction scaled by the field radius, then its Z is
            ' replaced by plus or minus three quarters of the radius, chosen by the parity of a
            ' random integer.
            Me.targetOffset = VectorMath.randomDirection(World.Random) * GetSector()._mapField.GetRadius()
            If World.Random.Next() Mod 2 = 0 Then
                Me.targetOffset.Z = GetSector()._mapField.GetRadius() * 0.75F
            Else
                Me.targetOffset.Z = GetSector()._mapField.GetRadius() * 0.75F * -1.0F
            End If

        Else
            ' Without a map field the offset is a random direction scaled by 1024.
            Me.targetOffset = VectorMath.randomDirection(World.Random) * 1024
        End If
	End Sub
	Friend Shared Function Create(owner As World, pos As Vector3, info As SpawnInfo) As HomingProjectile
		If owner.Entities.IsFull() Then Return Nothing
		Return New HomingProjectile(owner, pos, info)
	End Function
	Protected Overrides Sub UpdateIdleMotion()

		'Each time the projectile is updated, let it spin further.
		spin += 0.01F
		' Wraps the angle at 6.28, about one full turn, so it stays small.
		If spin > 6.28F Then
			spin -= 6.28F
		End If

		If GetSector() IsNot Nothing AndAlso GetSector()._mapField IsNot Nothing Then

			Dim potentials = GetSector()._occupants.GetByFaction( GetCurrentRegion() )
			Dim indx As Integer = 0
			' Squared distance is compared with (2r)² to skip a square root: with a world radius
			' of 5 an occupant is hit when closer than 10 units.
			For indx = 0 To potentials.Count - 1
				'if the creature touching
				If Vector3.DistanceSquared( GetPosition(), potentials( indx ).GetPosition() ) < Me.GetModelInstance().GetBounds().GetWorldRadius() * 2.0F * Me.GetModelInstance().GetBounds().GetWorldRadius() * 2.0F Then
					'HIT!
					MoveToward( potentials( indx ).GetPosition() )
					Exit For
				End If
			Next

			' When the loop runs to its end without Exit For, VB leaves the counter at
			' potentials.Count, so this means no hit; an empty list gives 0 >= 0 and also goes to
			' the offset point.
			If indx >= potentials.Count Then
				'was not next to anyone.
				MoveToward( GetSector()._mapField.GetPosition() + targetOffset )
			End If

		Else
			' Outside a sector with a map field, the projectile looks for a sector instead of
			' steering.
			SeekNearestSector()
		End If

		MyBase.UpdateIdleMotion()

    End Sub

    Protected Overrides Sub DrawSegment( subObj As Integer, culler As FrustumCuller )
		If subObj = 0 Then
			MyBase.DrawSegment( subObj, culler )
        Else
            ' Segment 0 draws normally; each other segment is turned by the spin angle on yaw,
            ' pitch and roll, applied before the object's draw transform.
            MyBase.DrawPart( subObj, Matrix.CreateFromYawPitchRoll( spin, spin, spin ) * GetDrawTransform(), culler )
        End If
	End Sub
End Class
