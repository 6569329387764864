' Base runtime tag and its reader. The tag has no fields and ReadModelTag reads nothing, so a
' CModelTag consumes no data from the stream.
Imports Microsoft.Xna.Framework.Content

Namespace Alneren.XNA.Graphics
    Public Class CModelTag
    End Class

    Friend NotInheritable Class CModelTagReader
        Inherits ContentTypeReader(Of CModelTag)

    #Region "Methods"

        Public Shared Sub ReadModelTag( _
            ByVal input As ContentReader, _
            ByVal value As CModelTag)
        End Sub

        ''' <summary>
        ''' The value argument is ignored, and a new tag is always created.
        ''' </summary>
        Protected Overrides Function Read( _
            ByVal input As ContentReader, _
            ByVal value As CModelTag) As CModelTag

            Dim tag As New CModelTag
            ReadModelTag(input, tag)
            Return tag
        End Function

    #End Region

    End Class
End Namespace
