' Part of the stand-in for the XNA Framework 3.1 (which does not run here): ContentBuildLogger, where processors report
' to whoever runs the build (the build's own context supplies one).
Namespace Microsoft.Xna.Framework.Content.Pipeline

    Public MustInherit Class ContentBuildLogger
        Protected Sub New()
        End Sub

        ''' <summary>Reports a warning; the message is a format string for messageArgs.</summary>
        Public MustOverride Sub LogWarning(helpLink As String, contentIdentity As ContentIdentity, message As String, ParamArray messageArgs As Object())
    End Class

End Namespace
