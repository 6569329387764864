' Converts the viewport's title-safe area into viewport-relative coordinates, finds its centre,
' copies a rectangle into a viewport, and builds a world-space picking ray from a screen point.
Imports Microsoft.Xna.Framework
Imports Microsoft.Xna.Framework.Graphics

Friend Module ViewportHelper

    Public Function GetSafeArea(ByVal viewport As Viewport) As Rectangle
        ' XNA returns the title safe area relative to the screen rather
        ' than the viewport.
        Dim titleSafeArea As Rectangle = viewport.TitleSafeArea

        ' Example: a viewport at X 640 with a safe area at X 672 yields X 32.
        titleSafeArea.X = (titleSafeArea.X - viewport.X)
        titleSafeArea.Y = (titleSafeArea.Y - viewport.Y)

        Return titleSafeArea
    End Function

    Public Function GetSafeCenter(ByVal viewport As Viewport) As Vector2
        Dim titleSafeArea As Rectangle = GetSafeArea(viewport)

        ' Uses integer halving, so an odd width of 101 puts the centre 50 from the left.
        Return New Vector2((titleSafeArea.Left + (titleSafeArea.Width \ 2)), (titleSafeArea.Top + (titleSafeArea.Height \ 2)))
    End Function

    Public Sub SetViewportRef(ByRef viewport As Viewport, ByRef rect As Rectangle)
        viewport.X = rect.X
        viewport.Y = rect.Y
        viewport.Width = rect.Width
        viewport.Height = rect.Height
    End Sub

    Public Sub SetViewportBounds(ByRef viewport As Viewport, ByVal rect As Rectangle)
        viewport.X = rect.X
        viewport.Y = rect.Y
        viewport.Width = rect.Width
        viewport.Height = rect.Height
    End Sub

    Public Function CreatePickRay(ByRef projection As Matrix, ByRef view As Matrix, ByRef viewport As Viewport, ByVal mouseLocation As Point) As Ray
        ' Depths 0 and 1 unproject to the near and far planes with an identity world, so the ray
        ' starts on the near plane and points away from the camera.
        Dim nearSource As Vector3 = viewport.Unproject(New Vector3(mouseLocation.X, mouseLocation.Y, 0.0F), projection, view, Matrix.Identity)
        Dim farSource As Vector3 = viewport.Unproject(New Vector3(mouseLocation.X, mouseLocation.Y, 1.0F), projection, view, Matrix.Identity)
        Dim direction As Vector3 = (farSource - nearSource)
        direction.Normalize()
        Return New Ray(nearSource, direction)
    End Function
End Module
