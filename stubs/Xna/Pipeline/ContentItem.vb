' Part of the stand-in for the XNA Framework 3.1 (which does not run here): ContentItem and ContentIdentity, the base of
' the content pipeline's build-time objects and where they came from.
Namespace Microsoft.Xna.Framework.Content.Pipeline

    Public Class ContentItem
        Public Property Name As String
        Public Property Identity As ContentIdentity
    End Class

    ''' <summary>The source file a piece of content came from.</summary>
    Public Class ContentIdentity
        Public Property SourceFilename As String
    End Class

End Namespace
