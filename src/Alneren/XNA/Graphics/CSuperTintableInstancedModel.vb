' A model whose tag carries tint instance data. DrawTintable queues that data with one transform
' in a fresh InstanceBatcher and flushes it to the camera.
Imports Microsoft.Xna.Framework

Namespace Alneren.XNA.Graphics
    Friend NotInheritable Class CSuperTintableInstancedModel
        Inherits TaggedModel(Of CSuperTintableInstancedModelTag)

    #Region "Methods"

        Public Sub New(ByVal content As Microsoft.Xna.Framework.Content.ContentManager, ByVal assetname As String)
            MyBase.New(content, assetname)
        End Sub

    #End Region

        Public Sub DrawTintable( _
            ByVal transform As Matrix, _
            ByVal camera As Camera2, _
            ByVal pVerticeslights As Single)

            ' Created on each call, so every DrawTintable issues its own batch.
            Dim batcher As New InstanceBatcher
            batcher.Add(GetCollisionData().TintInstances, transform)
            batcher.Flush(camera)
        End Sub

    End Class
End Namespace
