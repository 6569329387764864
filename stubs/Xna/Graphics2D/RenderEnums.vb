' Part of the stand-in for the XNA Framework 3.1 (which does not run here): the render-state and surface enums.
' Only the names the game uses, with XNA's numbers.
Namespace Microsoft.Xna.Framework.Graphics

    Public Enum Blend
        Zero = 1
        One = 2
        SourceAlpha = 5
        InverseSourceAlpha = 6
    End Enum

    Public Enum BlendFunction
        Add = 1
    End Enum

    Public Enum CompareFunction
        Greater = 5
    End Enum

    Public Enum CullMode
        CullCounterClockwiseFace = 3
    End Enum

    <Flags>
    Public Enum ClearOptions
        DepthBuffer = 2
    End Enum

    Public Enum DepthFormat
        Depth24Stencil8
    End Enum

    Public Enum SurfaceFormat
        Color = 1
    End Enum

    Public Enum TextureUsage
        None = 0
    End Enum

    Public Enum TextureAddressMode
        Wrap = 1
    End Enum

    Public Enum TextureFilter
        Anisotropic = 3
    End Enum

    Public Enum ImageFileFormat
        Png = 3
    End Enum

End Namespace
