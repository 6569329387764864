' Draws a textured cube around a camera point as a skybox. Reset loads the effect and builds one
' 24-vertex, 36-index buffer holding six independent quads. DrawSkybox centres the cube on the
' camera's Forward() value and draws only the faces its dot test keeps, with one indexed draw per
' face. Face slot x ties together textures(x), vertices x*4 to x*4+3 and indices x*6 to x*6+5, so
' these three orders must stay in step. It can optionally clear the depth buffer afterwards.
Imports Microsoft.Xna.Framework
Imports Microsoft.Xna.Framework.Graphics

Friend NotInheritable Class SkyboxRenderer
    Private Host As DebugDrawGame
    ''' <summary>
    ''' Indexed by face slot: 0 back, 1 front, 2 bottom, 3 top, 4 left, 5 right. Reset fills it in
    ''' this order, which differs from the constructor's parameter order.
    ''' </summary>
    Private textures(5) As Texture2D
    Private myEffect As Effect

    ' Buffers and vertex format of the skybox cube
    Private myVertexBuffer As VertexBuffer
    Private myindexBuffer As IndexBuffer
    Private VertexDeclaration As VertexDeclaration

    ' Camera target and position, and the matrices
    Private cameraDirection, cameraPosition As Vector3
    Private myViewMatrix, myProjMatrix, myWorldMatrix As Matrix

    ''' <summary>
    ''' Takes the six textures in bottom, front, back, left, right, top order and passes them to
    ''' Reset; size is the cube's half-extent.
    ''' </summary>
    Public Sub New(g As DebugDrawGame, size As Single, bottom As Texture2D, front As Texture2D, back As Texture2D, left As Texture2D, right As Texture2D, top As Texture2D)
        Host = g
        Reset(size, bottom, front, back, left, right, top)
    End Sub

    Private Sub Reset(scale As Single, bottom As Texture2D, front As Texture2D, back As Texture2D, left As Texture2D, right As Texture2D, top As Texture2D)
        textures(0) = back
        textures(1) = front
        textures(2) = bottom
        textures(3) = top
        textures(4) = left
        textures(5) = right

        ' DrawSkybox expects this effect to have WorldViewProj and Tex parameters, and it uses the
        ' first pass of the first technique.
        myEffect = Host.Content.Load(Of Microsoft.Xna.Framework.Graphics.Effect)("3D")

        Dim graphicsService As IGraphicsDeviceService = CType(Host.Services.GetService(GetType(Microsoft.Xna.Framework.Graphics.IGraphicsDeviceService)), Microsoft.Xna.Framework.Graphics.IGraphicsDeviceService)
        ' Position takes bytes 0 to 11 and the texture coordinate starts at byte 12, which matches
        ' VertexPositionTexture and gives a 20-byte stride.
        VertexDeclaration = New VertexDeclaration(graphicsService.GraphicsDevice, New Microsoft.Xna.Framework.Graphics.VertexElement() {
            New Microsoft.Xna.Framework.Graphics.VertexElement(0, 0, Microsoft.Xna.Framework.Graphics.VertexElementFormat.Vector3, Microsoft.Xna.Framework.Graphics.VertexElementMethod.[Default], Microsoft.Xna.Framework.Graphics.VertexElementUsage.Position, 0),
            New Microsoft.Xna.Framework.Graphics.VertexElement(0, 12, Microsoft.Xna.Framework.Graphics.VertexElementFormat.Vector2, Microsoft.Xna.Framework.Graphics.VertexElementMethod.[Default], Microsoft.Xna.Framework.Graphics.VertexElementUsage.TextureCoordinate, 0)})

        ' There are four vertices per face and none are shared, so each face carries its own
        ' texture coordinates along the edges where faces meet.
        myVertexBuffer = New VertexBuffer(graphicsService.GraphicsDevice, GetType(Microsoft.Xna.Framework.Graphics.VertexPositionTexture), 24, Microsoft.Xna.Framework.Graphics.BufferUsage.WriteOnly)

        Dim vertices(23) As Microsoft.Xna.Framework.Graphics.VertexPositionTexture
        ' Corners sit at plus or minus scale on each axis, so a scale of 100 spans -100 to 100.
        ' Back and front lie at z = -scale and z = +scale, bottom and top at y = -scale and y =
        ' +scale, and left and right at x = -scale and x = +scale.
        Dim mysize As New Vector3(scale, scale, scale)

        ' Back Face
        vertices(0).Position = New Vector3(mysize.X, -mysize.Y, -mysize.Z)
        vertices(0).TextureCoordinate.X = 1
        vertices(0).TextureCoordinate.Y = 1
        vertices(1).Position = New Vector3(mysize.X, mysize.Y, -mysize.Z)
        vertices(1).TextureCoordinate.X = 1
        vertices(1).TextureCoordinate.Y = 0
        vertices(2).Position = New Vector3(-mysize.X, mysize.Y, -mysize.Z)
        vertices(2).TextureCoordinate.X = 0
        vertices(2).TextureCoordinate.Y = 0
        vertices(3).Position = New Vector3(-mysize.X, -mysize.Y, -mysize.Z)
        vertices(3).TextureCoordinate.X = 0
        vertices(3).TextureCoordinate.Y = 1

        ' Front Face
        vertices(4).Position = New Vector3(-mysize.X, -mysize.Y, mysize.Z)
        vertices(4).TextureCoordinate.X = 1
        vertices(4).TextureCoordinate.Y = 1
        vertices(5).Position = New Vector3(-mysize.X, mysize.Y, mysize.Z)
        vertices(5).TextureCoordinate.X = 1
        vertices(5).TextureCoordinate.Y = 0
        vertices(6).Position = New Vector3(mysize.X, mysize.Y, mysize.Z)
        vertices(6).TextureCoordinate.X = 0
        vertices(6).TextureCoordinate.Y = 0
        vertices(7).Position = New Vector3(mysize.X, -mysize.Y, mysize.Z)
        vertices(7).TextureCoordinate.X = 0
        vertices(7).TextureCoordinate.Y = 1

        ' Bottom Face
        vertices(8).Position = New Vector3(-mysize.X, -mysize.Y, -mysize.Z)
        vertices(8).TextureCoordinate.X = 1
        vertices(8).TextureCoordinate.Y = 0
        vertices(9).Position = New Vector3(-mysize.X, -mysize.Y, mysize.Z)
        vertices(9).TextureCoordinate.X = 1
        vertices(9).TextureCoordinate.Y = 1
        vertices(10).Position = New Vector3(mysize.X, -mysize.Y, mysize.Z)
        vertices(10).TextureCoordinate.X = 0
        vertices(10).TextureCoordinate.Y = 1
        vertices(11).Position = New Vector3(mysize.X, -mysize.Y, -mysize.Z)
        vertices(11).TextureCoordinate.X = 0
        vertices(11).TextureCoordinate.Y = 0

        ' Top Face
        vertices(12).Position = New Vector3(mysize.X, mysize.Y, -mysize.Z)
        vertices(12).TextureCoordinate.X = 0
        vertices(12).TextureCoordinate.Y = 0
        vertices(13).Position = New Vector3(mysize.X, mysize.Y, mysize.Z)
        vertices(13).TextureCoordinate.X = 0
        vertices(13).TextureCoordinate.Y = 1
        vertices(14).Position = New Vector3(-mysize.X, mysize.Y, mysize.Z)
        vertices(14).TextureCoordinate.X = 1
        vertices(14).TextureCoordinate.Y = 1
        vertices(15).Position = New Vector3(-mysize.X, mysize.Y, -mysize.Z)
        vertices(15).TextureCoordinate.X = 1
        vertices(15).TextureCoordinate.Y = 0

        ' Left Face
        vertices(16).Position = New Vector3(-mysize.X, mysize.Y, -mysize.Z)
        vertices(16).TextureCoordinate.X = 1
        vertices(16).TextureCoordinate.Y = 0
        vertices(17).Position = New Vector3(-mysize.X, mysize.Y, mysize.Z)
        vertices(17).TextureCoordinate.X = 0
        vertices(17).TextureCoordinate.Y = 0
        vertices(18).Position = New Vector3(-mysize.X, -mysize.Y, mysize.Z)
        vertices(18).TextureCoordinate.X = 0
        vertices(18).TextureCoordinate.Y = 1
        vertices(19).Position = New Vector3(-mysize.X, -mysize.Y, -mysize.Z)
        vertices(19).TextureCoordinate.X = 1
        vertices(19).TextureCoordinate.Y = 1

        ' Right Face
        vertices(20).Position = New Vector3(mysize.X, -mysize.Y, -mysize.Z)
        vertices(20).TextureCoordinate.X = 0
        vertices(20).TextureCoordinate.Y = 1
        vertices(21).Position = New Vector3(mysize.X, -mysize.Y, mysize.Z)
        vertices(21).TextureCoordinate.X = 1
        vertices(21).TextureCoordinate.Y = 1
        vertices(22).Position = New Vector3(mysize.X, mysize.Y, mysize.Z)
        vertices(22).TextureCoordinate.X = 1
        vertices(22).TextureCoordinate.Y = 0
        vertices(23).Position = New Vector3(mysize.X, mysize.Y, -mysize.Z)
        vertices(23).TextureCoordinate.X = 0
        vertices(23).TextureCoordinate.Y = 0

        myVertexBuffer.SetData(vertices)

        ' Holds 36 indices: six faces, two triangles each, three indices per triangle.
        myindexBuffer = New IndexBuffer(graphicsService.GraphicsDevice, GetType(Int16), 36, Microsoft.Xna.Framework.Graphics.BufferUsage.WriteOnly)
        Dim indices(35) As Int16
        ' Face i gets triangles (4i, 4i+2, 4i+1) and (4i+2, 4i, 4i+3); for i = 1 that is 4, 6, 5
        ' and 6, 4, 7. The index values are absolute, so draws use a base vertex of 0.
        For i = 0 To 5
            indices(i * 6) = CShort((i * 4))
            indices((i * 6) + 2) = CShort((i * 4) + 1)
            indices((i * 6) + 1) = CShort((i * 4) + 2)
            indices((i * 6) + 3) = CShort((i * 4) + 2)
            indices((i * 6) + 5) = CShort((i * 4) + 3)
            indices((i * 6) + 4) = CShort(i * 4)
        Next

        myindexBuffer.SetData(indices)
    End Sub

    ''' <summary>
    ''' Reset must already have run, which the constructor does. clearBackground chooses whether the
    ''' depth buffer is cleared after the faces are drawn.
    ''' </summary>
    Public Sub DrawSkybox(ByVal gameCam As Camera2, ByVal clearBackground As Boolean)
        ' If the vertex buffer could not be made, simply return.
        If myVertexBuffer Is Nothing Then Return

        cameraPosition = gameCam.Forward()
        cameraDirection = gameCam.Target()
        myViewMatrix = gameCam.View()
        myProjMatrix = gameCam.Projection()
        ' The translation uses the same Forward() value stored in cameraPosition, so the cube
        ' stays centred on that point as it moves.
        myWorldMatrix = Matrix.CreateTranslation(gameCam.Forward())

        ' Begin the Effect
        myEffect.Begin()
        ' This is set once before the loop because every face shares the same transform; the
        ' row-vector order applies world, then view, then projection.
        myEffect.Parameters("WorldViewProj").SetValue(myWorldMatrix * myViewMatrix * myProjMatrix)

        ' Draw all six sides of the skybox
        For x = 0 To 5
            ' Calculate the dot product between the direction of the camera and the direction
            ' the skybox face is facing; if they're facing the same way the dot product will
            ' be positive, if on different sides it will be negative.
            Dim dot As Single = 0
            Select Case (x)
                Case 0
                    dot = Vector3.Dot(cameraDirection, New Vector3(0, 0, 1))
                    Exit Select
                Case 1
                    dot = Vector3.Dot(cameraDirection, New Vector3(0, 0, -1))
                    Exit Select
                Case 2
                    dot = Vector3.Dot(cameraDirection, New Vector3(0, 1, 0))
                    Exit Select
                Case 3
                    dot = Vector3.Dot(cameraDirection, New Vector3(0, -1, 0))
                    Exit Select
                Case 4
                    dot = Vector3.Dot(cameraDirection, New Vector3(1, 0, 0))
                    Exit Select
                Case 5
                    dot = Vector3.Dot(cameraDirection, New Vector3(-1, 0, 0))
                    Exit Select
            End Select

            ' A face is drawn when the dot is zero or less. With a Target() of (0, 0, -5), slot 0
            ' gives -5 and is drawn, slot 1 gives 5 and is skipped, and slots 2 to 5 give 0 and
            ' are drawn.
            If (dot <= 0) Then

                ' Pass the texture to be drawn
                Dim graphicsService As IGraphicsDeviceService = CType(Host.Services.GetService(GetType(Microsoft.Xna.Framework.Graphics.IGraphicsDeviceService)), Microsoft.Xna.Framework.Graphics.IGraphicsDeviceService)
                Dim ourDevice As Microsoft.Xna.Framework.Graphics.GraphicsDevice = graphicsService.GraphicsDevice

                ourDevice.VertexDeclaration = VertexDeclaration
                ourDevice.Vertices(0).SetSource(myVertexBuffer, 0, VertexDeclaration.GetVertexStrideSize(0))
                ourDevice.Indices = myindexBuffer
                ' textures(x) must match the quad at vertices x*4 to x*4+3 that the draw below
                ' uses.
                myEffect.Parameters("Tex").SetValue(textures(x))

                ' Draw the skybox face
                myEffect.Techniques(0).Passes(0).Begin()
                ' Draws two triangles starting at index x*6 over the four vertices from x*4, so
                ' only this face's quad is drawn.
                ourDevice.DrawIndexedPrimitives(PrimitiveType.TriangleList, 0, x * 4, 4, x * 6, 2)
                myEffect.Techniques(0).Passes(0).[End]()
            End If
        Next

        myEffect.[End]()


        ' Only depth is cleared, to 1, so the colour argument has no effect and later geometry is
        ' not hidden behind the skybox's depth values.
        If clearBackground Then Host.GraphicsDevice.Clear(ClearOptions.DepthBuffer, Color.CornflowerBlue, 1.0F, 0)
    End Sub
End Class
