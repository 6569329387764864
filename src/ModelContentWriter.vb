' Content pipeline writer that serializes a MeshPartCollector by having it write itself to the
' output. The runtime type name and the reader name come from StringResolver lookups.
Imports Microsoft.Xna.Framework
Imports Microsoft.Xna.Framework.Content.Pipeline.Serialization.Compiler

<ContentTypeWriter()> _
Friend NotInheritable Class ModelContentWriter : Inherits ContentTypeWriter(Of MeshPartCollector)
    Protected Overrides Sub Write(ByVal output As ContentWriter, ByVal value As MeshPartCollector)
        value.WriteTo(output)
    End Sub

    Public Overrides Function GetRuntimeType(ByVal targetPlatform As TargetPlatform) As String
        Return StringResolver.Lookup(1016175069)
    End Function

    Public Overrides Function GetRuntimeReader(ByVal targetPlatform As TargetPlatform) As String
        Return StringResolver.Lookup(1016175010)
    End Function
End Class
