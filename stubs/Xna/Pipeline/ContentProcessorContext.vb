' Part of the stand-in for the XNA Framework 3.1 (which does not run here): ContentProcessorContext, what a processor
' gets from the build that runs it. Whoever runs processors supplies a subclass.
Namespace Microsoft.Xna.Framework.Content.Pipeline

    Public MustInherit Class ContentProcessorContext
        Protected Sub New()
        End Sub

        Public MustOverride ReadOnly Property Logger As ContentBuildLogger

        Public MustOverride ReadOnly Property TargetPlatform As TargetPlatform

        ''' <summary>Builds the referenced source file with the named processor and hands back the result.</summary>
        Public MustOverride Function BuildAndLoadAsset(Of TInput, TOutput)(sourceAsset As ExternalReference(Of TInput), processorName As String) As TOutput

        ''' <summary>Runs the named processor on input and hands back its result.</summary>
        Public MustOverride Function Convert(Of TInput, TOutput)(input As TInput, processorName As String) As TOutput
    End Class

End Namespace
