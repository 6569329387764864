' Part of the stand-in for the XNA Framework 3.1 (which does not run here): the SpriteBatch enums, with XNA's numbers.
Namespace Microsoft.Xna.Framework.Graphics

    Public Enum SpriteBlendMode
        None = 0
        AlphaBlend = 1
    End Enum

    Public Enum SpriteSortMode
        Deferred = 0
        Immediate = 1
    End Enum

    Public Enum SaveStateMode
        None = 0
        SaveState = 1
    End Enum

    <Flags>
    Public Enum SpriteEffects
        None = 0
        FlipHorizontally = 1
        FlipVertically = 256
    End Enum

End Namespace
