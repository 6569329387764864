' A runtime tag that adds an InstancedMeshSet to CSuperModelTag, plus its reader. ReadTintableTag
' reads the base model fields first and then builds the InstancedMeshSet from the same stream.
' This matches the order in which CSuperTintableInstancedModelTagContentWriter writes base content
' and then tint data.
Imports Microsoft.Xna.Framework.Content

Namespace Alneren.XNA.Graphics
    Friend NotInheritable Class CSuperTintableInstancedModelTag
        Inherits CSuperModelTag
        Friend TintInstances As InstancedMeshSet

    #Region "Methods"

        Public Function GetTintInstances() As InstancedMeshSet
            Return TintInstances
        End Function
        
    #End Region

    End Class

    Friend NotInheritable Class CSuperTintableInstancedModelTagReader
        Inherits ContentTypeReader(Of CSuperTintableInstancedModelTag)

    #Region "Methods"

        Friend Shared Sub ReadTintableTag( _
            ByVal input As ContentReader, _
            ByVal value As CSuperTintableInstancedModelTag)
            ' Prints a fixed trace line to the console on every read.
            Console.WriteLine("m_superinstancedmodeltag.read:060")

            CSuperModelTagReader.ReadSuperModelTag(input, value)
            value.TintInstances = New InstancedMeshSet(input)
        End Sub

        Protected Overrides Function Read( _
            ByVal input As ContentReader, _
            ByVal value As CSuperTintableInstancedModelTag) As CSuperTintableInstancedModelTag

            ' A new tag is created on every read, and the value argument is unused.
            Dim tag As New CSuperTintableInstancedModelTag
            ReadTintableTag(input, tag)
            Return tag
        End Function
        
    #End Region

    End Class
End Namespace
