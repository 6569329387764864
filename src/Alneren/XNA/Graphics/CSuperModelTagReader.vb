Imports Microsoft.Xna.Framework
Imports Microsoft.Xna.Framework.Content

Namespace Alneren.XNA.Graphics
    Friend NotInheritable Class CSuperModelTagReader
        Inherits ContentTypeReader(Of CSuperModelTag)

    #Region "Methods"

        ''' <summary>
        ''' Reads the base tag, then the position array, in the same order as
        ''' CSuperModelTagContentWriter.WriteModelTagContent.
        ''' </summary>
        Public Shared Sub ReadSuperModelTag( _
            ByVal input As ContentReader, _
            ByVal value As CSuperModelTag)

            ' The base fields are read before the vertex array, and that order must match the
            ' writer exactly or the stream position would be wrong for every later read.
            CModelTagReader.ReadModelTag(input, value)
            value.Vertices = input.ReadObject(Of Vector3())()
        End Sub

        Protected Overrides Function Read( _
            ByVal input As ContentReader, _
            ByVal value As CSuperModelTag) As CSuperModelTag

            ' The value argument is ignored, and a new tag is created and filled on every call, so
            ' no earlier instance is reused.
            Dim tag As New CSuperModelTag
            ReadSuperModelTag(input, tag)
            Return tag
        End Function

    #End Region
        
    End Class

End Namespace
