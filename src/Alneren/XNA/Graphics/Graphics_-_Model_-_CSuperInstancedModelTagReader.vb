' A runtime tag that adds instance data to CSuperModelTag, plus the reader that rebuilds it from
' compiled content. ReadInstancedTag fills a tag in two steps: the base model fields first, then
' an InstancedModel3 built from the same reader. The stream must hold them in that order.
Imports Microsoft.Xna.Framework.Content

Namespace Alneren.XNA.Graphics
    Friend NotInheritable Class CSuperInstancedModelTag
        Inherits CSuperModelTag
        Friend Instances As InstancedModel3

    #Region "Methods"

        Public Function GetInstances() As InstancedModel3
            Return Instances
        End Function
        
    #End Region

    End Class

    Friend NotInheritable Class CSuperInstancedModelTagReader
        Inherits ContentTypeReader(Of CSuperInstancedModelTag)

    #Region "Methods"

        Friend Shared Sub ReadInstancedTag( _
            ByVal input As ContentReader, _
            ByVal value As CSuperInstancedModelTag)

            CSuperModelTagReader.ReadSuperModelTag(input, value)
            value.Instances = New InstancedModel3(input)
        End Sub

        ''' <summary>
        ''' Ignores the value passed in and always returns a newly filled tag.
        ''' </summary>
        Protected Overrides Function Read( _
            ByVal input As ContentReader, _
            ByVal value As CSuperInstancedModelTag) As CSuperInstancedModelTag

            Dim tag As New CSuperInstancedModelTag
            ReadInstancedTag(input, tag)
            Return tag
        End Function

    #End Region
        
    End Class
End Namespace
