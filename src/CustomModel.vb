' Loads a model asset through the base class and hands out skinned-model animators built on it,
' while refusing direct mesh drawing.
Imports Microsoft.Xna.Framework
Imports Microsoft.Xna.Framework.Content

Friend NotInheritable Class CustomModel
    Inherits Alneren.XNA.Graphics.CModel

    Public Sub New(ByVal content As ContentManager, ByVal assetName As String)
        MyBase.New(content, assetName)
    End Sub

    Public Function CreateInstance() As SkinnedModelAnimator
        Return New SkinnedModelAnimator(GetModel())
    End Function

    Public Overrides Sub DrawMeshes(ByVal transform As Matrix, ByVal camera As Camera2)
        ' Every call throws NotSupportedException, whatever the arguments.
        Throw New NotSupportedException(StringResolver.Lookup(1016173715))
    End Sub
End Class
