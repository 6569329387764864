' Part of the stand-in for the XNA Framework 3.1 (which does not run here): StorageDevice, the user's home folder.
Namespace Microsoft.Xna.Framework.Storage

    Public NotInheritable Class StorageDevice
        Friend Sub New()
        End Sub

        Public ReadOnly Property IsConnected As Boolean
            Get
                Return True
            End Get
        End Property

        ''' <summary>The folder &lt;user home&gt;/&lt;titleName&gt;, created when missing.</summary>
        Public Function OpenContainer(titleName As String) As StorageContainer
            If String.IsNullOrEmpty(titleName) Then Throw New ArgumentNullException(NameOf(titleName))
            Dim home As String = Environment.GetFolderPath(Environment.SpecialFolder.Personal)
            If String.IsNullOrEmpty(home) Then home = Environment.GetEnvironmentVariable("HOME")
            If String.IsNullOrEmpty(home) Then home = IO.Directory.GetCurrentDirectory()
            Dim folder As String = IO.Path.Combine(home, titleName)
            IO.Directory.CreateDirectory(folder)
            Return New StorageContainer(folder)
        End Function
    End Class

End Namespace
