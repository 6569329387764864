' Runtime model read from content data as a list of parts that are all drawn under one shared
' instancing policy. The constructor gets the graphics device from the reader's services, reads
' the parts, chooses a policy that IsModeSupported accepts, pushes it to every part and merges the
' parts' bounds. Draw hands the same list of instance transforms to each part in turn.
Imports Microsoft.Xna.Framework
Imports Microsoft.Xna.Framework.Content
Imports Microsoft.Xna.Framework.Graphics

Friend NotInheritable Class InstancedModel3
    Private device As GraphicsDevice
    Private _bounds As BoundingBox
    Private _policy As InstancingPolicy
    Private subsets As New List(Of Part)

    Friend Sub New(ByVal reader As ContentReader)
        device = getDevice(reader)

        ' The stream holds an Int32 part count followed by each part's data, which Part reads in
        ' order.
        Dim count As Integer = reader.ReadInt32
        For i = 0 To count - 1
            subsets.Add(New Part(reader, device))
        Next

        ' ShaderInstancing is preferred; otherwise the enum is stepped upward from
        ' HardwareInstancing until a supported value is found.
        If IsModeSupported(InstancingPolicy.ShaderInstancing) Then
            SetMode(InstancingPolicy.ShaderInstancing)
        Else
            Dim candidate As InstancingPolicy = InstancingPolicy.HardwareInstancing
            Do Until IsModeSupported(candidate)
                candidate = CType(CInt(candidate) + 1, InstancingPolicy)
            Loop
            SetMode(candidate)
        End If

        For i = 0 To subsets.Count - 1
            ' The first part seeds the box and each later part is merged into it; with zero parts,
            ' _bounds keeps its default value.
            If i = 0 Then _bounds = subsets(i).CalculateBounds() Else _bounds = BoundingBox.CreateMerged(_bounds, subsets(i).CalculateBounds())
        Next
    End Sub

    Public Function PartCount() As Integer
        Return subsets.Count
    End Function

    Private Shared Function getDevice(ByVal reader As ContentReader) As GraphicsDevice
        Dim services As IServiceProvider = reader.ContentManager.ServiceProvider
        Dim graphicsService As IGraphicsDeviceService = CType(services.GetService(GetType(IGraphicsDeviceService)), IGraphicsDeviceService)
        Return graphicsService.GraphicsDevice
    End Function

    Public Function Mode() As InstancingPolicy
        Return _policy
    End Function

    ''' <summary>
    ''' Storing the policy and pushing it to every part keeps Mode() and the parts in agreement.
    ''' </summary>
    Public Sub SetMode(ByVal policy As InstancingPolicy)
        _policy = policy
        For Each subset In subsets
            subset.SetInstancingMode(policy)
        Next
    End Sub

    Public Function IsModeSupported(ByVal policy As InstancingPolicy) As Boolean
        ' Only HardwareInstancing carries a requirement, a pixel shader major version of 3 or
        ' higher; every other policy reports as supported.
        Return policy <> InstancingPolicy.HardwareInstancing OrElse Not (device.GraphicsDeviceCapabilities.PixelShaderVersion.Major < 3)
    End Function

    Public Sub Draw(ByVal instances As List(Of Matrix), ByVal view As Matrix, ByVal projection As Matrix, ByVal lightIntensity As Single, ByVal lightDirection As Vector3, ByVal ambient As Single, ByVal diffuse As Single)
        ' An empty instance list draws nothing and touches no part.
        If instances.Count = 0 Then Return

        For i = 0 To subsets.Count - 1
            subsets(i).Draw(_policy, instances, view, projection, lightIntensity, lightDirection, ambient, diffuse)
        Next
    End Sub

    Public Function Bounds() As BoundingBox
        Return _bounds
    End Function
End Class
