' Part of the stand-in for the XNA Framework 3.1 (which does not run here): the vertex structures VertexPositionNormalTexture
' and VertexPositionTexture, laid out field after field as XNA lays them out (position first).
Imports System.Runtime.InteropServices

Namespace Microsoft.Xna.Framework.Graphics

    <StructLayout(LayoutKind.Sequential)>
    Public Structure VertexPositionNormalTexture
        Public Position As Vector3
        Friend Normal As Vector3
        Friend TextureCoordinate As Vector2

        Public Shared ReadOnly VertexElements As VertexElement() = {
            New VertexElement(0, 0, VertexElementFormat.Vector3, VertexElementMethod.Default, VertexElementUsage.Position, 0),
            New VertexElement(0, 12, VertexElementFormat.Vector3, VertexElementMethod.Default, VertexElementUsage.Normal, 0),
            New VertexElement(0, 24, VertexElementFormat.Vector2, VertexElementMethod.Default, VertexElementUsage.TextureCoordinate, 0)}

        Public Sub New(position As Vector3, normal As Vector3, textureCoordinate As Vector2)
            Me.Position = position
            Me.Normal = normal
            Me.TextureCoordinate = textureCoordinate
        End Sub

        ''' <summary>32: position (12), normal (12), texture coordinate (8).</summary>
        Public Shared ReadOnly Property SizeInBytes As Integer
            Get
                Return Marshal.SizeOf(GetType(VertexPositionNormalTexture))
            End Get
        End Property
    End Structure

    <StructLayout(LayoutKind.Sequential)>
    Public Structure VertexPositionTexture
        Public Position As Vector3
        Public TextureCoordinate As Vector2
    End Structure

End Namespace
