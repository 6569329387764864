' Part of the stand-in for the XNA Framework 3.1 (which does not run here): the buffer and primitive enums, with XNA's numbers.
Namespace Microsoft.Xna.Framework.Graphics

    <Flags>
    Public Enum BufferUsage
        None = 0
        [WriteOnly] = 8
    End Enum

    Public Enum SetDataOptions
        None = 0
        Discard = 1
    End Enum

    Public Enum IndexElementSize
        SixteenBits = 0
    End Enum

    Public Enum PrimitiveType
        PointList = 1
        TriangleList = 4
    End Enum

End Namespace
