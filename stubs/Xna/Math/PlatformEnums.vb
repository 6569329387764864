' Part of the stand-in for the XNA Framework 3.1 (which does not run here): the enums PlayerIndex and TargetPlatform.
Namespace Microsoft.Xna.Framework

    ''' <summary>A player's controller slot; the game converts 0..3 to these with CType.</summary>
    Public Enum PlayerIndex
        One = 0
        Two = 1
        Three = 2
        Four = 3
    End Enum

    ''' <summary>The platform content is built for (XNA 3.x keeps it in this namespace).</summary>
    Public Enum TargetPlatform
        Unknown = 0
        Windows = 1
        Xbox360 = 2
        Zune = 3
    End Enum

End Namespace
