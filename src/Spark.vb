''' <summary>
''' Simulates a short-lived spark that either flies straight (stage zero, from Emit) or stays put as
''' a growing emitter of further sparks (stage one, from EmitAttracted), optionally pulled toward an
''' Attractor parent. Update counts its life down, drifts its tint when enabled and runs the stage's
''' behaviour, spawning children through the world's particle system. Draw queues a stretched model
''' instance built by CreateWorldMatrix with the shared SparkModel.
''' </summary>
Friend NotInheritable Class Spark
	'this class can probably be made more efficient by stripping out a lot of infrequently used funcitonality

	Friend Shared SparkModel As InstancedModel2

	Protected World As World

	Private live As Boolean

	Private ptype As SparkKind

	Private position As Microsoft.Xna.Framework.Vector3

	Private vForward As Microsoft.Xna.Framework.Vector3

	Private cEntity As StarSystem

	''' <summary>
	''' Despite their names, vSecondaryVelocity holds the current tint as a Vector3 and
	''' vPrimaryVelocity the random tint it drifts toward.
	''' </summary>
	Private vPrimaryVelocity As Microsoft.Xna.Framework.Vector3
	Private vSecondaryVelocity As Microsoft.Xna.Framework.Vector3

	Private bZMotionOn As Boolean
	Private fPSpeed As Single
	''' <summary>
	''' Counts down each update and ends the spark at zero; iLife keeps the starting value for the
	''' spawn odds.
	''' </summary>
	Private iStartLife As Integer
	Private iLife As Integer

	''' <summary>
	''' Set by the first spawn; it stops length growth and switches later spawns to the low random
	''' rate.
	''' </summary>
	Private bImpactBounce As Boolean
	Private pParent As Attractor

	Private fParticleRadius As Single = 32.0F

	Private fHeight As Single = 1.0F

	Friend Sub Emit(ByVal sourceProjectileSystem As World, ByVal p As Microsoft.Xna.Framework.Vector3, ByVal v As Microsoft.Xna.Framework.Vector3, ByVal f As Single, ByVal clr As Microsoft.Xna.Framework.Graphics.Color, ByVal z As Boolean, ByVal life As Integer)
		World = sourceProjectileSystem
		ptype = SparkKind.STAGE_ZERO
		cEntity = Nothing

		SetPosition(p)

		vSecondaryVelocity = clr.ToVector3

		bZMotionOn = z

		vPrimaryVelocity = VectorMath.RandomVector(World.Random, 0.2F, 1.0F)

		vForward = v
		fPSpeed = f
		fHeight = -1
		' A straight spark's length is twice its speed; e.g. speed 8 gives a radius of 16.
		fParticleRadius = f * 2

		iLife = life
		iStartLife = life
		bImpactBounce = False
		pParent = Nothing

		live = True
	End Sub

	Friend Sub EmitAttracted(ByVal sourceProjectileSystem As World, ByVal p As Microsoft.Xna.Framework.Vector3, ByVal v As Microsoft.Xna.Framework.Vector3, ByVal h As Single, ByVal f As Single, ByVal clr As Microsoft.Xna.Framework.Graphics.Color, _
							   ByVal z As Boolean, ByVal life As Integer, ByVal parent As Attractor)
		World = sourceProjectileSystem
		ptype = SparkKind.STAGE_ONE
		cEntity = Nothing

		SetPosition(p)

		vSecondaryVelocity = clr.ToVector3

		bZMotionOn = z

		vPrimaryVelocity = VectorMath.RandomVector(World.Random, 0.2F, 1.0F)

		vForward = v
		fPSpeed = f
		fParticleRadius = 1
		fHeight = h

		iLife = life
		iStartLife = life
		bImpactBounce = False
		pParent = parent

		live = True
	End Sub

	Friend Sub EmitAttractedAuto(ByVal sourceProjectileSystem As World, ByVal p As Microsoft.Xna.Framework.Vector3, ByVal v As Microsoft.Xna.Framework.Vector3, ByVal f As Single, ByVal clr As Microsoft.Xna.Framework.Graphics.Color, _
							   ByVal z As Boolean, ByVal life As Integer, ByVal parent As Attractor)
		EmitAttracted(sourceProjectileSystem, p, v, -1, f, clr, z, life, parent)

	End Sub


	Friend Sub Update()
		iStartLife -= 1
		If iStartLife <= 0 Then
			KillParticle()
			Return
		End If

		' Tint moves 20% toward the target colour each update and, once within a squared distance
		' of 0.0001, snaps to it and picks a new random target.
		If bZMotionOn Then
			vSecondaryVelocity = Microsoft.Xna.Framework.Vector3.Lerp(vSecondaryVelocity, vPrimaryVelocity, 0.2F)

			If Microsoft.Xna.Framework.Vector3.DistanceSquared(vSecondaryVelocity, vPrimaryVelocity) < 0.0001F Then
				vSecondaryVelocity = vPrimaryVelocity
				vPrimaryVelocity = VectorMath.RandomVector(World.Random, 0.2F, 1.0F)
			End If
		End If

		Select Case ptype
			Case SparkKind.STAGE_ZERO
				If ParticleSpeed() > 0 Then SetPosition(GetPosition() + vForward * fPSpeed)
			Case SparkKind.STAGE_ONE

				If bImpactBounce = False Then
					fParticleRadius += ParticleSpeed()
				End If

				If pParent Is Nothing Then
					' Without a parent the chance per update falls from about 0.9 to 0.4 over the
					' life; e.g. 50 of 100 left gives 0.65.
					If World.Random.NextDouble() < CSng(iStartLife) / CSng(iLife) * 0.5F + 0.4F Then _
						SpawnProjectileParticle()
				Else
					' With a parent, spawning stops once it is full or half the life is gone; the
					' first spawn is certain, later ones have chance remaining/initial × 0.03,
					' e.g. 80 of 100 gives 0.024.
					If pParent.IsFull() = False AndAlso iStartLife > iLife \ 2 Then
						If bImpactBounce = False OrElse World.Random.NextDouble() < CSng(iStartLife) / CSng(iLife) * 0.03F Then
							SpawnProjectileParticle()
						End If
					End If

				End If

		End Select


	End Sub

	Private Sub SpawnProjectileParticle()
		Dim v As Microsoft.Xna.Framework.Vector3

		If pParent Is Nothing Then
			' The child leaves from the spark's tip with its direction jittered, the same speed
			' and half the life.
			v = Microsoft.Xna.Framework.Vector3.Normalize(vForward + VectorMath.RandomVector(World.Random, -0.4F, 0.4F))
			World.Particles.EmitWithDrift(GetPosition() + vForward * fParticleRadius, v, fPSpeed, New Microsoft.Xna.Framework.Graphics.Color(vSecondaryVelocity), bZMotionOn, iLife \ 2)
		Else
			Dim d As Single = Microsoft.Xna.Framework.Vector3.DistanceSquared(GetPosition(), pParent.GetPosition())
			' Within twice the radius of the parent, the parent absorbs it and a three-step child
			' is aimed straight at the parent with speed equal to the remaining distance.
			If d < fParticleRadius * fParticleRadius * 4 Then
				'we're already pretty close to the parent
				pParent.AbsorbSpark()
				World.Particles.EmitWithOptions(GetPosition() + vForward * fParticleRadius, VectorMath.Direction(GetPosition(), pParent.GetPosition()), CSng(Math.Sqrt(d)), New Microsoft.Xna.Framework.Graphics.Color(vSecondaryVelocity), bZMotionOn, 3, pParent)
			Else
				'we're NOT pretty close to the parent
				'seek inward!
				v = Microsoft.Xna.Framework.Vector3.Normalize(vForward + 5.0F * VectorMath.Direction(GetPosition(), pParent.GetPosition()) + VectorMath.RandomVector(World.Random, -1.0F, 1.0F))
				' Farther away, the pull toward the parent is weighted five times against the
				' spark's direction plus noise, and the child keeps 90% of the life rounded up,
				' e.g. 25 becomes 23.
				World.Particles.EmitWithOptions(GetPosition() + vForward * fParticleRadius, v, fPSpeed, New Microsoft.Xna.Framework.Graphics.Color(vSecondaryVelocity), bZMotionOn, CInt(Math.Ceiling(iLife * 0.9F)), pParent)
			End If
		End If


		bImpactBounce = True
	End Sub


	Friend Function GetPosition() As Microsoft.Xna.Framework.Vector3
		Return position
	End Function
	Friend Sub SetPosition(ByVal p As Microsoft.Xna.Framework.Vector3)
		position = p
	End Sub

	Private Function ParticleSpeed() As Single
		Return fPSpeed
	End Function

	Friend Function GetColor() As Microsoft.Xna.Framework.Graphics.Color
		Return New Microsoft.Xna.Framework.Graphics.Color(vSecondaryVelocity)

	End Function

	Friend Function IsActive() As Boolean
		Return live
	End Function

	Private Sub KillParticle()
		live = False
	End Sub

	Friend Function GetDirection() As Microsoft.Xna.Framework.Vector3
		Return vForward
	End Function

	Friend Function CreateWorldMatrix() As Microsoft.Xna.Framework.Matrix
		Dim sz As Single
		' A positive height sets the width directly; otherwise width is 2% (stage one) or 5%
		' (stage zero) of the length, capped at 32, e.g. length 400 at stage zero gives 20 and
		' 1000 gives 32.
		If fHeight > 0 Then
			sz = fHeight
		Else
			Select Case ptype
				Case SparkKind.STAGE_ONE
					sz = fParticleRadius * 0.02F
				Case Else
					sz = fParticleRadius * 0.05F
			End Select
			If sz > 32 Then sz = 32
		End If

		Return Microsoft.Xna.Framework.Matrix.CreateScale(sz, sz, fParticleRadius) * DirectionMath.CreateRotation(vForward) * Microsoft.Xna.Framework.Matrix.CreateTranslation(GetPosition())

	End Function

	''' <summary>
	''' SparkModel must be assigned before any spark is drawn.
	''' </summary>
	Friend Sub Draw(ByVal d As FrustumCuller)
		d.QueuePoint(GetPosition(), SparkModel.InstancingEffect, CreateWorldMatrix(), GetColor(), False, False)

	End Sub

	Private Enum SparkKind As Integer
		STAGE_ZERO
		STAGE_ONE
	End Enum
End Class
