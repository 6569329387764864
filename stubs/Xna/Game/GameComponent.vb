' Part of the stand-in for the XNA Framework 3.1 (which does not run here): GameComponent and DrawableGameComponent.
Namespace Microsoft.Xna.Framework

    Public Class GameComponent
        Private ReadOnly _game As Game

        Public Sub New(game As Game)
            _game = game
        End Sub

        Public Overridable Sub Update(gameTime As GameTime)
        End Sub
    End Class

    Public Class DrawableGameComponent
        Inherits GameComponent

        Public Sub New(game As Game)
            MyBase.New(game)
        End Sub

        Public Overridable Sub Draw(gameTime As GameTime)
        End Sub
    End Class

End Namespace
