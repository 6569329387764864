' Part of the stand-in for the XNA Framework 3.1 (which does not run here): Microsoft.Xna.Framework.MathHelper.
Namespace Microsoft.Xna.Framework

    ''' <summary>Scalar helpers.</summary>
    Public NotInheritable Class MathHelper

        Public Const Pi As Single = CSng(System.Math.PI)

        Private Sub New()
        End Sub

        ''' <summary>value1 + (value2 - value1) * amount.</summary>
        Public Shared Function Lerp(value1 As Single, value2 As Single, amount As Single) As Single
            Return value1 + (value2 - value1) * amount
        End Function

        ''' <summary>value limited to [min, max] (max is applied first, then min).</summary>
        Public Shared Function Clamp(value As Single, min As Single, max As Single) As Single
            If value > max Then value = max
            If value < min Then value = min
            Return value
        End Function

    End Class

End Namespace
