Imports Microsoft.Xna.Framework.Content

''' <summary>
''' Runtime reader of InstancingBatch (which InstancedModel2 loads): the batch reads its parts from the
''' stream itself.
''' </summary>
Friend NotInheritable Class InstancingBatchReader
    Inherits ContentTypeReader(Of InstancingBatch)

    Protected Overrides Function Read(ByVal input As ContentReader, ByVal existingInstance As InstancingBatch) As InstancingBatch
        Return New InstancingBatch(input)
    End Function

End Class
