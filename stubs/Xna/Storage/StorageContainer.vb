' Part of the stand-in for the XNA Framework 3.1 (which does not run here): StorageContainer, a plain folder.
Namespace Microsoft.Xna.Framework.Storage

    Public NotInheritable Class StorageContainer
        Implements IDisposable

        Private ReadOnly _path As String

        Friend Sub New(path As String)
            _path = path
        End Sub

        Public ReadOnly Property Path As String
            Get
                Return _path
            End Get
        End Property

        ''' <summary>Nothing to close: the folder stays.</summary>
        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

End Namespace
