' Part of the stand-in for the XNA Framework 3.1 (which does not run here): the placeholder model ContentManager.Load
' gives for a model whose art is missing: one mesh, one part, the 8 corners of a plate 1 wide and high (-0.5..0.5 in X and
' Y) and a tenth as deep in Z, 12 triangles. The game stretches a star system's face part over its face in X and Y and
' makes it as deep as the mean of the two, so a face part's art is thin in Z against its width, as this plate is.
Imports Microsoft.Xna.Framework.Graphics

Namespace Microsoft.Xna.Framework.Content

    Friend Module PlaceholderContent

        Private Const Depth As Single = 0.1F

        ''' <summary>Corner i has x, y = +0.5 and z = +Depth/2 where bit 0, 1, 2 of i is set, else the negatives. Two
        ''' triangles per face, clockwise seen from outside (XNA's front faces).</summary>
        Private ReadOnly PlateIndices As Short() = {
            0, 6, 4, 0, 2, 6,
            1, 7, 3, 1, 5, 7,
            0, 5, 1, 0, 4, 5,
            2, 7, 6, 2, 3, 7,
            0, 3, 2, 0, 1, 3,
            4, 7, 5, 4, 6, 7}

        ''' <summary>A model of one bone (identity), one mesh with a bounding sphere around the corners, and one part
        ''' drawn with a BasicEffect.</summary>
        Friend Function MakePlateModel(device As GraphicsDevice) As Model
            Dim corners(7) As VertexPositionNormalTexture
            Dim normalScale As Single = CSng(1.0 / Math.Sqrt(3.0))
            For i As Integer = 0 To 7
                Dim x As Single = If((i And 1) = 0, -0.5F, 0.5F)
                Dim y As Single = If((i And 2) = 0, -0.5F, 0.5F)
                Dim z As Single = If((i And 4) = 0, -Depth / 2, Depth / 2)
                corners(i) = New VertexPositionNormalTexture(
                    New Vector3(x, y, z),
                    New Vector3(Math.Sign(x) * normalScale, Math.Sign(y) * normalScale, Math.Sign(z) * normalScale),
                    New Vector2(x + 0.5F, 0.5F - y))
            Next

            Dim vertexBuffer As New VertexBuffer(device, GetType(VertexPositionNormalTexture), corners.Length, BufferUsage.None)
            vertexBuffer.SetData(corners)
            Dim indexBuffer As New IndexBuffer(device, GetType(Short), PlateIndices.Length, BufferUsage.None)
            indexBuffer.SetData(PlateIndices)
            Dim declaration As New VertexDeclaration(device, VertexPositionNormalTexture.VertexElements)

            Dim part As New ModelMeshPart(0, 0, corners.Length, 0, PlateIndices.Length \ 3, VertexPositionNormalTexture.SizeInBytes, declaration, New BasicEffect(device, Nothing))
            Dim root As New ModelBone("Root", 0, Matrix.Identity, Nothing)
            Dim mesh As New ModelMesh("Plate", root, SphereAround(corners), vertexBuffer, indexBuffer, New List(Of ModelMeshPart) From {part})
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
