Imports Microsoft.Xna.Framework
Imports Microsoft.Xna.Framework.Content
Imports Microsoft.Xna.Framework.Graphics

Namespace Coniclysm.Graphics
    ''' <summary>
    ''' One model of an entity type: the model together with the instancing batch loaded beside it
    ''' (an InstancedModel2). Entities queue that batch with FrustumCuller to be drawn.
    ''' </summary>
    Friend NotInheritable Class CEntityModel
        Private _model As InstancedModel2

        Friend Sub New(ByVal content As ContentManager, ByVal assetName As String)
            _model = New InstancedModel2(content, assetName)
        End Sub

        Friend Function GetModel() As InstancedModel2
            Return _model
        End Function

        ''' <summary>
        ''' The box the model computed once from its vertex data when it was loaded.
        ''' </summary>
        Friend Function GetBoundingBox() As BoundingBox
            Return _model.GetBounds()
        End Function

        ''' <summary>
        ''' Draws one instance at once, not through the queue. The tint's alpha is scaled by 1 - age,
        ''' so age 0 draws the full tint and age 1 draws nothing.
        ''' </summary>
        Friend Sub DrawFaded(ByVal tint As Color, ByVal age As Single, ByVal world As Matrix, ByVal camera As Camera2)
            Dim transforms As New List(Of Matrix)(1)
            transforms.Add(world)
            Dim faded As Vector4 = tint.ToVector4()
            faded.W *= 1.0F - age
            Dim tints As New List(Of Vector4)(1)
            tints.Add(faded)
            Dim drawCalls As Integer
            _model.InstancingEffect.DrawBatch(transforms, tints, 1.0F, camera.View(), camera.Projection(), drawCalls)
        End Sub
    End Class
End Namespace
