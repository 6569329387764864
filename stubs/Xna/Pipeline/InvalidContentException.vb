' Part of the stand-in for the XNA Framework 3.1 (which does not run here): InvalidContentException, which fails a
' content build.
Namespace Microsoft.Xna.Framework.Content.Pipeline

    Public Class InvalidContentException
        Inherits Exception

        Public Sub New(message As String)
            MyBase.New(message)
        End Sub
    End Class

End Namespace
