Imports Microsoft.Xna.Framework
Imports Microsoft.Xna.Framework.Content
Imports Microsoft.Xna.Framework.Graphics

''' <summary>
''' Fills rectangles in one colour: a unit quad with its corner at the origin, scaled to each
''' rectangle and drawn with a BasicEffect.
''' </summary>
Friend NotInheritable Class RectangleRenderer
    Private _device As GraphicsDevice
    Private _effect As BasicEffect
    Private _vertexBuffer As VertexBuffer
    Private _indexBuffer As IndexBuffer
    Private _vertexDeclaration As VertexDeclaration

    Public Sub New()
        MyBase.New()
    End Sub

    ''' <summary>
    ''' The effect is built in code, so nothing is loaded through contentManager.
    ''' </summary>
    Public Sub LoadContent(ByVal graphicsDevice As GraphicsDevice, ByVal contentManager As ContentManager)
        _device = graphicsDevice
        _effect = New BasicEffect(graphicsDevice, Nothing)

        Dim vertices(3) As VertexPositionNormalTexture
        vertices(0) = New VertexPositionNormalTexture(New Vector3(0, 0, 0), Vector3.Backward, New Vector2(0, 0))
        vertices(1) = New VertexPositionNormalTexture(New Vector3(1, 0, 0), Vector3.Backward, New Vector2(1, 0))
        vertices(2) = New VertexPositionNormalTexture(New Vector3(0, 1, 0), Vector3.Backward, New Vector2(0, 1))
        vertices(3) = New VertexPositionNormalTexture(New Vector3(1, 1, 0), Vector3.Backward, New Vector2(1, 1))
        ' Two triangles, 0-1-2 and 1-3-2, share the edge from 1 to 2.
        Dim indices() As Short = {0, 1, 2, 1, 3, 2}

        _vertexBuffer = New VertexBuffer(_device, 4 * VertexPositionNormalTexture.SizeInBytes, BufferUsage.None)
        _vertexBuffer.SetData(vertices)
        _vertexDeclaration = New VertexDeclaration(_device, VertexPositionNormalTexture.VertexElements)
        ' Six 16-bit indices take 12 bytes.
        _indexBuffer = New IndexBuffer(_device, 12, BufferUsage.None, IndexElementSize.SixteenBits)
        _indexBuffer.SetData(indices)
    End Sub

    ''' <summary>
    ''' The colour's alpha becomes the effect's alpha. time keeps the call shape of
    ''' ObstacleAvoidanceRenderer.Draw; a BasicEffect has no use for it.
    ''' </summary>
    Public Sub Draw(ByVal bounds As Rectangle, ByVal tint As Color, ByVal world As Matrix, ByVal viewProjection As Matrix, ByVal time As Single, ByVal techniqueName As String)
        ' Nothing selects the first technique.
        If techniqueName Is Nothing Then
            _effect.CurrentTechnique = _effect.Techniques(0)
        Else
            _effect.CurrentTechnique = _effect.Techniques(techniqueName)
        End If
        ' The quad is scaled to the rectangle and moved to its corner, then world and
        ' viewProjection follow, in XNA row-vector order.
        _effect.World = Matrix.CreateScale(bounds.Width, bounds.Height, 1) * Matrix.CreateTranslation(bounds.X, bounds.Y, 0) * world * viewProjection
        _effect.DiffuseColor = tint.ToVector3()
        _effect.Alpha = tint.A / 255.0F

        _device.VertexDeclaration = _vertexDeclaration
        _device.Vertices(0).SetSource(_vertexBuffer, 0, VertexPositionNormalTexture.SizeInBytes)
        _device.Indices = _indexBuffer
        _effect.Begin()
        Dim pass As EffectPass = _effect.CurrentTechnique.Passes(0)
        pass.Begin()
        _device.DrawIndexedPrimitives(PrimitiveType.TriangleList, 0, 0, 4, 0, 2)
        pass.[End]()
        _effect.[End]()
    End Sub

End Class
