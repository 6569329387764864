' Adds a Vector3 vertex array to CModelTag. GetVertices returns that same array object, not a
' copy.
Imports Microsoft.Xna.Framework

Namespace Alneren.XNA.Graphics
    Public Class CSuperModelTag
        Inherits CModelTag
        
    #Region "Methods"

        Public Function GetVertices() As Vector3()
            Return Vertices
        End Function
        
    #End Region

        Friend Vertices() As Vector3

    End Class
End Namespace
