' Wraps an XNA Model so it can be drawn with a camera and queried for bounds. Every constructor
' sets the wrapped model and then calls InitializeBounds, which runs BuildBoundingBox over the raw
' vertex buffers to get an axis-aligned box in model space and a sphere around it. This class
' computes the bounds only there, so SetModel or later bone changes leave GetBounds and
' GetBoundingSphere describing the earlier geometry. Drawing pushes World, View and Projection
' into each mesh effect. DrawWithCamera also sets alpha render state first; the shared DrawModel
' does the same parameter work for any Model without touching render state.
Imports Microsoft.Xna.Framework
Imports Microsoft.Xna.Framework.Graphics

Namespace Alneren.XNA.Graphics
    Public Class CModel

    #Region "Methods"

        Public Sub New()
            MyBase.New()
            XnaModel = New Model()
            InitializeBounds()
        End Sub

        Public Sub New(ByVal sourceModel As Model)
            MyBase.New()
            XnaModel = sourceModel
            InitializeBounds()
        End Sub

        Public Sub New(ByVal content As Microsoft.Xna.Framework.Content.ContentManager, ByVal assetname As String)
            MyBase.New()
            XnaModel = content.Load(Of Model)(assetname)
            InitializeBounds()
        End Sub

        ''' <summary>
        ''' Runs after XnaModel is set in every constructor. Bounds is computed first because the
        ''' sphere is derived from it.
        ''' </summary>
        Private Sub InitializeBounds()
            Bounds = BuildBoundingBox(True)
            ' CreateFromBoundingBox centers the sphere on the box and uses half the diagonal as
            ' the radius. For example, a box from (0,0,0) to (2,2,2) gives center (1,1,1) and a
            ' radius of about 1.732.
            BoundingRadius = BoundingSphere.CreateFromBoundingBox(Bounds)
        End Sub

    #End Region

    #Region "Utility Methods"

        Public Function GetBones() As ModelBoneCollection
            Return XnaModel.Bones
        End Function

        Public Function GetMeshes() As ModelMeshCollection
            Return XnaModel.Meshes
        End Function

        Public Function GetRoot() As ModelBone
            Return XnaModel.Root
        End Function

        Public Function GetTag() As Object
            Return XnaModel.Tag
        End Function

        Public Sub SetTag(ByVal tag As Object)
            XnaModel.Tag = tag
        End Sub

        Public Sub CopyAbsoluteBoneTransformsTo(ByVal destinationBoneTransforms() As Matrix)
            XnaModel.CopyAbsoluteBoneTransformsTo(destinationBoneTransforms)
        End Sub

        Public Sub CopyBoneTransformsFrom(ByVal sourceBoneTransforms() As Matrix)
            XnaModel.CopyBoneTransformsFrom(sourceBoneTransforms)
        End Sub

        Public Sub CopyBoneTransformsTo(ByVal destinationBoneTransforms() As Matrix)
            XnaModel.CopyBoneTransformsTo(destinationBoneTransforms)
        End Sub

    #End Region

    #Region "Properties"

        Protected XnaModel As Model
        Public Function GetModel() As Model
            Return XnaModel
        End Function
        Public Sub SetModel(ByVal value As Model)
            XnaModel = value
        End Sub

    #End Region

        Protected Bounds As BoundingBox

        ''' <summary>
        ''' A BoundingSphere enclosing Bounds, filled in by InitializeBounds.
        ''' </summary>
        Protected BoundingRadius As BoundingSphere

        Private basiceffect As BasicEffect

        ''' <summary>
        ''' Every mesh part gets the same effect instance. A parameter set through any one mesh
        ''' therefore affects all parts.
        ''' </summary>
        Public Sub ApplyEffect(ByVal newEffect As Effect)
            For Each mesh As ModelMesh In XnaModel.Meshes
                For Each meshPart As ModelMeshPart In mesh.MeshParts
                    meshPart.Effect = newEffect
                Next
            Next
        End Sub

        ''' <summary>
        ''' Sets source-over blending: color = src*alpha + dest*(1-alpha), so white at alpha 0.25
        ''' over black gives 0.25. The alpha test (Greater, reference 0) drops pixels whose alpha is
        ''' exactly 0, so those write no depth.
        ''' </summary>
        Public Shared Sub SetAlphaRenderState(ByVal gfx As GraphicsDevice)
            ' Turn on alpha testing.           
            gfx.RenderState.AlphaBlendEnable = True
            gfx.RenderState.AlphaTestEnable = True
            gfx.RenderState.AlphaFunction = CompareFunction.Greater
            gfx.RenderState.AlphaSourceBlend = Microsoft.Xna.Framework.Graphics.Blend.SourceAlpha
            gfx.RenderState.AlphaDestinationBlend = Microsoft.Xna.Framework.Graphics.Blend.InverseSourceAlpha
            gfx.RenderState.AlphaBlendOperation = BlendFunction.Add
            gfx.RenderState.ReferenceAlpha = 0

            'enable depth buffer 
            gfx.RenderState.DepthBufferEnable = True
            gfx.RenderState.DepthBufferWriteEnable = True

            gfx.RenderState.SourceBlend = Microsoft.Xna.Framework.Graphics.Blend.SourceAlpha
            gfx.RenderState.DestinationBlend = Microsoft.Xna.Framework.Graphics.Blend.InverseSourceAlpha
            ' Faces wound counterclockwise are culled, so only clockwise triangles are drawn.
            gfx.RenderState.CullMode = CullMode.CullCounterClockwiseFace
        End Sub

        ''' <summary>
        ''' Render state is set before drawing because DrawMeshes changes none. Callers of the
        ''' shared DrawModel must set it themselves.
        ''' </summary>
        Public Sub DrawWithCamera(ByVal transform As Matrix, ByVal camera As Camera2)
            SetAlphaRenderState(camera.Host().GraphicsDevice)
            DrawMeshes(transform, camera)
        End Sub
        
        ''' <summary>
        ''' Each effect must expose parameters named World, View and Projection. The parameter
        ''' collection returns Nothing for an unknown name, so SetValue would then throw.
        ''' </summary>
        Public Overridable Sub DrawMeshes(ByVal transform As Matrix, ByVal camera As Camera2)

            For Each mesh As ModelMesh In XnaModel.Meshes
                For Each meshEffect As Effect In mesh.Effects
                    meshEffect.Parameters("World").SetValue(transform)
                    meshEffect.Parameters("View").SetValue(camera.View())
                    meshEffect.Parameters("Projection").SetValue(camera.Projection())
                Next
                mesh.Draw()
            Next
        End Sub

        ''' <summary>
        ''' Does the same per-mesh parameter setup as DrawMeshes, but for any Model and without
        ''' using an instance.
        ''' </summary>
        Public Shared Sub DrawModel(ByVal sourceModel As Model, ByVal transform As Matrix, ByVal camera As Camera2)

            For Each mesh As ModelMesh In sourceModel.Meshes
                For Each meshEffect As Effect In mesh.Effects
                    meshEffect.Parameters("World").SetValue(transform)
                    meshEffect.Parameters("View").SetValue(camera.View())
                    meshEffect.Parameters("Projection").SetValue(camera.Projection())
                Next
                mesh.Draw()
            Next
        End Sub

        Public Function GetBounds() As BoundingBox
            Return Bounds
        End Function

        Public Function GetBoundingSphere() As BoundingSphere
            Return BoundingRadius
        End Function

        ''' <summary>
        ''' Reads each mesh part's vertices as raw bytes and takes the first 12 bytes of every
        ''' vertex as the X, Y and Z floats, so the position must be the first vertex element. With
        ''' ExactBounds each position is first moved by its mesh's parent-bone absolute transform;
        ''' otherwise the local positions are used.
        ''' </summary>
        Private Function BuildBoundingBox(ByVal ExactBounds As Boolean) As BoundingBox
            ' Holds one absolute matrix per bone, indexed by ModelBone.Index, so each mesh can
            ' look up its parent bone's placement.
            Dim meshesværeticesblevtransformed(GetBones().Count - 1) As Matrix
            CopyAbsoluteBoneTransformsTo(meshesværeticesblevtransformed)
            ' Max starts at the smallest float and min at the largest, so the first vertex
            ' replaces both. With no vertices they stay like this and the box is inverted.
            Dim calculatedbounds_max As New Vector3(Single.MinValue, Single.MinValue, Single.MinValue)
            Dim calculatedbounds_min As New Vector3(Single.MaxValue, Single.MaxValue, Single.MaxValue)
            For Each ndx As ModelMesh In GetMeshes()
                Dim absoluteTransform As Matrix = meshesværeticesblevtransformed(ndx.ParentBone.Index)
                For Each meshPart As ModelMeshPart In ndx.MeshParts
                    Dim vertexStride As Integer = meshPart.VertexStride
                    Dim numVertices As Integer = meshPart.NumVertices
                    ' With a stride of 32 and 3 vertices this allocates 96 bytes, and the
                    ' positions sit at offsets 0, 32 and 64.
                    Dim vertexData(vertexStride * numVertices - 1) As Byte
                    ' The read starts at the stream offset plus BaseVertex whole vertices: offset
                    ' 0, BaseVertex 10 and stride 32 start at byte 320. The final 1 copies
                    ' contiguous bytes.
                    ndx.VertexBuffer.GetData(Of Byte)(meshPart.StreamOffset + meshPart.BaseVertex * vertexStride, vertexData, 0, vertexData.Length, 1)
                    Dim vertexIndex As Integer = 0
                    While vertexIndex < vertexData.Length
                        Dim x As Single = BitConverter.ToSingle(vertexData, vertexIndex)
                        Dim y As Single = BitConverter.ToSingle(vertexData, vertexIndex + 4)
                        Dim z As Single = BitConverter.ToSingle(vertexData, vertexIndex + 8)
                        Dim vertexPosition As New Vector3(x, y, z)
                        Dim vertexPositionTransformed As Vector3
                        vertexPositionTransformed = Vector3.Transform(vertexPosition, absoluteTransform)
                        If ExactBounds Then
                            If vertexPositionTransformed.X < calculatedbounds_min.X Then
                                calculatedbounds_min.X = vertexPositionTransformed.X
                            End If
                            If vertexPositionTransformed.X > calculatedbounds_max.X Then
                                calculatedbounds_max.X = vertexPositionTransformed.X
                            End If

                            If vertexPositionTransformed.Y < calculatedbounds_min.Y Then
                                calculatedbounds_min.Y = vertexPositionTransformed.Y
                            End If
                            If vertexPositionTransformed.Y > calculatedbounds_max.Y Then
                                calculatedbounds_max.Y = vertexPositionTransformed.Y
                            End If

                            If vertexPositionTransformed.Z < calculatedbounds_min.Z Then
                                calculatedbounds_min.Z = vertexPositionTransformed.Z
                            End If
                            If vertexPositionTransformed.Z > calculatedbounds_max.Z Then
                                calculatedbounds_max.Z = vertexPositionTransformed.Z
                            End If
                        Else
                            If vertexPosition.X < calculatedbounds_min.X Then
                                calculatedbounds_min.X = vertexPosition.X
                            End If
                            If vertexPosition.X > calculatedbounds_max.X Then
                                calculatedbounds_max.X = vertexPosition.X
                            End If

                            If vertexPosition.Y < calculatedbounds_min.Y Then
                                calculatedbounds_min.Y = vertexPosition.Y
                            End If
                            If vertexPosition.Y > calculatedbounds_max.Y Then
                                calculatedbounds_max.Y = vertexPosition.Y
                            End If

                            If vertexPosition.Z < calculatedbounds_min.Z Then
                                calculatedbounds_min.Z = vertexPosition.Z
                            End If
                            If vertexPosition.Z > calculatedbounds_max.Z Then
                                calculatedbounds_max.Z = vertexPosition.Z
                            End If
                        End If
                        ' Advances one whole vertex. The buffer length is a multiple of the
                        ' stride, so the loop stops exactly at its end.
                        vertexIndex += vertexStride
                    End While
                Next
            Next
            Return New BoundingBox(calculatedbounds_min, calculatedbounds_max)
        End Function

    End Class
End Namespace
