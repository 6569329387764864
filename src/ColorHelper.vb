Imports Microsoft.Xna.Framework.Graphics

Friend Module ColorHelper
    ''' <summary>
    ''' Red, green and blue are drawn on their own from 0 to 255; the colour is opaque.
    ''' </summary>
    Public Function RandomColor(ByVal generator As Random) As Color
        Return New Color(CByte(generator.Next(256)), CByte(generator.Next(256)), CByte(generator.Next(256)))
    End Function
End Module
