Imports Microsoft.Xna.Framework
Imports Microsoft.Xna.Framework.Content.Pipeline.Serialization.Compiler

<ContentTypeWriterAttribute()>
Friend NotInheritable Class SceneContentWriter
    Inherits ContentTypeWriter(Of MeshPartCollector)

    Public Sub New()
    End Sub

    Protected Overrides Sub Write(ByVal output As ContentWriter, ByVal value As MeshPartCollector)
        ' Serialization is handed to the model itself; what it writes must be what the reader
        ' named in GetRuntimeReader expects.
        value.WriteTo(output)
    End Sub

    ''' <summary>
    ''' Tells the content pipeline what .NET type will store our asset data.
    ''' </summary>
    ''' <param name="targetPlatform">Target platform the data is destined for.</param>
    ''' <returns>The namespace-qualified name of the runtime asset type.</returns>
    Public Overrides Function GetRuntimeType(ByVal targetPlatform As TargetPlatform) As String
        ' The pipeline records this type name in the compiled asset, so it must name the runtime
        ' type exactly.
        Return StringResolver.Lookup(1016175931)
    End Function

    ''' <summary>
    ''' Tells the content pipeline what ContentTypeReader object
    ''' should be used to load our asset data.
    ''' </summary>
    ''' <param name="targetPlatform">Target platform the data is destined for.</param>
    ''' <returns>The namespace-qualified name of the runtime ContentTypeReader object.</returns>
    Public Overrides Function GetRuntimeReader(ByVal targetPlatform As TargetPlatform) As String
        ' This must name the reader that pairs with this writer.
        Return StringResolver.Lookup(1016175263)
    End Function

End Class
