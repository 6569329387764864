Imports Microsoft.Xna.Framework
Imports Microsoft.Xna.Framework.Graphics

Friend Module RectangleHelper

#Region "Random"
	Public Function RandomPointInRef( ByVal rnd As Random, ByRef box As Rectangle ) As Vector2
		' NextDouble is in [0,1), so results run from Left up to just below Right. For example,
		' box (10,20,100,50) gives X in [10,110) and Y in [20,70). ByRef only avoids a copy; box
		' is not modified.
		Return New Vector2( ( CSng( rnd.NextDouble() ) * box.Width ) + box.Left, ( CSng( rnd.NextDouble() ) * box.Height ) + box.Top )
	End Function
#End Region

#Region "Old Global Functions"

	''' <summary>
	''' A method for generating a random location inside a rectangle.
	''' </summary>
	''' <param name="rnd">The Random to use.</param>
	''' <param name="box">The Rectangle that defines the minimum and maximum extremes this method can output.</param>
	''' <returns></returns>
	Public Function RandomPointInRect( rnd As Random, box As Rectangle ) As Vector2
		Return New Vector2( ( CSng( rnd.NextDouble() ) * box.Width ) + box.Left, ( CSng( rnd.NextDouble() ) * box.Height ) + box.Top )
	End Function

	''' <summary>
	''' Helper method to set a view&apos;s bounds according to a rectangle.
	''' </summary>
	''' <param name="r">The Rectangle representing the area you want the view to display.</param>
	''' <param name="v">The viewport this is targeting.</param>
	Public Sub ApplyRectToViewport( ByRef r As Rectangle, ByRef v As Viewport )
		' Changes the caller's viewport; MinDepth and MaxDepth are left as they were.
		v.X = r.X
		v.Width = r.Width
		v.Y = r.Y
		v.Height = r.Height
	End Sub

	''' <summary>
	''' Converts a Viewport to a rectangle, presuming that the Viewport's top is 0 and its left is also 0.
	''' </summary>
	Public Function ViewportRect( v As Viewport ) As Rectangle
		' The viewport's X and Y are discarded, so the rectangle always starts at 0,0.
		Return New Rectangle( 0, 0, v.Width, v.Height )
	End Function
#End Region
End Module
