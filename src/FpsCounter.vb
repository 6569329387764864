' Counts the frames drawn in each second of game time and draws the previous second's count at
' (64,64), white over a black copy shifted one pixel down and right.
Imports Microsoft.Xna.Framework
Imports Microsoft.Xna.Framework.Graphics

''' <summary>
''' A class that displays the current FPS -- useful for debug.
''' </summary>
Friend NotInheritable Class FpsCounter
		Inherits DrawableGameComponent
        Private [loop] As DebugDrawGame
        Private lastFps, currentFps As Integer
        Private t As TimeSpan = TimeSpan.Zero
        Public Sub New( game As DebugDrawGame )
            MyBase.New( game )
            [loop] = game
        End Sub
		Public Overrides Sub Update( gameTime As GameTime )
			t += gameTime.ElapsedGameTime
			' Subtracting one second keeps the leftover time, so 1.016 s leaves 0.016 s toward the
			' next count rather than discarding it.
			If t > TimeSpan.FromSeconds( 1 ) Then
				t -= TimeSpan.FromSeconds( 1 )
				lastFps = currentFps
				currentFps = 0
			End If
		End Sub
		Public Overrides Sub Draw( gameTime As GameTime )
			currentFps += 1
			Dim s As String = String.Format( "FPS: {0}", lastFps )
			[loop].DrawText( s, New Vector2( 65, 65 ), 10, Color.Black, HorizontalAlign.norm )
			[loop].DrawText( s, New Vector2( 64, 64 ), 10, Color.White, HorizontalAlign.norm )
		End Sub
	End Class
