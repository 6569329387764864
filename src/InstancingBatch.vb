Imports Microsoft.Xna.Framework
Imports Microsoft.Xna.Framework.Graphics
Imports Microsoft.Xna.Framework.Content

''' <summary>
''' An object containing the data and logic to process a given model.
''' </summary>
Public NotInheritable Class InstancingBatch
    Private renderDevice As GraphicsDevice
    Private partInstancers As New List(Of InstancedMesh)
    Private activeCapability As InstancingMode

    Friend Sub New(reader As ContentReader)
        renderDevice = GetRenderDevice(reader)

        ' The read order must match the content file: the part count, then each part in turn.
        Dim partCount As Integer = reader.ReadInt32
        Dim i As Integer
        For i = 0 To partCount - 1
            partInstancers.Add(New InstancedMesh(reader, renderDevice))
        Next i

        Dim activeType As InstancingMode = InstancingMode.HardwareInstancing
        ' The loop starts at HardwareInstancing and steps through the enum values. SupportsMode is
        ' true for every other mode, so at most one step is taken.
        While Not SupportsMode(activeType)
            activeType = activeType + 1
        End While

        SetMode(activeType)
    End Sub

    Private Shared Function GetRenderDevice(reader As ContentReader) As GraphicsDevice
        Dim service = CType(reader.ContentManager.ServiceProvider.GetService(GetType(IGraphicsDeviceService)), IGraphicsDeviceService)
        Return service.GraphicsDevice
    End Function

    ''' <summary>
    ''' Returns the instancing type being used.
    ''' </summary>
    Public Function GetMode() As InstancingMode
        Return activeCapability
    End Function

    ''' <summary>
    ''' Swaps to the given capability.
    ''' </summary>
    Public Sub SetMode(newLevel As InstancingMode)
        activeCapability = newLevel
        ' Every part gets the same mode, so a model never mixes instancing methods.
        For Each Instancer As InstancedMesh In partInstancers
            Instancer.SetInstancingMode(newLevel)
        Next Instancer
    End Sub

    ''' <summary>
    ''' Gets whether the active graphicsdevice supports the given instancing type.
    ''' </summary>
    Public Function SupportsMode(type As InstancingMode) As Boolean
        ' Only HardwareInstancing needs pixel shader 3.0 or later.
        Return (type <> InstancingMode.HardwareInstancing OrElse renderDevice.GraphicsDeviceCapabilities.PixelShaderVersion.Major >= 3)
    End Function

    ''' <summary>
    ''' Draws every part of the model for a given set of instance data.
    ''' </summary>
    Public Sub DrawBatch(matrices As List(Of Matrix), colors As List(Of Vector4), alphaCutoff As Single, camWorld As Matrix, camViewProj As Matrix, ByRef numDraws As Integer)
        ' An empty instance list draws nothing and leaves numDraws unchanged.
        If matrices.Count = 0 Then Return
        For i = 0 To partInstancers.Count - 1
            partInstancers(i).DrawInstances(activeCapability, matrices, colors, alphaCutoff, camWorld, camViewProj)
            ' numDraws grows by one per part, so a 3-part model adds 3 for each call.
            numDraws = numDraws + 1
        Next i
    End Sub
End Class
