Namespace Alneren.XNA.Graphics
    ''' <summary>
    ''' A CModel whose Model.Tag, read by the tag's content reader, is kept typed. The tag is taken
    ''' once at construction, so a later SetTag or SetModel does not change it.
    ''' </summary>
    Friend Class TaggedModel(Of TTag As CSuperModelTag)
        Inherits CModel

    #Region "Methods"

        Public Sub New(ByVal content As Microsoft.Xna.Framework.Content.ContentManager, ByVal assetname As String)
            MyBase.New(content, assetname)
            CollisionData = DirectCast(GetTag(), TTag)
        End Sub

        Public Function GetCollisionData() As TTag
            Return CollisionData
        End Function

    #End Region

        Protected CollisionData As TTag

    End Class
End Namespace
