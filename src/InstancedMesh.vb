Imports Microsoft.Xna.Framework
Imports Microsoft.Xna.Framework.Graphics

''' <summary>
''' A class to perform instanced model rendering.
''' </summary>
''' <remarks></remarks>
Friend NotInheritable Class InstancedMesh

    ''' <summary>
    ''' meshPartSize is the index count, meshPartCount the vertex count and meshPartStride the bytes
    ''' per vertex. Draw calls use meshPartSize \ 3 triangles.
    ''' </summary>
    Private meshPartSize As Integer

    Private meshPartCount As Integer
    Private meshPartStride As Integer

    Private meshVertexDeclaration As Graphics.VertexDeclaration
    Private meshVertexBuffer As Graphics.VertexBuffer
    Private meshIndexBuffer As Graphics.IndexBuffer

    Private iEffect As Graphics.Effect
    Private effectMustRefreshHandle As Boolean

    Private gd As Graphics.GraphicsDevice

    Private instancesPerBatch As Integer
    Private instanceDataBuffer As Graphics.DynamicVertexBuffer
    Private originalVertexElements As Graphics.VertexElement()

    Private buffersExtended As Boolean

    Private transformBatch(39) As Matrix
    Private hueBatch(39) As Vector4

    Friend Sub New(ByVal input As Content.ContentReader, ByVal d As Graphics.GraphicsDevice)

        gd = d

        ' The read order must match the order in which the content was written.
        meshPartSize = input.ReadInt32()
        meshPartCount = input.ReadInt32()
        meshPartStride = input.ReadInt32()

        meshVertexDeclaration = input.ReadObject(Of Graphics.VertexDeclaration)()
        meshVertexBuffer = input.ReadObject(Of Graphics.VertexBuffer)()
        meshIndexBuffer = input.ReadObject(Of Graphics.IndexBuffer)()

        ' The effect arrives through a callback, so iEffect stays Nothing until the shared
        ' resource is resolved.
        input.ReadSharedResource(Of Graphics.Effect)(AddressOf OnEffectLoaded)

        ' Copies per batch. Index values are 16-bit, so copies times vertex count must stay within
        ' 65535, and the shader constant arrays hold 40. E.g. 2000 vertices give 32 copies and 500
        ' give 40. A mesh with zero vertices throws DivideByZeroException here.
        Dim m As Integer = 65535 \ meshPartCount

        instancesPerBatch = Math.Min(m, 40)

        ' Kept so each mode switch appends to the loaded layout rather than to an earlier
        ' override.
        originalVertexElements = meshVertexDeclaration.GetVertexElements()


    End Sub


    Friend Sub SetInstancingMode(ByVal shaderPipeline As InstancingMode)
        'this method is called when switching between any of the four instancing modes

        Select Case shaderPipeline
            Case InstancingMode.ShaderInstancing
                SwitchToShaderInstancing()
            Case InstancingMode.HardwareInstancing
                SwitchToHardwareInstancing()
        End Select


        ' The next ApplyRenderState selects the technique named after the mode, so technique names
        ' must match the enum member names.
        effectMustRefreshHandle = True

    End Sub

    Private Sub SwitchToShaderInstancing()
        'store the current instance index (System.Single) as an additional parameter in each vertex
        'use the instance index to retrieve the instance transform from shader constants without CPU involvement

        If buffersExtended = False Then
            ' The buffers are extended only once. A second pass would add another 4 bytes per
            ' vertex and multiply the copies again.
            ExtendVertexBuffer()
            ExtendIndexBuffer()

            buffersExtended = True
        End If

        ' After extension the stride includes the appended float, so stride - 4 addresses the copy
        ' number written by ExtendVertexBuffer.
        Dim offset As Integer = meshPartStride - 4
        Dim usageIndex As Byte = 1
        Dim stream As Short = 0
        Dim elements As Graphics.VertexElement() = New Graphics.VertexElement(0) {}
        elements(0) = New Graphics.VertexElement(stream, CShort(offset), VertexElementFormat.[Single], VertexElementMethod.Default, VertexElementUsage.TextureCoordinate, usageIndex)

        Dim additionalVertexDataElements As Graphics.VertexElement() = elements
        UpdateVertexDeclaration(additionalVertexDataElements)

    End Sub

    Private Sub SwitchToHardwareInstancing()
        'fill extra vertex fields with 4 Vector4 which collectively describe the matrix transform of each instance

        Dim vertexElements As Graphics.VertexElement() = New Graphics.VertexElement(3) {}
        ' Four Vector4 elements in stream 1, at offsets 0, 16, 32 and 48 with usage TEXCOORD1 to
        ' TEXCOORD4. That is 64 bytes, one Matrix per instance.
        Dim offset As Short = 0
        Dim usageIndex As Byte = 1
        Dim stream As Short = 1

        For i As Integer = 0 To vertexElements.Length - 1
            vertexElements(i) = New Graphics.VertexElement(stream, offset, VertexElementFormat.Vector4, VertexElementMethod.Default, VertexElementUsage.TextureCoordinate, usageIndex)

            offset += 16S
            usageIndex += CByte(1)
        Next

        UpdateVertexDeclaration(vertexElements)

    End Sub

    Private Sub UpdateVertexDeclaration(ByVal additionalVertexDataElements As Graphics.VertexElement())

        'create new overriding vertex declaration

        meshVertexDeclaration.Dispose()

        ' The replaced declaration has been disposed. Extra elements always follow the original
        ' ones.
        Dim elementCount As Integer = originalVertexElements.Length + additionalVertexDataElements.Length
        Dim overridingVertexElements As Graphics.VertexElement() = New Graphics.VertexElement(elementCount - 1) {}

        originalVertexElements.CopyTo(overridingVertexElements, 0)
        additionalVertexDataElements.CopyTo(overridingVertexElements, originalVertexElements.Length)

        meshVertexDeclaration = New Graphics.VertexDeclaration(gd, overridingVertexElements)
    End Sub

    Private Sub ExtendVertexBuffer()

        ' Builds instancesPerBatch copies of all vertices, each vertex followed by its copy number as a
        ' Single. E.g. stride 32, 100 vertices and 40 copies give 36 * 100 * 40 = 144000 bytes.
        Dim sourceData As Byte() = New Byte(meshPartCount * meshPartStride - 1) {}
        meshVertexBuffer.GetData(Of Byte)(sourceData)
        meshVertexBuffer.Dispose()


        Dim oldStride As Integer = meshPartStride
        ' The stride is updated here, before the declaration offset is computed from it.
        meshPartStride += 4
        Dim extendedData As Byte() = New Byte(meshPartCount * meshPartStride * instancesPerBatch - 1) {}
        Dim outPos As Integer = 0
        Dim instance As Integer = 0

        While instance < instancesPerBatch
            'iterate by the number of copies of the base instance data
            Dim inPos As Integer = 0
            Dim instanceIndex As Byte() = BitConverter.GetBytes(CSng(instance))
            Dim vertex As Integer = 0

            While vertex < meshPartCount
                'iterate by the number of vertex structs in the buffer

                'copy one vertex structure into the extended vertex buffer
                Array.Copy(sourceData, inPos, extendedData, outPos, oldStride)
                outPos += oldStride
                inPos += oldStride

                'copy unique instance # into the extended vertex buffer
                instanceIndex.CopyTo(extendedData, outPos)
                outPos += instanceIndex.Length
                vertex += 1
            End While
            instance += 1
        End While

        meshVertexBuffer = New Graphics.VertexBuffer(gd, extendedData.Length, BufferUsage.None)
        meshVertexBuffer.SetData(Of Byte)(extendedData)
    End Sub

    Private Sub ExtendIndexBuffer()

        Dim sourceIndices As UShort() = New UShort(meshPartSize - 1) {}
        meshIndexBuffer.GetData(Of UShort)(sourceIndices)
        meshIndexBuffer.Dispose()

        Dim extendedIndices As UShort() = New UShort(meshPartSize * instancesPerBatch - 1) {}
        Dim outPos As Integer = 0
        Dim instance As Integer = 0

        While instance < instancesPerBatch
            ' Copy k reuses the source indices shifted by k * vertex count. The result stays below
            ' 65536 because of the instancesPerBatch bound.
            Dim vertexOffset As Integer = instance * meshPartCount
            Dim n As Integer = 0

            While n < meshPartSize
                extendedIndices(outPos) = CUShort(sourceIndices(n) + vertexOffset)
                outPos += 1
                n += 1
            End While
            instance += 1
        End While

        ' Size is in bytes, 2 per 16-bit index.
        meshIndexBuffer = New Graphics.IndexBuffer(gd, 2 * extendedIndices.Length, BufferUsage.None, IndexElementSize.SixteenBits)
        meshIndexBuffer.SetData(Of UShort)(extendedIndices)

    End Sub

    ''' <summary>
    ''' instanceHues is read only by shader instancing. It must then have at least as many entries
    ''' as instanceTransforms, or CopyTo throws.
    ''' </summary>
    Public Sub DrawInstances(ByVal p As InstancingMode, _
                                      ByVal instanceTransforms As Generic.List(Of Matrix), _
                                      ByVal instanceHues As Generic.List(Of Vector4), _
                                      ByVal ta As Single, _
                                      ByVal view As Matrix, _
                                      ByVal projection As Matrix)

        ' This mode skips the shared Begin/End and sets up the full state for each instance.
        If p = InstancingMode.NoInstancingOrStateBatching Then
            DrawWithoutStateBatching(instanceTransforms.ToArray, ta, view, projection)
            Exit Sub
        End If

        ApplyRenderState(p, view, projection, ta)

        iEffect.Begin()
        Dim i As Integer = 0
        While i < iEffect.CurrentTechnique.Passes.Count

            iEffect.CurrentTechnique.Passes(i).Begin()
            Select Case p
                Case InstancingMode.ShaderInstancing
                    DrawUsingShaderInstancing(instanceTransforms, instanceHues)
                Case InstancingMode.HardwareInstancing
                    DrawUsingHardwareInstancing(instanceTransforms.ToArray)
                Case InstancingMode.NoInstancing
                    DrawUsingNoInstancing(instanceTransforms.ToArray)
            End Select
            iEffect.CurrentTechnique.Passes(i).End()
            i += 1
        End While

        iEffect.End()

    End Sub

    Private Sub ApplyRenderState(ByVal shaderPipeline As InstancingMode, ByVal view As Matrix, ByVal projection As Matrix, ByVal ta As Single)

        gd.VertexDeclaration = meshVertexDeclaration
        gd.Vertices(0).SetSource(meshVertexBuffer, 0, meshPartStride)
        gd.Indices = meshIndexBuffer

        ' The technique is looked up only after a mode change. Until SetInstancingMode is first
        ' called, the effect keeps its current technique.
        If effectMustRefreshHandle = True Then
            Dim n As String = shaderPipeline.ToString()
            iEffect.CurrentTechnique = iEffect.Techniques(n)
            effectMustRefreshHandle = False
        End If

        iEffect.Parameters(StringResolver.Lookup(1016161768)).SetValue(view)
        iEffect.Parameters(StringResolver.Lookup(1016147567)).SetValue(projection)
        iEffect.Parameters(StringResolver.Lookup(1016161791)).SetValue(ta)

    End Sub

    Private Sub DrawUsingShaderInstancing(ByVal instanceTransforms As Generic.List(Of Matrix), ByVal instanceHues As Generic.List(Of Vector4))
        'preconditions:  - current vertex buffer has already been extended with indices into additional instance constants
        '                - we are within the scope of a Begin() End() block of the effect

        Dim r As Integer = 0
        While r < instanceTransforms.Count

            'each shader pass has a hardcoded amount of maximum instances that it can render properly
            Dim c As Integer = instanceTransforms.Count - r
            ' Batches hold at most instancesPerBatch instances; e.g. 100 instances with instancesPerBatch 40 draw 40, 40
            ' and 20.
            If c > instancesPerBatch Then c = instancesPerBatch

            ' The full 40-entry arrays are uploaded. Slots past c hold older values, but no drawn
            ' copy reads them.
            instanceTransforms.CopyTo(r, transformBatch, 0, c)
            instanceHues.CopyTo(r, hueBatch, 0, c)

            iEffect.Parameters(StringResolver.Lookup(1016161779)).SetValue(transformBatch)
            iEffect.Parameters(StringResolver.Lookup(1016161688)).SetValue(hueBatch)


            'must apply effect changes to the video device prior to drawing
            'call commitchanges instead of terminating the block with .End()
            iEffect.CommitChanges()
            gd.DrawIndexedPrimitives(Graphics.PrimitiveType.TriangleList, 0, 0, c * meshPartCount, 0, c * meshPartSize \ 3)

            r += instancesPerBatch

        End While


    End Sub

    Private Sub DrawUsingHardwareInstancing(ByVal instanceTransforms As Matrix())
        'preconditions: - the vertex declaration has been extended with 4 vector4's to form a matrix per instance in a second stream

        Dim instanceDataCount As Integer = 64 * instanceTransforms.Length

        ' The buffer only grows and is reused by smaller frames. Discard avoids waiting on its
        ' previous contents.
        If IsNothing(instanceDataBuffer) _
           OrElse instanceDataBuffer.SizeInBytes < instanceDataCount Then

            If IsNothing(instanceDataBuffer) = False Then instanceDataBuffer.Dispose()

            instanceDataBuffer = New Graphics.DynamicVertexBuffer(gd, instanceDataCount, Graphics.BufferUsage.WriteOnly)
        End If

        instanceDataBuffer.SetData(Of Matrix)(instanceTransforms, 0, instanceTransforms.Length, SetDataOptions.Discard)

        Dim sm As VertexStreamCollection = gd.Vertices

        'draw the mesh data once for each instance
        sm(0).SetFrequencyOfIndexData(instanceTransforms.Length)

        'the second stream holds one transform per instance
        sm(1).SetSource(instanceDataBuffer, 0, 64)

        ' Stream 0 repeats the mesh once per instance while stream 1 advances one matrix per
        ' instance.
        sm(1).SetFrequencyOfInstanceData(1)

        gd.DrawIndexedPrimitives(Graphics.PrimitiveType.TriangleList, 0, 0, meshPartCount, 0, meshPartSize \ 3)
        ' Both streams are unbound, so ApplyRenderState must rebind stream 0 before the next draw.
        sm(0).SetSource(Nothing, 0, 0)
        sm(1).SetSource(Nothing, 0, 0)
    End Sub


    Private Sub DrawUsingNoInstancing(ByVal instanceTransforms As Matrix())

        Dim sharedVertStageParam As Graphics.EffectParameter
        sharedVertStageParam = iEffect.Parameters(StringResolver.Lookup(1016161699))

        'typical render loop, draw the model once per instance through shared parameter changes

        Dim v As Integer = 0
        While v < instanceTransforms.Length

            sharedVertStageParam.SetValue(instanceTransforms(v))
            ' The world value changes inside an active pass, so it must be committed before each
            ' draw.
            iEffect.CommitChanges()
            gd.DrawIndexedPrimitives(Graphics.PrimitiveType.TriangleList, 0, 0, meshPartCount, 0, meshPartSize \ 3)
            v += 1
        End While

    End Sub

    Private Sub DrawWithoutStateBatching(ByVal instanceTransforms As Matrix(), ByVal ta As Single, ByVal view As Matrix, ByVal projection As Matrix)

        Dim worldParam As Graphics.EffectParameter
        worldParam = iEffect.Parameters(StringResolver.Lookup(1016161699))

        Dim i As Integer = 0
        While i < instanceTransforms.Length

            ' The world is set before Begin so the pass picks it up. Passing NoInstancing means a
            ' pending technique refresh selects that technique.
            worldParam.SetValue(instanceTransforms(i))
            ApplyRenderState(InstancingMode.NoInstancing, view, projection, ta)

            iEffect.Begin()
            For Each pass As Graphics.EffectPass In iEffect.CurrentTechnique.Passes

                pass.Begin()
                gd.DrawIndexedPrimitives(Graphics.PrimitiveType.TriangleList, 0, 0, meshPartCount, 0, meshPartSize \ 3)
                pass.[End]()
            Next

            iEffect.[End]()
            i += 1

        End While
    End Sub

    Private Sub OnEffectLoaded(ByVal dEffect As Graphics.Effect)

        iEffect = dEffect
    End Sub

End Class
