' Part of the stand-in for the XNA Framework 3.1 (which does not run here): ExternalReference(Of T), a reference to
' content kept in another file.
Namespace Microsoft.Xna.Framework.Content.Pipeline

    Public NotInheritable Class ExternalReference(Of T)
        Inherits ContentItem

        Private ReadOnly _filename As String

        Public Sub New(filename As String)
            _filename = filename
        End Sub

        ''' <summary>The file name as given.</summary>
        Public ReadOnly Property Filename As String
            Get
                Return _filename
            End Get
        End Property
    End Class

End Namespace
