' Loads a set of instanced mesh batches from a content stream, chooses an instancing mode the
' graphics device supports, and draws every batch with the same instance transforms and colors.
' The bounds are the merge of each batch's bounds, computed once at load.
Imports Microsoft.Xna.Framework
Imports Microsoft.Xna.Framework.Content
Imports Microsoft.Xna.Framework.Graphics

Friend NotInheritable Class InstancedMeshSet
    Private _device As GraphicsDevice
    Private _bounds As BoundingBox
    Private _mode As InstancingStrategy
    Private _meshes As New List(Of InstancingBatch2)

    Friend Sub New(ByVal input As ContentReader)
        _device = GetGraphicsDevice(input)
        ' A count prefix is followed by that many batches read in order; the device is fetched
        ' first because each batch is built with it.
        For index As Integer = 0 To input.ReadInt32() - 1
            _meshes.Add(New InstancingBatch2(input, _device))
        Next

        ' Shader instancing is preferred. Otherwise the loop starts at HardwareInstancing and
        ' steps to the next enum value; since only HardwareInstancing can be reported unsupported,
        ' at most one step is taken.
        If IsInstancingSupported(InstancingStrategy.ShaderInstancing) Then
            SetInstancingMode(InstancingStrategy.ShaderInstancing)
        Else
            Dim mode As InstancingStrategy = InstancingStrategy.HardwareInstancing
            While Not IsInstancingSupported(mode)
                mode = CType(mode + 1, InstancingStrategy)
            End While
            SetInstancingMode(mode)
        End If

        ' With no batches, the bounds stay at their default value.
        For index As Integer = 0 To _meshes.Count - 1
            If index = 0 Then
                _bounds = _meshes(index).CalculateBounds()
            Else
                _bounds = BoundingBox.CreateMerged(_bounds, _meshes(index).CalculateBounds())
            End If
        Next
    End Sub

    Private Shared Function GetGraphicsDevice(ByVal input As ContentReader) As GraphicsDevice
        Dim services As IServiceProvider = input.ContentManager.ServiceProvider
        Dim deviceService As IGraphicsDeviceService = CType(services.GetService(GetType(IGraphicsDeviceService)), IGraphicsDeviceService)
        Return deviceService.GraphicsDevice
    End Function

    Public Function GetInstancingMode() As InstancingStrategy
        Return _mode
    End Function

    Public Sub SetInstancingMode(ByVal mode As InstancingStrategy)
        _mode = mode
        ' Every batch gets the new mode, so all of them draw the same way.
        For Each mesh As InstancingBatch2 In _meshes
            mesh.SetInstancingMode(mode)
        Next
    End Sub

    Public Function IsInstancingSupported(ByVal mode As InstancingStrategy) As Boolean
        ' Only HardwareInstancing has a requirement: pixel shader major version 3 or higher.
        Return mode <> InstancingStrategy.HardwareInstancing OrElse Not (_device.GraphicsDeviceCapabilities.PixelShaderVersion.Major < 3)
    End Function

    Public Sub Draw(ByVal instances As List(Of Matrix), ByVal instanceColors As List(Of Vector4), ByVal scale As Single, ByVal view As Matrix, ByVal projection As Matrix)
        ' An empty instance list draws nothing.
        If instances.Count = 0 Then
            Return
        End If
        For index As Integer = 0 To _meshes.Count - 1
            _meshes(index).Draw(_mode, instances, instanceColors, scale, view, projection)
        Next
    End Sub

    Public Function GetBounds() As BoundingBox
        Return _bounds
    End Function
End Class
