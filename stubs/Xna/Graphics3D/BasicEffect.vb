' Part of the stand-in for the XNA Framework 3.1 (which does not run here): BasicEffect, whose settings are only kept.
Namespace Microsoft.Xna.Framework.Graphics

    Public Class BasicEffect
        Inherits Effect

        Public Sub New(device As GraphicsDevice, effectPool As EffectPool)
            MyBase.New(device)
        End Sub

        Public Property World As Matrix = Matrix.Identity
        Public Property View As Matrix = Matrix.Identity
        Public Property Projection As Matrix = Matrix.Identity
        Public Property DiffuseColor As Vector3 = New Vector3(1.0F, 1.0F, 1.0F)
        Public Property AmbientLightColor As Vector3
        Public Property Alpha As Single = 1.0F
        Public Property LightingEnabled As Boolean
        Public Property TextureEnabled As Boolean
        Public Property Texture As Texture2D
    End Class

End Namespace
