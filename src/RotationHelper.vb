' Builds and compares orientations relative to the forward axis (0,0,-1): quaternions that turn
' toward a direction, slerped turns, angles between facings, and tangent or sine values of yaw,
' pitch and roll read from quaternion components. AlignToDirection repeats RotateTowardStep, which
' projects the target and the current up vector onto the plane facing forward and picks a roll
' that brings them together. arcPlaneProjection performs that projection.
Imports Microsoft.Xna.Framework

Friend Module RotationHelper

#Region "Naming Note"
	'The distinction between Normals and Forwards is important to understand when reading this file.
	'A "Normal" refers to a device on a model facing which can be identified by the model as forwards.
	'A "Forward" is a vector in the direction that the Normal is currently aimed relative to the world.
#End Region

#Region "In-Place Math"
	''' <summary>
	''' Origin and target must differ, since normalizing a zero vector gives no direction.
	''' </summary>
	Public Function RotationBetween( origin As Vector3, target As Vector3 ) As Quaternion
		Dim forward = Vector3.Normalize( target - origin )
		Return RotationToward( forward )
	End Function
	Public Function RotationToward( forward As Vector3 ) As Quaternion
		' Acos expects forward to be unit length; e.g. forward = Right gives dot 0, theta π/2, and
		' axis Forward × Right = (0,-1,0).
		Dim theta = CSng( Math.Acos( Vector3.Dot( Vector3.Forward, forward ) ) )
		Dim axis = Vector3.Normalize( Vector3.Cross( Vector3.Forward, forward ) )
		' When forward is parallel or opposite to Forward the cross product is zero and
		' normalizing yields NaN; Left is then used, so the opposite direction becomes a half turn
		' about Left.
		If Single.IsNaN( axis.X ) Then
			axis = Vector3.Left
		End If
		Return Quaternion.CreateFromAxisAngle( axis, theta )
	End Function

	Public Function SlerpTowardDirection( orientation As Quaternion, aim As Vector3, progress As Single ) As Quaternion
		Dim target = RotationToward( aim )
		' Equal quaternions return the input unchanged instead of slerping.
		If orientation <> target Then
			Return Quaternion.Slerp( orientation, target, progress )
		Else
			Return orientation
		End If
	End Function

	''' <summary>
	''' Only the forward vectors are compared, so two orientations that differ only by roll give the
	''' same angle.
	''' </summary>
	Public Function AngleBetween( q1 As Quaternion, q2 As Quaternion ) As Single
		Dim forward1 = Vector3.TransformNormal( Vector3.Forward, Matrix.CreateFromQuaternion( q1 ) )
		Dim forward2 = Vector3.TransformNormal( Vector3.Forward, Matrix.CreateFromQuaternion( q2 ) )
		Return VectorMath.AngleBetween( forward1, forward2 )
	End Function

	Public Function YawTangent( orientation As Quaternion ) As Single
		Dim x = CDbl( orientation.X )
		Dim y = CDbl( orientation.Y )
		Dim z = CDbl( orientation.Z )
		Dim w = CDbl( orientation.W )
		' A zero denominator makes the double division give infinity or NaN, which then passes
		' through Tan.
		Dim result = Math.Tan( (2.0# * (x * y + w * z)) / (w * w + x * x - y * y - z * z) )
		Return CSng( result )
	End Function

	Public Function PitchSine( orientation As Quaternion ) As Single
		Dim x = CDbl( orientation.X )
		Dim y = CDbl( orientation.Y )
		Dim z = CDbl( orientation.Z )
		Dim w = CDbl( orientation.W )
		' For a unit quaternion this is the sine of the pitch angle.
		Dim result = -2.0# * (x * z - w * y)
		' The result lies between -1 and 1.
		Return CSng( result )
	End Function
	Public Function RollTangent( orientation As Quaternion ) As Single
		Dim x = CDbl( orientation.X )
		Dim y = CDbl( orientation.Y )
		Dim z = CDbl( orientation.Z )
		Dim w = CDbl( orientation.W )
		' Same construction as YawTangent, using the roll terms.
		Dim result = Math.Tan( (2.0# * (w * x + y * z)) / (w * w - x * x - y * y + z * z) )
		Return CSng( result )
	End Function

#End Region

#Region "Out-of-Place Math"
	Public Sub AlignToDirection( ByRef current As Quaternion, [to] As Vector3, ByRef outQ As Quaternion )
		' Starting at MaxValue forces at least one step.
		Dim theta = Single.MaxValue
		outQ = current
		' Loops while the returned roll step exceeds 0.001; a zero step from RotateTowardStep, or
		' a step made negative, ends it.
		While theta > 0.001F
			RotateTowardStep( outQ, [to], 0.001F, 3.14F, theta )
			Dim roll = Quaternion.CreateFromYawPitchRoll( 0, 0, theta )
			' Each pass applies the roll on top of the current result and renormalizes so rounding
			' drift does not build up.
			Quaternion.Concatenate( roll, outQ, outQ )
			Quaternion.Normalize( outQ, outQ )
		End While
	End Sub
	Public Sub RotateTowardStep( ByRef current As Quaternion, [to] As Vector3, increment As Single, maxApproach As Single, ByRef outTheta As Single )
		Dim rotation = Matrix.CreateFromQuaternion( current )
		Dim dir = Vector3.TransformNormal( Vector3.Forward, rotation )
		Dim up = Vector3.TransformNormal( Vector3.Up, rotation )

		' The plane passes through the origin with the current forward as its normal, so
		' projecting onto it keeps only what a roll about forward can change.
		Dim plane = New Plane( dir, 0 )
		Dim toOrigin = arcPlaneProjection( plane, [to] )
		Dim orOrigin = arcPlaneProjection( plane, up )

		Dim beta = VectorMath.AngleBetween( toOrigin, orOrigin )

		' Below the increment no roll is returned. Otherwise the step is capped at maxApproach,
		' tried on a copy, and negated if that copy's up ends farther from the target than before,
		' which picks the roll direction.
		If beta > increment Then
			outTheta = beta
			If beta > Math.Abs( maxApproach ) Then
				outTheta = maxApproach * Math.Sign( beta )
			End If

			Dim poss = Quaternion.Concatenate( Quaternion.CreateFromYawPitchRoll( 0, 0, outTheta ), current )
			poss.Normalize()
			orOrigin = arcPlaneProjection( plane, Vector3.TransformNormal( Vector3.Up, Matrix.CreateFromQuaternion( poss ) ) )

			Dim gamma = VectorMath.AngleBetween( toOrigin, orOrigin )

			If gamma > beta Then outTheta = outTheta * -1

		Else
			outTheta = 0
		End If
	End Sub
	Private Function arcPlaneProjection( ByRef plane As Plane, origin As Vector3 ) As Vector3
		' Casts a ray from the point along the normal and reverses it if it misses. Example:
		' normal (0,0,-1) and point (1,0,1) meet the plane at (1,0,0), which is then normalized.
		Dim ray As New Ray( origin, plane.Normal )
		Dim dist As Single?
		ray.Intersects( plane, dist )
		If Not dist.HasValue Then
			ray.Direction *= -1
			ray.Intersects( plane, dist )
		End If
		Return Vector3.Normalize( ray.Position + (ray.Direction * dist.Value) )
	End Function
#End Region
End Module
