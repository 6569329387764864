' Keeps a cloud of randomly coloured point sprites inside a sphere whose radius comes from the
' given Ship, and draws them with one of two loaded effects. The constructor loads both effects
' and builds the vertex array. SetCount rebuilds the array at a new size, and MoveParticles
' jitters each point and pulls strays back onto the sphere. Draw saves part of the device's render
' state, turns on point sprites and blending, draws the array in one or three batches per effect
' pass, then restores those states. The flag set by SetAltEffect picks the point effect over the
' plain one.
Imports Microsoft.Xna.Framework
Imports Microsoft.Xna.Framework.Graphics
Imports Microsoft.Xna.Framework.Content


Friend NotInheritable Class ParticleSwarm
    Private vertField As VertexDeclaration
    Private vertBuffer As PointSpriteBatch.PointVertex()
    Private mTexture As Texture2D
    Private bPoint As Boolean
    Private cSeg As Ship
    Private rand As Random
    Private mEffect As Effect
    Private mPointEffect As Effect
    Private particleCount As Integer
    Private pContent As ContentManager
    Private gdM As GraphicsDeviceManager
    Private graphDev As GraphicsDevice
    Private game As DebugDrawGame
    Private CellSize As Single = 512

    Friend Sub New(ByVal _game As DebugDrawGame, ByVal text As Texture2D, ByVal pCount As Integer, ByVal pointSprite As Boolean, ByVal spawnCell As Ship)
        game = _game
        pContent = _game.Content
        gdM = _game.Graphics
        particleCount = pCount
        mTexture = text
        bPoint = pointSprite
        cSeg = spawnCell
        graphDev = gdM.GraphicsDevice
        rand = New Random
        vertField = New VertexDeclaration(graphDev, PointSpriteBatch.PointVertex.Elements)
        mEffect = pContent.Load(Of Effect)("me")
        mPointEffect = pContent.Load(Of Effect)("pe")
        ' Any failure while binding the texture, such as a missing baseTexture parameter, is
        ' swallowed and leaves that effect without it.
        Try
            mEffect.Parameters("baseTexture").SetValue(mTexture)
            mPointEffect.Parameters("baseTexture").SetValue(mTexture)
        Catch
        End Try
        BuildVertexBuffer()
    End Sub
    Friend Function IsAltEffect() As Boolean
        Return bPoint
    End Function
    Friend Sub SetAltEffect(ByVal f As Boolean)
        bPoint = f
    End Sub
    Friend Function GetCount() As Integer
        Return vertBuffer.Length
    End Function
    Friend Sub SetCount(ByVal n As Integer)
        particleCount = n
        BuildVertexBuffer()
    End Sub
    Private Sub BuildVertexBuffer()
        ' Holds particleCount vertices; a count of 0 gives an empty array, so nothing is drawn.
        vertBuffer = New PointSpriteBatch.PointVertex(particleCount - 1) {}
        Dim n As Integer
        For n = 0 To vertBuffer.Length - 1 Step 1
            vertBuffer(n) = New PointSpriteBatch.PointVertex
            ' Each coordinate is the sine of a random angle times the radius, so it lies in [-r,
            ' r]; with r = 1000 and a draw of 0.25, sin(π/2) = 1 gives 1000. Points start inside a
            ' cube, and MoveParticles clamps the corners onto the sphere.
            vertBuffer(n).Position = New Vector3(CSng(Math.Sin(rand.NextDouble() * 6.2831854820251465)) * cSeg.GetRadius(), CSng(Math.Sin(rand.NextDouble() * 6.2831854820251465)) * cSeg.GetRadius(), CSng(Math.Sin(rand.NextDouble() * 6.2831854820251465)) * cSeg.GetRadius())
            vertBuffer(n).Tint = New Color(New Vector4(CSng(rand.NextDouble()), CSng(rand.NextDouble()), CSng(rand.NextDouble()), 1))
            vertBuffer(n).SetSpriteSize(512.0F)
        Next
        MoveParticles()
    End Sub
    Friend Sub MoveParticles()
        Dim n2 As Integer
        For n2 = 0 To vertBuffer.Length - 1 Step 1
            With vertBuffer(n2)
                .Position = .Position + VectorMath.RandomDirection(rand) * 16.0F
            End With
            ' Squared lengths avoid a square root; with radius 100, a point at (80, 80, 0) has
            ' 12800 > 10000 and is moved to about (70.7, 70.7, 0).
            If vertBuffer(n2).Position.LengthSquared() > cSeg.GetRadius() * cSeg.GetRadius() Then
                vertBuffer(n2).Position = Vector3.Normalize(vertBuffer(n2).Position) * cSeg.GetRadius()
            End If
        Next
    End Sub
    Friend Sub Draw(ByVal cam As Camera2)
        Dim n As Boolean = graphDev.RenderState.PointSpriteEnable
        Dim oSize As Single = graphDev.RenderState.PointSize
        Dim oAlpha As Boolean = graphDev.RenderState.AlphaBlendEnable
        Dim o0p As BlendFunction = graphDev.RenderState.AlphaBlendOperation
        Dim oAlphaSource As Blend = graphDev.RenderState.SourceBlend
        Dim oAlphaDest As Blend = graphDev.RenderState.DestinationBlend
        Dim oArpho As Boolean = graphDev.RenderState.SeparateAlphaBlendEnabled
        Dim oAtpha As Boolean = graphDev.RenderState.AlphaTestEnable
        Dim oATphpa As CompareFunction = graphDev.RenderState.AlphaFunction
        Dim oAlphpa As Integer = graphDev.RenderState.ReferenceAlpha
        Dim rw As Boolean = graphDev.RenderState.DepthBufferWriteEnable
        graphDev.RenderState.PointSpriteEnable = True
        ' The plain effect relies on the fixed point size CellSize; the point effect receives the
        ' viewport height instead, and the size is left as it was.
        If Not bPoint AndAlso graphDev.RenderState.PointSize <> CellSize Then
            graphDev.RenderState.PointSize = CellSize
        End If
        graphDev.RenderState.AlphaBlendEnable = True
        graphDev.RenderState.DestinationBlend = Blend.One
        ' Destination blend One adds each sprite onto what is already drawn, and with depth writes
        ' off the sprites do not hide one another through the depth buffer.
        graphDev.RenderState.DepthBufferWriteEnable = False
        graphDev.VertexDeclaration = vertField
        Dim model As Matrix = cam.View() * cam.Projection()
        Dim mEff As Effect = Nothing
        If bPoint Then
            mEff = mPointEffect
            mEff.Parameters("viewMatrix").SetValue(cam.Projection())
            mEff.Parameters("viewportHeight").SetValue(game.GraphicsDevice.Viewport.Height)
        Else
            mEff = mEffect
        End If
        mEff.Parameters("modelViewProj").SetValue(model)
        mEff.Begin()
        Dim n2 As Integer
        For n2 = 0 To mEff.CurrentTechnique.Passes.Count - 1 Step 1
            mEff.CurrentTechnique.Passes(n2).Begin()
            ' Large arrays go out in three calls: 15001 vertices become 5000 from 0, 5000 from
            ' 5000, and the remaining 5001 from 10000.
            If vertBuffer.Length >= 15000 Then
                graphDev.DrawUserPrimitives(Of PointSpriteBatch.PointVertex)(PrimitiveType.PointList, vertBuffer, 0, vertBuffer.Length \ 3)
                graphDev.DrawUserPrimitives(Of PointSpriteBatch.PointVertex)(PrimitiveType.PointList, vertBuffer, vertBuffer.Length \ 3, vertBuffer.Length \ 3)
                graphDev.DrawUserPrimitives(Of PointSpriteBatch.PointVertex)(PrimitiveType.PointList, vertBuffer, 2 * (vertBuffer.Length \ 3), vertBuffer.Length - 2 * (vertBuffer.Length \ 3))
            Else
                graphDev.DrawUserPrimitives(Of PointSpriteBatch.PointVertex)(PrimitiveType.PointList, vertBuffer, 0, vertBuffer.Length)
            End If
            mEff.CurrentTechnique.Passes(n2).[End]()
        Next
        mEff.[End]()

        ' Restores only the states changed above; point size is put back only when the plain
        ' effect set it.
        graphDev.RenderState.PointSpriteEnable = n
        If graphDev.RenderState.PointSize <> oSize AndAlso Not bPoint Then
            graphDev.RenderState.PointSize = oSize
        End If
        graphDev.RenderState.AlphaBlendEnable = oAlpha
        graphDev.RenderState.DestinationBlend = oAlphaDest
        graphDev.RenderState.DepthBufferWriteEnable = rw
    End Sub
End Class
