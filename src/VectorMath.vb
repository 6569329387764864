Imports Microsoft.Xna.Framework

''' <summary>
''' The 3D counterpart of VectorHelper. Directions are unit vectors and angles are in radians.
''' </summary>
Friend Module VectorMath
	''' <summary>
	''' A unit vector pointing anywhere with equal chance: points are drawn in the cube until one
	''' lies inside the unit ball (and not at its center), then that point is normalized.
	''' </summary>
	Public Function RandomDirection(ByVal generator As Random) As Vector3
		Dim candidate As Vector3
		Dim lengthSquared As Single
		Do
			candidate = New Vector3(CSng(generator.NextDouble * 2 - 1), CSng(generator.NextDouble * 2 - 1), CSng(generator.NextDouble * 2 - 1))
			lengthSquared = candidate.LengthSquared()
		Loop While lengthSquared > 1.0F OrElse lengthSquared < 0.0001F
		Return Vector3.Normalize(candidate)
	End Function

	''' <summary>
	''' Each component is drawn on its own from [minimum, maximum); the result is not normalized.
	''' </summary>
	Public Function RandomVector(ByVal generator As Random, ByVal minimum As Single, ByVal maximum As Single) As Vector3
		Dim range As Single = maximum - minimum
		Return New Vector3(CSng(generator.NextDouble) * range + minimum, CSng(generator.NextDouble) * range + minimum, CSng(generator.NextDouble) * range + minimum)
	End Function

	'Direction vector from "from" to "to."
	Public Function Direction(ByVal fromPoint As Vector3, ByVal toPoint As Vector3) As Vector3
		' Equal points give a zero vector to normalize.
		Return Vector3.Normalize(toPoint - fromPoint)
	End Function

	''' <summary>
	''' The unsigned angle between two vectors, from 0 to π; they need not be unit length. Atan2 of
	''' the cross and dot products stays exact near 0 and π, where Acos of the dot product does not.
	''' </summary>
	Public Function AngleBetween(ByVal first As Vector3, ByVal second As Vector3) As Single
		Return CSng(Math.Atan2(CDbl(Vector3.Cross(first, second).Length()), CDbl(Vector3.Dot(first, second))))
	End Function
End Module
