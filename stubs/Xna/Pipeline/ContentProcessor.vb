' Part of the stand-in for the XNA Framework 3.1 (which does not run here): ContentProcessor(Of TInput, TOutput) and
' the attribute that names a processor.
Namespace Microsoft.Xna.Framework.Content.Pipeline

    ''' <summary>Turns one kind of build-time content into another.</summary>
    Public MustInherit Class ContentProcessor(Of TInput, TOutput)
        Protected Sub New()
        End Sub

        Public MustOverride Function Process(input As TInput, context As ContentProcessorContext) As TOutput
    End Class

    <AttributeUsage(AttributeTargets.Class)>
    Public Class ContentProcessorAttribute
        Inherits Attribute

        ''' <summary>The name a build tool shows for the processor.</summary>
        Public Property DisplayName As String
    End Class

End Namespace
