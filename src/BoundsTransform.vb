' Keeps an oriented box and a sphere volume under one shared transform matrix so the two move
' together. Instances come only from the two factory methods, which start at the identity matrix.
' SetTransform passes any changed matrix to the box and the sphere together.
Imports Microsoft.Xna.Framework

Friend NotInheritable Class BoundsTransform
	Private _shape As OrientedBox
	Private _bounds As BoundSphereVolume
	Private _transform As Matrix
	Private _pending As Boolean = True

	Private Sub New(ByVal shape As OrientedBox, ByVal sphere As BoundingSphere, ByVal transform As Matrix)
		Me._shape = shape
		Me._bounds = BoundSphereVolume.FromSphere(sphere)
		Me.ApplyTransform(transform)
	End Sub

	Public Shared Function CreateFromShape(ByVal shape As OrientedBox) As BoundsTransform
		' The stored box is shape.Clone(), while the sphere is taken from shape itself.
		Return New BoundsTransform(shape.Clone(), shape.GetBoundingSphere(), Matrix.Identity)
	End Function

	Public Shared Function CreateFromBox(ByVal source As BoundingBox) As BoundsTransform
		Dim box = New OrientedBox(source)
		Return New BoundsTransform(box, box.GetBoundingSphere(), Matrix.Identity)
	End Function

	Public Function GetTransform() As Matrix
		Return Me._transform
	End Function

	Public Sub SetTransform(ByVal transform As Matrix)
		' An equal matrix returns early, so neither the box nor the sphere is transformed again.
		If Me._transform = transform Then Return
		Me.ApplyTransform(transform)
	End Sub

	Private Sub ApplyTransform(ByVal transform As Matrix)
		Me._transform = transform
		Me._shape.SetTransform(transform)
		Me._bounds.SetTransform(transform)
		Me._pending = False
	End Sub

	Public Function GetShape() As OrientedBox
		Return Me._shape
	End Function

	Public Function GetBounds() As BoundSphereVolume
		Return Me._bounds
	End Function

End Class
