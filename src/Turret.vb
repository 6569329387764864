' Turret that spins continuously and fires a four-shot volley around its target whenever its
' cooldown reaches zero. On each call, OnTargetLost advances the spin and counts the cooldown
' down. It then searches for a target, steers toward it, and may fire. DrawSegment uses the spin
' angle, and GetDesirability ignores anything far away.
Imports Microsoft.Xna.Framework

Friend NotInheritable Class Turret
	Inherits FadingObject

	Private _rotation As Single
	Private _cooldown As Integer

	Private Sub New(ByVal id As Integer, ByVal owner As Ship, ByVal level As Integer, ByVal info As SpawnInfo)
		MyBase.New(SpawnData.SpawnKind24, id, owner, level, info)
	End Sub

	Friend Overloads Shared Function Create(ByVal id As Integer, ByVal owner As Ship, ByVal level As Integer, ByVal info As SpawnInfo) As Turret
		Return New Turret(id, owner, level, info)
	End Function

	Protected Overrides Sub OnTargetLost()
		Me._rotation += 0.1F
		' 6.28 is about one full turn in radians, so the angle stays between 0 and 6.28.
		If Me._rotation > 6.28F Then Me._rotation -= 6.28F
		If Me._cooldown > 0 Then Me._cooldown -= 1
		Me.TryFindPriorityTarget(True, Me._target)
		If Me._target IsNot Nothing Then
			Me.SeekWithLead(Me._target.GetPosition(), Me._offset)
			If Me._cooldown = 0 Then
				' The four shots aim 512 units above, below, left and right of the target. Each
				' shot resets the cooldown to 40, so the next volley waits 40 calls.
				Me.FireAt(Me._target.GetPosition() + Vector3.Up * 512.0F)
				Me.FireAt(Me._target.GetPosition() + Vector3.Down * 512.0F)
				Me.FireAt(Me._target.GetPosition() + Vector3.Left * 512.0F)
				Me.FireAt(Me._target.GetPosition() + Vector3.Right * 512.0F)
			End If
		End If
		MyBase.OnTargetLost()
	End Sub

	Private Sub FireAt(ByVal target As Vector3)
		Dim cost As Integer = 40
		' Each shot costs 40 health, so a volley costs 160.
		Me.AdjustHealth(-cost, StringResolver.Lookup(1016147408))
		Projectile.Create(Me.World, Me, Me.GetPosition(), VectorMath.Direction(Me.GetPosition(), target), Me.GetForwardSpeed() + 1024.0F, False, 20.0F)
		Me._cooldown = 40
	End Sub

	Friend Overrides Function GetDesirability(ByVal other As SpaceObject) As Single
		' The limit is compared squared and equals 35000 squared, so anything farther than 35000
		' units scores zero.
		If Vector3.DistanceSquared(Me.GetPosition(), other.GetPosition()) > 1225000000.0F Then Return 0.0!
		Return MyBase.GetDesirability(other)
	End Function

	Protected Overrides Sub DrawSegment(ByVal pass As Integer, ByVal culler As FrustumCuller)
		' The Z rotation is applied before the draw transform, so the model spins about its own
		' axis.
		culler.QueueSphere(Me.ModelInstance.GetBounds().ToBoundingSphere(), Me.Definition._models(0).GetModel().InstancingEffect, Matrix.CreateRotationZ(Me._rotation) * Me.GetDrawTransform(), Me.GetTintColor(), False, Me.HasPath())
	End Sub

End Class
