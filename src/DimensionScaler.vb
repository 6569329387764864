' Scales a Dimensions value, or a texture's size taken as a Dimensions, by one uniform factor. The
' Fit functions pick that factor so one side lands exactly on a given size while the aspect ratio
' is kept.
Imports Microsoft.Xna.Framework

Friend Module DimensionScaler
    '=================================================================
    '-----------------------------vectors-----------------------------
    '=================================================================
    Public Function Scale(ByVal v_ As Dimensions, ByVal scalar_ As Single) As Dimensions
        Return New Dimensions(v_.Width * scalar_, v_.Height * scalar_)
    End Function

    Public Function ScaleTexture(ByVal texsize_ As Graphics.Texture2D, ByVal scalar_ As Single) As Dimensions
        Return Scale(New Dimensions(texsize_.Width, texsize_.Height), scalar_)
    End Function

    Public Function FitWidth(ByVal v_ As Dimensions, ByVal maxsize_ As Single) As Dimensions
        ' The factor is maxsize over width. For example, 200x100 fitted to 50 uses 0.25 and gives
        ' 50x25. A zero width makes the factor non-finite.
        Return Scale(v_, maxsize_ / v_.Width)
    End Function

    Public Function FitWidthTexture(ByVal texsize_ As Graphics.Texture2D, ByVal maxsize_ As Single) As Dimensions
        Return FitWidth(New Dimensions(texsize_.Width, texsize_.Height), maxsize_)
    End Function

    Public Function FitHeight(ByVal v_ As Dimensions, ByVal maxsize_ As Single) As Dimensions
        ' The same rule on height: 200x100 fitted to 50 uses 0.5 and gives 100x50.
        Return Scale(v_, maxsize_ / v_.Height)
    End Function

    Public Function FitHeightTexture(ByVal texsize_ As Graphics.Texture2D, ByVal maxsize_ As Single) As Dimensions
        Return FitHeight(New Dimensions(texsize_.Width, texsize_.Height), maxsize_)
    End Function
End Module
