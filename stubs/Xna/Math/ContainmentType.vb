' Part of the stand-in for the XNA Framework 3.1 (which does not run here): Microsoft.Xna.Framework.ContainmentType.
Namespace Microsoft.Xna.Framework

    ''' <summary>How one bounding volume relates to another volume or a point.</summary>
    Public Enum ContainmentType
        Disjoint = 0
        Contains = 1
        Intersects = 2
    End Enum

End Namespace
