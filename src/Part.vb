Imports Microsoft.Xna.Framework
Imports Microsoft.Xna.Framework.Content
Imports Microsoft.Xna.Framework.Graphics

''' <summary>
''' One part of an InstancedModel3: a mesh read from one MeshPartCollector.WriteTo record and drawn
''' for many instances with lighting. For shader instancing the buffers are replaced once by copies
''' that repeat the mesh for every slot in a batch.
''' </summary>
Friend NotInheritable Class Part
    Private _indexCount As Integer
    Private _vertexCount As Integer
    Private _vertexStride As Integer
    Private _vertexElements As VertexElement()
    Private _vertexDeclaration As VertexDeclaration
    Private _vertexBuffer As VertexBuffer
    Private _indexBuffer As IndexBuffer
    Private _effect As Effect
    Private _device As GraphicsDevice
    Private _techniqueChanged As Boolean
    Private _maxInstancesPerBatch As Integer
    Private _instanceBuffer As DynamicVertexBuffer
    Private _extended As Boolean
    Private _transforms(39) As Matrix

    ''' <summary>
    ''' The processors pass the index count first, then the vertex count and the stride, so the
    ''' record is read in that order (as InstancingBatch2 reads it).
    ''' </summary>
    Friend Sub New(ByVal reader As ContentReader, ByVal device As GraphicsDevice)
        _device = device
        _indexCount = reader.ReadInt32()
        _vertexCount = reader.ReadInt32()
        _vertexStride = reader.ReadInt32()
        _vertexElements = reader.ReadObject(Of VertexElement())()
        _vertexBuffer = reader.ReadObject(Of VertexBuffer)()
        _indexBuffer = reader.ReadObject(Of IndexBuffer)()
        reader.ReadSharedResource(Of Effect)(AddressOf ReceiveSharedEffect)

        _vertexDeclaration = New VertexDeclaration(device, _vertexElements)
        ' 16-bit indices and the 40-entry shader constant array cap the copies per batch.
        _maxInstancesPerBatch = Math.Min(UShort.MaxValue \ _vertexCount, 40)
    End Sub

    Friend Sub SetInstancingMode(ByVal mode As InstancingPolicy)
        Select Case mode
            Case InstancingPolicy.ShaderInstancing
                ' The buffers are widened only once, because every widening adds 4 more bytes to
                ' the stride. The copy number then sits in the last 4 bytes of each vertex.
                If Not _extended Then
                    ExtendVertexBuffer()
                    ExtendIndexBuffer()
                    _extended = True
                End If
                AugmentVertexDeclaration(New VertexElement() {New VertexElement(0, CShort(_vertexStride - 4), VertexElementFormat.Single, VertexElementMethod.Default, VertexElementUsage.TextureCoordinate, 1)})
            Case InstancingPolicy.HardwareInstancing
                ' Four Vector4 elements in stream 1 make one 64-byte Matrix per instance.
                Dim extraElements(3) As VertexElement
                For i As Integer = 0 To 3
                    extraElements(i) = New VertexElement(1, CShort(16 * i), VertexElementFormat.Vector4, VertexElementMethod.Default, VertexElementUsage.TextureCoordinate, CByte(i + 1))
                Next
                AugmentVertexDeclaration(extraElements)
        End Select
        ' Makes the next draw switch the effect to the technique named after the mode.
        _techniqueChanged = True
    End Sub

    Private Sub AugmentVertexDeclaration(ByVal extraElements() As VertexElement)
        _vertexDeclaration.Dispose()
        Dim declarations(_vertexElements.Length + extraElements.Length - 1) As VertexElement
        _vertexElements.CopyTo(declarations, 0)
        extraElements.CopyTo(declarations, _vertexElements.Length)
        _vertexDeclaration = New VertexDeclaration(_device, declarations)
    End Sub

    Private Sub ExtendVertexBuffer()
        Dim vertices(_vertexCount * _vertexStride - 1) As Byte
        _vertexBuffer.GetData(Of Byte)(vertices)
        _vertexBuffer.Dispose()
        Dim vertexSize As Integer = _vertexStride
        _vertexStride += 4
        Dim extended(_vertexCount * _vertexStride * _maxInstancesPerBatch - 1) As Byte
        Dim destination As Integer = 0
        For instance As Integer = 0 To _maxInstancesPerBatch - 1
            ' The copy number is stored as a float, so the shader can pick its transform with it.
            Dim copyNumber() As Byte = BitConverter.GetBytes(CSng(instance))
            For vertex As Integer = 0 To _vertexCount - 1
                Array.Copy(vertices, vertex * vertexSize, extended, destination, vertexSize)
                destination += vertexSize
                copyNumber.CopyTo(extended, destination)
                destination += copyNumber.Length
            Next
        Next
        _vertexBuffer = New VertexBuffer(_device, extended.Length, BufferUsage.None)
        _vertexBuffer.SetData(Of Byte)(extended)
    End Sub

    Private Sub ExtendIndexBuffer()
        Dim indices(_indexCount - 1) As UShort
        _indexBuffer.GetData(Of UShort)(indices)
        _indexBuffer.Dispose()
        Dim extended(_indexCount * _maxInstancesPerBatch - 1) As UShort
        For instance As Integer = 0 To _maxInstancesPerBatch - 1
            ' The indices of copy k are shifted by k times the vertex count.
            For index As Integer = 0 To _indexCount - 1
                extended(instance * _indexCount + index) = CUShort(indices(index) + instance * _vertexCount)
            Next
        Next
        ' The size is in bytes: 2 per 16-bit index.
        _indexBuffer = New IndexBuffer(_device, 2 * extended.Length, BufferUsage.None, IndexElementSize.SixteenBits)
        _indexBuffer.SetData(Of UShort)(extended)
    End Sub

    Public Sub Draw(ByVal mode As InstancingPolicy, ByVal instances As List(Of Matrix), ByVal view As Matrix, ByVal projection As Matrix, ByVal lightIntensity As Single, ByVal lightDirection As Vector3, ByVal ambient As Single, ByVal diffuse As Single)
        SetDrawState(mode, view, projection, lightIntensity, lightDirection, ambient, diffuse)

        ' This mode runs a full Begin and pass loop for each instance.
        If mode = InstancingPolicy.NoInstancingOrStateBatching Then
            Dim worldParameter As EffectParameter = _effect.Parameters(StringResolver.Lookup(1016161699))
            For i As Integer = 0 To instances.Count - 1
                worldParameter.SetValue(instances(i))
                _effect.Begin()
                For Each pass As EffectPass In _effect.CurrentTechnique.Passes
                    pass.Begin()
                    _device.DrawIndexedPrimitives(PrimitiveType.TriangleList, 0, 0, _vertexCount, 0, _indexCount \ 3)
                    pass.[End]()
                Next
                _effect.[End]()
            Next
            Return
        End If

        _effect.Begin()
        For Each pass As EffectPass In _effect.CurrentTechnique.Passes
            pass.Begin()
            Select Case mode
                Case InstancingPolicy.ShaderInstancing
                    DrawShaderInstanced(instances)
                Case InstancingPolicy.HardwareInstancing
                    DrawHardwareInstanced(instances.ToArray())
                Case InstancingPolicy.NoInstancing
                    Dim worldParameter As EffectParameter = _effect.Parameters(StringResolver.Lookup(1016161699))
                    For i As Integer = 0 To instances.Count - 1
                        worldParameter.SetValue(instances(i))
                        ' Changed inside a running pass, so it must be committed before each draw.
                        _effect.CommitChanges()
                        _device.DrawIndexedPrimitives(PrimitiveType.TriangleList, 0, 0, _vertexCount, 0, _indexCount \ 3)
                    Next
            End Select
            pass.[End]()
        Next
        _effect.[End]()
    End Sub

    Private Sub SetDrawState(ByVal mode As InstancingPolicy, ByVal view As Matrix, ByVal projection As Matrix, ByVal lightIntensity As Single, ByVal lightDirection As Vector3, ByVal ambient As Single, ByVal diffuse As Single)
        _device.VertexDeclaration = _vertexDeclaration
        _device.Vertices(0).SetSource(_vertexBuffer, 0, _vertexStride)
        _device.Indices = _indexBuffer

        ' Each technique name in the effect must match the mode's enum member name.
        If _techniqueChanged Then
            _effect.CurrentTechnique = _effect.Techniques(mode.ToString())
            _techniqueChanged = False
        End If

        _effect.Parameters(StringResolver.Lookup(1016161768)).SetValue(view)
        _effect.Parameters(StringResolver.Lookup(1016147567)).SetValue(projection)
        _effect.Parameters("LightIntensity").SetValue(lightIntensity)
        _effect.Parameters("LightDirection").SetValue(lightDirection)
        _effect.Parameters("Ambient").SetValue(ambient)
        _effect.Parameters("Diffuse").SetValue(diffuse)
    End Sub

    Private Sub DrawShaderInstanced(ByVal instances As List(Of Matrix))
        Dim index As Integer = 0
        While index < instances.Count
            ' What is left, capped at one batch: 95 instances with a cap of 40 draw as 40, 40, 15.
            Dim batch As Integer = Math.Min(instances.Count - index, _maxInstancesPerBatch)
            instances.CopyTo(index, _transforms, 0, batch)
            _effect.Parameters(StringResolver.Lookup(1016161779)).SetValue(_transforms)
            _effect.CommitChanges()
            _device.DrawIndexedPrimitives(PrimitiveType.TriangleList, 0, 0, batch * _vertexCount, 0, batch * _indexCount \ 3)
            index += _maxInstancesPerBatch
        End While
    End Sub

    Private Sub DrawHardwareInstanced(ByVal instances() As Matrix)
        ' The buffer only grows: 64 bytes per Matrix.
        Dim size As Integer = 64 * instances.Length
        If _instanceBuffer Is Nothing OrElse _instanceBuffer.SizeInBytes < size Then
            If _instanceBuffer IsNot Nothing Then _instanceBuffer.Dispose()
            _instanceBuffer = New DynamicVertexBuffer(_device, size, BufferUsage.WriteOnly)
        End If
        _instanceBuffer.SetData(Of Matrix)(instances, 0, instances.Length, SetDataOptions.Discard)
        Dim streams As VertexStreamCollection = _device.Vertices
        streams(0).SetFrequencyOfIndexData(instances.Length)
        streams(1).SetSource(_instanceBuffer, 0, 64)
        streams(1).SetFrequencyOfInstanceData(1)
        _device.DrawIndexedPrimitives(PrimitiveType.TriangleList, 0, 0, _vertexCount, 0, _indexCount \ 3)
        ' Unbinds both streams so later draws do not read this instance buffer.
        streams(0).SetSource(Nothing, 0, 0)
        streams(1).SetSource(Nothing, 0, 0)
    End Sub

    ''' <summary>
    ''' Takes the first three floats of each of the first copy's vertices as its position, so
    ''' position must lead the vertex format. This also holds after shader instancing widened the
    ''' buffer, since the first copy comes first.
    ''' </summary>
    Friend Function CalculateBounds() As BoundingBox
        Dim data(_vertexCount * _vertexStride - 1) As Byte
        _vertexBuffer.GetData(Of Byte)(data, 0, data.Length)
        Dim points(_vertexCount - 1) As Vector3
        For i As Integer = 0 To _vertexCount - 1
            Dim offset As Integer = i * _vertexStride
            points(i) = New Vector3(BitConverter.ToSingle(data, offset), BitConverter.ToSingle(data, offset + 4), BitConverter.ToSingle(data, offset + 8))
        Next
        Return BoundingBox.CreateFromPoints(points)
    End Function

    ''' <summary>
    ''' The content reader calls this once the shared effect is loaded, which can be after the
    ''' constructor has returned.
    ''' </summary>
    Private Sub ReceiveSharedEffect(ByVal effect As Effect)
        _effect = effect
    End Sub
End Class
