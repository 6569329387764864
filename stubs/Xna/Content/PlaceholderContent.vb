' Part of the stand-in for the XNA Framework 3.1 (which does not run here): the placeholder model ContentManager.Load
' gives for a model whose art is missing: one mesh, one part, the 8 corners of a unit cube (-0.5..0.5), 12 triangles.
Imports Microsoft.Xna.Framework.Graphics

Namespace Microsoft.Xna.Framework.Content

    Friend Module PlaceholderContent

        ''' <summary>Corner i has x, y, z = +0.5 where bit 0, 1, 2 of i is set, else -0.5. Two triangles per face,
        ''' clockwise seen from outside (XNA's front faces).</summary>
        Private ReadOnly CubeIndices As Short() = {
            0, 6, 4, 0, 2, 6,
            1, 7, 3, 1, 5, 7,
            0, 5, 1, 0, 4, 5,
            2, 7, 6, 2, 3, 7,
            0, 3, 2, 0, 1, 3,
            4, 7, 5, 4, 6, 7}

        ''' <summary>A model of one bone (identity), one mesh with a bounding sphere around the corners, and one part
        ''' drawn with a BasicEffect.</summary>
        Friend Function MakeCubeModel(device As GraphicsDevice) As Model
            Dim corners(7) As VertexPositionNormalTexture
            Dim normalScale As Single = CSng(1.0 / Math.Sqrt(3.0))
            For i As Integer = 0 To 7
                Dim x As Single = If((i And 1) = 0, -0.5F, 0.5F)
                Dim y As Single = If((i And 2) = 0, -0.5F, 0.5F)
                Dim z As Single = If((i And 4) = 0, -0.5F, 0.5F)
                corners(i) = New VertexPositionNormalTexture(
                    New Vector3(x, y, z),
                    New Vector3(Math.Sign(x) * normalScale, Math.Sign(y) * normalScale, Math.Sign(z) * normalScale),
                    New Vector2(x + 0.5F, 0.5F - y))
            Next

            Dim vertexBuffer As New VertexBuffer(device, GetType(VertexPositionNormalTexture), corners.Length, BufferUsage.None)
            vertexBuffer.SetData(corners)
            Dim indexBuffer As New IndexBuffer(device, GetType(Short), CubeIndices.Length, BufferUsage.None)
            indexBuffer.SetData(CubeIndices)
            Dim declaration As New VertexDeclaration(device, VertexPositionNormalTexture.VertexElements)

            Dim part As New ModelMeshPart(0, 0, corners.Length, 0, CubeIndices.Length \ 3, VertexPositionNormalTexture.SizeInBytes, declaration, New BasicEffect(device, Nothing))
            Dim root As New ModelBone("Root", 0, Matrix.Identity, Nothing)
            Dim mesh As New ModelMesh("Cube", root, SphereAround(corners), vertexBuffer, indexBuffer, New List(Of ModelMeshPart) From {part})
            Return New Model(New List(Of ModelBone) From {root}, New List(Of ModelMesh) From {mesh})
        End Function

        ''' <summary>Centred on the mean of the positions, reaching the furthest one.</summary>
        Private Function SphereAround(vertices As VertexPositionNormalTexture()) As BoundingSphere
            Dim cx, cy, cz As Double
            For Each vertex As VertexPositionNormalTexture In vertices
                cx += vertex.Position.X
                cy += vertex.Position.Y
                cz += vertex.Position.Z
            Next
            cx /= vertices.Length
            cy /= vertices.Length
            cz /= vertices.Length
            Dim radius As Double = 0
            For Each vertex As VertexPositionNormalTexture In vertices
                Dim dx As Double = vertex.Position.X - cx
                Dim dy As Double = vertex.Position.Y - cy
                Dim dz As Double = vertex.Position.Z - cz
                radius = Math.Max(radius, Math.Sqrt(dx * dx + dy * dy + dz * dz))
            Next
            Return New BoundingSphere(New Vector3(CSng(cx), CSng(cy), CSng(cz)), CSng(radius))
        End Function

    End Module

End Namespace
