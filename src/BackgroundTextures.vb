' Keeps several background textures and draws the one whose shape best matches the current
' viewport, stretched over the whole screen. Each texture's pixel count and aspect ratio are
' worked out once, when it is added. Selection then compares them with the viewport's values on
' every draw.
Imports Microsoft.Xna.Framework
Imports Microsoft.Xna.Framework.Graphics

Friend NotInheritable Class BackgroundTextures
	Private _game As DebugDrawGame
	Private _textures As New List(Of TextureEntry)

#Region " Construction "
	Public Sub New(ByVal game As DebugDrawGame)
		Me._game = game
	End Sub

	Public Sub New(ByVal game As DebugDrawGame, ByVal first As Texture2D, ByVal second As Texture2D, ByVal third As Texture2D)
		Me._game = game
		If first IsNot Nothing Then Me.AddTexture(first)
		If second IsNot Nothing Then Me.AddTexture(second)
		If third IsNot Nothing Then Me.AddTexture(third)
	End Sub

#End Region

#Region " Methods "
	Public Sub AddTexture(ByVal texture As Texture2D)
		Dim entry As New TextureEntry
		entry.PixelCount = texture.Width * texture.Height
		entry.AspectRatio = CSng(texture.Width) / CSng(texture.Height)
		entry.Texture = texture
		Me._textures.Add(entry)
	End Sub

	''' <summary>
	''' The first texture is the starting choice. A later one replaces it only if its aspect ratio
	''' is strictly closer and its pixel count is no further off. For a 1280x720 screen, a 1024x768
	''' texture (pixel gap 135168) stays ahead of a 1920x1080 one, whose aspect matches but whose
	''' gap is 1152000.
	''' </summary>
	Public Function SelectTexture(ByVal screen As Viewport) As Texture2D
		Dim aspect As Single = CSng(screen.Width) / CSng(screen.Height)
		Dim pixels As Integer = screen.Width * screen.Height

		Dim best As TextureEntry = Nothing
		Dim bestPixelDiff As Integer = Integer.MaxValue
		Dim bestAspectDiff As Single = Single.MaxValue
		For index = 0 To Me._textures.Count - 1
			If best Is Nothing Then
				best = Me._textures(index)
				bestAspectDiff = Math.Abs(best.AspectRatio - aspect)
				bestPixelDiff = Math.Abs(best.PixelCount - pixels)
			Else
				Dim aspectDiff As Single = Math.Abs(Me._textures(index).AspectRatio - aspect)
				Dim pixelDiff As Integer = Math.Abs(Me._textures(index).PixelCount - pixels)

				If (aspectDiff < bestAspectDiff AndAlso pixelDiff <= bestPixelDiff) Then
					best = Me._textures(index)
					bestAspectDiff = aspectDiff
					bestPixelDiff = pixelDiff
				End If
			End If
		Next

		' With no textures added, best stays Nothing and this line throws.
		Return best.Texture
	End Function

	Public Sub Draw(ByVal batch As SpriteBatch)
		' Draw opens and closes its own batch; DrawFullscreen is for callers already between Begin
		' and End.
		batch.Begin()
		Me.DrawFullscreen(batch)
		batch.End()
	End Sub

	Public Sub DrawFullscreen(ByVal batch As SpriteBatch)
		' The texture is chosen for the game device's viewport and stretched to the batch device's
		' viewport; the white tint leaves its colors unchanged.
		batch.Draw(Me.SelectTexture(Me._game.GraphicsDevice.Viewport), New Rectangle(0, 0, batch.GraphicsDevice.Viewport.Width, batch.GraphicsDevice.Viewport.Height), Color.White)
	End Sub
#End Region

	Private NotInheritable Class TextureEntry
		Friend PixelCount As Integer
		Friend AspectRatio As Single
		Friend Texture As Texture2D

		Public Sub New()
		End Sub
	End Class
End Class
