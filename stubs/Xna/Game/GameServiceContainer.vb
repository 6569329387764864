' Part of the stand-in for the XNA Framework 3.1 (which does not run here): GameServiceContainer, the game's services
' by type (the GraphicsDeviceManager registers itself as IGraphicsDeviceService).
Namespace Microsoft.Xna.Framework

    Public Class GameServiceContainer
        Implements IServiceProvider

        Private ReadOnly _services As New Dictionary(Of Type, Object)

        Friend Sub New()
        End Sub

        Friend Sub AddService(serviceType As Type, provider As Object)
            If serviceType Is Nothing Then Throw New ArgumentNullException("serviceType")
            If provider Is Nothing Then Throw New ArgumentNullException("provider")
            If _services.ContainsKey(serviceType) Then Throw New ArgumentException("A service of this type is already registered.")
            _services.Add(serviceType, provider)
        End Sub

        ''' <summary>The service registered for that type, or Nothing.</summary>
        Public Function GetService(serviceType As Type) As Object Implements IServiceProvider.GetService
            If serviceType Is Nothing Then Throw New ArgumentNullException("serviceType")
            Dim provider As Object = Nothing
            _services.TryGetValue(serviceType, provider)
            Return provider
        End Function
    End Class

End Namespace
