Imports Microsoft.Xna.Framework.Content

Friend NotInheritable Class OrientedBoxReader
    Inherits ContentTypeReader(Of InstancedModel3)

    ''' <summary>
    ''' Ignores existingInstance and always builds a new InstancedModel3 from the input.
    ''' </summary>
    Protected Overrides Function Read(ByVal input As ContentReader, ByVal existingInstance As InstancedModel3) As InstancedModel3
        Return New InstancedModel3(input)
    End Function

End Class
