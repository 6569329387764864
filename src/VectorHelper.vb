' Small 2D helpers for headings and directions.
Imports Microsoft.Xna.Framework

Friend Module VectorHelper
	'Angle of forward vector
	Public Function GetAngle(ByVal direction As Vector2) As Single
		' Atan2 measures from +X, and adding 1.57 shifts the result, so (1, 0) gives 1.57.
		Return CSng(Math.Atan2(CDbl(direction.Y), CDbl(direction.X))) + 1.57F
	End Function

	'Direction vector from "from" to "to."
	Public Function GetDirection(ByVal fromPoint As Vector2, ByVal toPoint As Vector2) As Vector2
		Return Vector2.Normalize(toPoint - fromPoint)
	End Function

	Public Function RandomDirection(ByVal generator As Random) As Vector2
		' Each component is uniform in [-1, 1) before the pair is scaled to unit length.
		Return Vector2.Normalize(New Vector2(CSng(generator.NextDouble * 2 - 1), CSng(generator.NextDouble * 2 - 1)))
	End Function
End Module
