' A model whose tag carries instance data. DrawInstanced hands that data and one transform to a
' fresh DrawBatcher and draws it with the camera.
Imports Microsoft.Xna.Framework

Namespace Alneren.XNA.Graphics
    Friend NotInheritable Class CSuperInstancedModel
        Inherits TaggedModel(Of CSuperInstancedModelTag)

    #Region "Methods"

        Public Sub New(ByVal content As Microsoft.Xna.Framework.Content.ContentManager, ByVal assetname As String)
            MyBase.New(content, assetname)
        End Sub
        
    #End Region
        
        Public Sub DrawInstanced( _
            ByVal transform As Matrix, _
            ByVal camera As Camera2, _
            ByVal pVerticeslights As Single)

            ' A new batcher is created on each call, so no queued state carries over between
            ' calls.
            Dim batcher As New DrawBatcher
            batcher.Add(GetCollisionData().Instances, transform)
            batcher.Draw(camera)
        End Sub
        
    End Class
End Namespace
