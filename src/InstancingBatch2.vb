' Holds one mesh read from content and draws many copies of it with one effect, in one of several
' modes. The constructor reads counts, buffers and the declaration, and works out the batch size.
' SetInstancingMode extends the vertex declaration, and for the shader mode the buffers too, then
' flags a technique switch that the next Draw picks up. Draw binds buffers and shader constants
' through SetDrawState, then runs each effect pass and calls the per-mode draw routine. For the
' shader mode the mesh is copied up to 40 times into one buffer, each copy tagged with its copy
' number, so one draw call covers a whole batch.
Imports Microsoft.Xna.Framework
Imports Microsoft.Xna.Framework.Graphics
Imports Microsoft.Xna.Framework.Content

Friend NotInheritable Class InstancingBatch2
    ' An instanced array is really just a wrapper around a mesh.
    Private mWriteIndexCount As Integer
    Private mWriteVertexCount As Integer
    ''' <summary>
    ''' Byte size of one vertex. It grows by 4 once the shader-mode buffer adds a float per vertex,
    ''' and it is the stride used for stream 0 and by CalculateBounds.
    ''' </summary>
    Private mWriteVertexStride As Integer
    ''' <summary>
    ''' Replaced by AugmentVertexDeclaration on each mode switch, while mVertexElements keeps the
    ''' base elements untouched.
    ''' </summary>
    Private mVertexDeclaration As VertexDeclaration
    Private mVertexBuffer As VertexBuffer
    Private mIndexBuffer As IndexBuffer
    Private mEffect As Effect    ' Optionally shared.
    ''' <summary>
    ''' Set by SetInstancingMode so that the next SetDrawState selects the technique named after the
    ''' mode.
    ''' </summary>
    Private mInvalidateState As Boolean
    Private mGraphicsDevice As GraphicsDevice
    'Hardware instancing support.
    Private mMaxInstancesPerBatch As Integer
    ''' <summary>
    ''' Holds one 64-byte Matrix per instance for the hardware mode, and is reallocated only when
    ''' too small.
    ''' </summary>
    Private mDynamicInstanceBuffer As DynamicVertexBuffer
    Private mVertexElements As VertexElement()
    ''' <summary>
    ''' Guards the one-time copying of the vertex and index buffers in SetInstanceStreams.
    ''' </summary>
    Private mInitialized As Boolean
    ' Work buffers for shader constant animation.
    Private mConstantBuffer() As Matrix = New Matrix(39) {}
    Private mConstantVector() As Vector4 = New Vector4(39) {}

    Friend Sub New(ByVal reader As ContentReader, ByVal gd As GraphicsDevice)
        ' count is how many whole copies of the mesh fit in the 16-bit index range, capped at 40
        ' below. A 1000-vertex mesh gives 65535 \ 1000 = 65, so 40; a 3000-vertex mesh gives 21.
        ' The vertex count is a divisor, so it must be non-zero.
        Dim count As Integer
        mGraphicsDevice = gd ' Stash the Graphics Device.

        ' Read the vertices and indices.
        mWriteIndexCount = reader.ReadInt32()
        mWriteVertexCount = reader.ReadInt32()
        mWriteVertexStride = reader.ReadInt32()
        mVertexDeclaration = reader.ReadObject(Of VertexDeclaration)()
        mVertexBuffer = reader.ReadObject(Of VertexBuffer)()
        mIndexBuffer = reader.ReadObject(Of IndexBuffer)()

        ' Load the shared effect (optional).
        reader.ReadSharedResource(Of Effect)(AddressOf Me.ReceiveSharedEffect)

        ' Calculate how many instances we can draw in a single batch.
        count = (UShort.MaxValue \ mWriteVertexCount)

        ' Limit the instances per batch to the size of the shader constant arrays.
        mMaxInstancesPerBatch = Math.Min(count, 40)
        ' Keep the base vertex elements.
        mVertexElements = mVertexDeclaration.GetVertexElements()
    End Sub

    ''' <summary>
    ''' Only the two instanced modes change the declaration, but every mode sets the invalidate flag
    ''' so the next draw switches technique.
    ''' </summary>
    Friend Sub SetInstancingMode(ByVal renderingMode As InstancingStrategy)
        Select Case renderingMode
            Case InstancingStrategy.ShaderInstancing
                SetInstanceStreams()
            Case InstancingStrategy.HardwareInstancing
                SetVertexStreams()
        End Select
        mInvalidateState = True
    End Sub

    Private Sub SetInstanceStreams()
        If Not mInitialized Then
            InitializeVertexBuffer()
            InitializeIndexBuffer()
            mInitialized = True
        End If

        ' After the first call mWriteVertexStride already includes the appended float, so stride -
        ' 4 is that float's offset. The element reads it on stream 0 as a one-float texture
        ' coordinate with usage index 1.
        Dim instance_stream_index As Integer = mWriteVertexStride - 4
        Const instance_stream_number As Byte = 1
        Const stream_offset As Short = 0
        Dim extraElement As New VertexElement(stream_offset, CShort(instance_stream_index), VertexElementFormat.Single, VertexElementMethod.Default, VertexElementUsage.TextureCoordinate, instance_stream_number)
        Dim extraElements() As VertexElement = New VertexElement() {extraElement}

        AugmentVertexDeclaration(extraElements)
    End Sub

    Private Sub SetVertexStreams()
        Dim extraElements(3) As VertexElement
        Dim offset As Short = 0
        Dim usageIndex As Byte = 1
        Dim stream As Short = 1

        ' Adds four Vector4 texture coordinates with usage indices 1 to 4 at offsets 0, 16, 32 and
        ' 48 on stream 1. Together they are the four rows of one 64-byte Matrix per instance, as
        ' written by DoHardwareInstancedDraw.
        For i As Integer = 0 To extraElements.Length - 1
            extraElements(i) = New VertexElement(stream, offset, VertexElementFormat.Vector4, VertexElementMethod.Default, VertexElementUsage.TextureCoordinate, usageIndex)
            offset += 16S
            usageIndex += CByte(1)
        Next

        AugmentVertexDeclaration(extraElements)
    End Sub

    Private Sub AugmentVertexDeclaration(ByVal extraElements() As VertexElement)
        mVertexDeclaration.Dispose()

        ' Always starts from the base elements saved in the constructor, so switching modes
        ' repeatedly does not stack extra elements; the old declaration is disposed first.
        Dim elements As Integer = mVertexElements.Length + extraElements.Length
        Dim declarations(elements - 1) As VertexElement
        mVertexElements.CopyTo(declarations, 0)
        extraElements.CopyTo(declarations, mVertexElements.Length)
        mVertexDeclaration = New VertexDeclaration(mGraphicsDevice, declarations)
    End Sub

    Private Sub InitializeVertexBuffer()
        Dim vertices(mWriteVertexCount * mWriteVertexStride - 1) As Byte
        mVertexBuffer.GetData(Of Byte)(vertices)
        mVertexBuffer.Dispose()
        Dim vertexSize As Integer = mWriteVertexStride
        mWriteVertexStride += 4
        ' Each copy repeats every vertex, with a 4-byte float holding the copy number after each
        ' one. Example: stride 32 becomes 36; with 100 vertices and 40 copies the buffer is 144000
        ' bytes, and vertex 5 of copy 2 starts at (2*100+5)*36 = 7380.
        Dim extVertices(mWriteVertexCount * mWriteVertexStride * mMaxInstancesPerBatch - 1) As Byte
        Dim dstIndex As Integer = 0
        For instance As Integer = 0 To mMaxInstancesPerBatch - 1
            Dim srcIndex As Integer = 0
            Dim inst() As Byte = BitConverter.GetBytes(CSng(instance))
            For vertex As Integer = 0 To mWriteVertexCount - 1
                Array.Copy(vertices, srcIndex, extVertices, dstIndex, vertexSize)
                dstIndex += vertexSize
                srcIndex += vertexSize
                'copy instance index at end of the vertex
                inst.CopyTo(extVertices, dstIndex)
                dstIndex += inst.Length
            Next vertex
        Next instance
        mVertexBuffer = New VertexBuffer(mGraphicsDevice, extVertices.Length, BufferUsage.None)
        mVertexBuffer.SetData(Of Byte)(extVertices)
    End Sub

    Private Sub InitializeIndexBuffer()
        Dim indices(mWriteIndexCount - 1) As UShort
        mIndexBuffer.GetData(Of UShort)(indices)
        mIndexBuffer.Dispose()
        Dim extIndices(mWriteIndexCount * mMaxInstancesPerBatch - 1) As UShort
        Dim dstIndex As Integer = 0
        For instance As Integer = 0 To mMaxInstancesPerBatch - 1
            ' Each copy's indices point into its own block of vertices: with 500 vertices, index
            ' 10 of copy 3 becomes 1510. The 40 cap and the 65535 \ vertex-count limit keep the
            ' largest value at most 65534, so CUShort does not overflow.
            Dim indexOffset As Integer = (instance * mWriteVertexCount)
            For index As Integer = 0 To mWriteIndexCount - 1
                extIndices(dstIndex) = CUShort(indices(index) + indexOffset)
                dstIndex += 1
            Next index
        Next instance
        ' The size is given in bytes, two per 16-bit index.
        mIndexBuffer = New IndexBuffer(mGraphicsDevice, 2 * extIndices.Length, BufferUsage.None, IndexElementSize.SixteenBits)
        mIndexBuffer.SetData(Of UShort)(extIndices)
    End Sub

    Public Sub Draw(ByVal renderingMode As InstancingStrategy, ByVal instanceTransforms As List(Of Matrix), ByVal instanceOffsets As List(Of Vector4), ByVal alpha As Single, ByVal view As Matrix, ByVal projection As Matrix)
        ' This mode runs its own effect Begin and End for every instance, so it skips the shared
        ' pass loop below.
        If renderingMode = InstancingStrategy.NoInstancingOrStateBatching Then
            DoStateBatchedNoInstancingDraw(instanceTransforms.ToArray(), alpha, view, projection)
            Return
        End If

        SetDrawState(renderingMode, view, projection, alpha)

        mEffect.Begin()
        ' The per-mode routine runs inside every pass, so a multi-pass technique draws all
        ' instances once per pass.
        For pass As Integer = 0 To mEffect.CurrentTechnique.Passes.Count - 1
            mEffect.CurrentTechnique.Passes(pass).Begin()

            Select Case renderingMode
                Case InstancingStrategy.ShaderInstancing
                    DoShaderAnimatedInstancedDraw(instanceTransforms, instanceOffsets)
                Case InstancingStrategy.HardwareInstancing
                    DoHardwareInstancedDraw(instanceTransforms.ToArray(), instanceOffsets.ToArray())
                Case InstancingStrategy.NoInstancing
                    DoStateBatchedNoInstancingDraw(instanceTransforms.ToArray())
            End Select

            mEffect.CurrentTechnique.Passes(pass).[End]()
        Next pass
        mEffect.[End]()
    End Sub

    Private Sub SetDrawState(ByVal renderingMode As InstancingStrategy, ByVal view As Matrix, ByVal projection As Matrix, ByVal alpha As Single)
        ' These things are set on a per draw basis.
        mGraphicsDevice.VertexDeclaration = mVertexDeclaration
        ' Stream 0 is bound again on every draw because the hardware path clears both stream
        ' sources after drawing.
        mGraphicsDevice.Vertices(0).SetSource(mVertexBuffer, 0, mWriteVertexStride)
        mGraphicsDevice.Indices = mIndexBuffer

        ' If the render mode has changed, switch to the matching technique.
        If mInvalidateState Then
            ' The effect must contain a technique whose name equals the mode's enum name.
            Dim technique As String = renderingMode.ToString()
            mEffect.CurrentTechnique = mEffect.Techniques(technique)
            mInvalidateState = False
        End If

        ' Set the per draw shader constants.
        mEffect.Parameters(StringResolver.Lookup(1016161768)).SetValue(view)
        mEffect.Parameters(StringResolver.Lookup(1016147567)).SetValue(projection)
        mEffect.Parameters(StringResolver.Lookup(1016161791)).SetValue(alpha)
    End Sub

    Private Sub DoShaderAnimatedInstancedDraw(ByVal instanceTransforms As List(Of Matrix), ByVal instanceOffsets As List(Of Vector4))
        Dim index As Integer = 0
        ' Example with a cap of 40 and 95 instances: batches of 40, 40 and 15. In the last batch,
        ' constant slots 15 to 39 keep the previous batch's values, but only copies 0 to 14 are
        ' drawn. instanceOffsets must hold at least as many items as instanceTransforms, or CopyTo
        ' throws.
        While index < instanceTransforms.Count
            Dim batch As Integer = (instanceTransforms.Count) - index
            If batch > mMaxInstancesPerBatch Then
                batch = mMaxInstancesPerBatch
            End If
            instanceTransforms.CopyTo(index, mConstantBuffer, 0, batch)
            instanceOffsets.CopyTo(index, mConstantVector, 0, batch)
            mEffect.Parameters(StringResolver.Lookup(1016161779)).SetValue(mConstantBuffer)
            mEffect.Parameters(StringResolver.Lookup(1016161688)).SetValue(mConstantVector)
            mEffect.CommitChanges()
            ' Draws the first batch * vertex-count vertices of the copied buffer, at three indices
            ' per triangle.
            mGraphicsDevice.DrawIndexedPrimitives(PrimitiveType.TriangleList, 0, 0, (batch * mWriteVertexCount), 0, (batch * mWriteIndexCount \ 3))
            index += mMaxInstancesPerBatch
        End While
    End Sub

    Private Sub DoHardwareInstancedDraw(ByVal instanceTransforms() As Matrix, ByVal instanceOffsets() As Vector4)
        ' This value is a size in bytes, 64 per Matrix: 10 transforms need 640 bytes. The buffer
        ' is replaced only when it is too small, so it keeps the largest size seen so far.
        Dim instanceCount As Integer = (64 * instanceTransforms.Length)
        If mDynamicInstanceBuffer Is Nothing OrElse mDynamicInstanceBuffer.SizeInBytes < instanceCount Then
            If mDynamicInstanceBuffer IsNot Nothing Then
                mDynamicInstanceBuffer.Dispose()
            End If
            mDynamicInstanceBuffer = New DynamicVertexBuffer(mGraphicsDevice, instanceCount, BufferUsage.WriteOnly)
        End If
        mDynamicInstanceBuffer.SetData(Of Matrix)(instanceTransforms, 0, instanceTransforms.Length, SetDataOptions.Discard)
        Dim streams As VertexStreamCollection = mGraphicsDevice.Vertices
        ' Stream 0 repeats the mesh once per transform, and stream 1 steps one 64-byte matrix per
        ' instance to feed the four Vector4 elements added by SetVertexStreams.
        streams(0).SetFrequencyOfIndexData(instanceTransforms.Length)
        streams(1).SetSource(mDynamicInstanceBuffer, 0, 64)
        streams(1).SetFrequencyOfInstanceData(1)
        mGraphicsDevice.DrawIndexedPrimitives(PrimitiveType.TriangleList, 0, 0, mWriteVertexCount, 0, (mWriteIndexCount \ 3))
        ' Clearing the sources here, stream 0 included, is why SetDrawState binds the mesh again
        ' on each draw.
        streams(0).SetSource(Nothing, 0, 0)
        streams(1).SetSource(Nothing, 0, 0)
    End Sub

    ''' <summary>
    ''' Runs inside a pass already begun by Draw. CommitChanges pushes each new world matrix to the
    ''' device before its draw call.
    ''' </summary>
    Private Sub DoStateBatchedNoInstancingDraw(ByVal instanceTransforms() As Matrix)
        Dim worldParameter As EffectParameter = mEffect.Parameters(StringResolver.Lookup(1016161699))
        For i As Integer = 0 To instanceTransforms.Length - 1
            worldParameter.SetValue(instanceTransforms(i))
            mEffect.CommitChanges()
            mGraphicsDevice.DrawIndexedPrimitives(PrimitiveType.TriangleList, 0, 0, mWriteVertexCount, 0, (mWriteIndexCount \ 3))
        Next i
    End Sub

    ' Draws each instance on its own, with a full effect pass per instance.
    Private Sub DoStateBatchedNoInstancingDraw(ByVal instanceTransforms() As Matrix, ByVal masterAlpha As Single, ByVal view As Matrix, ByVal projection As Matrix)
        ' The world matrix is set before SetDrawState, which touches only view, projection, alpha
        ' and the technique, so the world value is kept. A pending technique switch here selects
        ' the NoInstancing technique.
        Dim worldParameter As EffectParameter = mEffect.Parameters(StringResolver.Lookup(1016161699))
        For i As Integer = 0 To instanceTransforms.Length - 1
            worldParameter.SetValue(instanceTransforms(i))
            SetDrawState(InstancingStrategy.NoInstancing, view, projection, masterAlpha)
            mEffect.Begin()
            For Each pass As EffectPass In mEffect.CurrentTechnique.Passes
                pass.Begin()
                mGraphicsDevice.DrawIndexedPrimitives(PrimitiveType.TriangleList, 0, 0, mWriteVertexCount, 0, (mWriteIndexCount \ 3))
                pass.[End]()
            Next pass
            mEffect.[End]()
        Next i
    End Sub

    Friend Function CalculateBounds() As BoundingBox
        Dim data(mWriteVertexCount - 1) As VertexPositionNormalTexture
        ' Reads each vertex at mWriteVertexStride spacing as a VertexPositionNormalTexture and
        ' keeps only its Position to build an axis-aligned box.
        mVertexBuffer.GetData(Of VertexPositionNormalTexture)(0, data, 0, mWriteVertexCount, mWriteVertexStride)
        Dim points(mWriteVertexCount - 1) As Vector3
        For i As Integer = 0 To data.Length - 1
            points(i) = data(i).Position
        Next i
        Return BoundingBox.CreateFromPoints(points)
    End Function

    ''' <summary>
    ''' The content reader calls this once the shared effect has been read, which can be after the
    ''' constructor returns, so mEffect is not available inside the constructor.
    ''' </summary>
    Private Sub ReceiveSharedEffect(ByVal effect As Effect)
        mEffect = effect
    End Sub

End Class
