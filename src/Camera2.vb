' Abstract perspective camera that pairs a viewport with a projection matrix and leaves position,
' orientation and the view matrix to subclasses. SetViewport rebuilds the projection from the
' viewport's aspect ratio, so the two stay consistent. GetFrustum, Project and GetPickRay all
' combine the subclass's View() with the overridable Projection(), so an override of Projection()
' reaches all three.
Imports Microsoft.Xna.Framework
Imports Microsoft.Xna.Framework.Graphics

Public MustInherit Class Camera2
    Protected _host As DebugDrawGame
    Private _projection As Matrix
    Private _viewport As Viewport
    Private nearPlane As Single
    Private farPlane As Single

    MustOverride Function Position() As Vector3
    MustOverride Function Up() As Vector3
    MustOverride Function Forward() As Vector3
    MustOverride Function Target() As Vector3
    MustOverride Sub SetPosition(ByVal newPosition As Vector3)
    MustOverride Function View() As Matrix

    ''' <summary>
    ''' near and far must be stored before SetViewport runs, because SetViewport rebuilds the
    ''' projection from them.
    ''' </summary>
    Public Sub New(ByVal host As DebugDrawGame, ByVal viewport As Viewport, ByVal near As Single, ByVal far As Single)
        Me._host = host
        nearPlane = near
        farPlane = far
        SetViewport(viewport)
    End Sub

    Public Sub New(ByVal host As DebugDrawGame, ByVal near As Single, ByVal far As Single)
        _host = host
        nearPlane = near
        farPlane = far
        SetViewport(host.GetFullViewport())
    End Sub

    Private Sub setProjectionMatrix()
        ' The field of view is fixed at π/4 radians (45°), and the aspect ratio comes from the
        ' viewport; for example, an 800×600 viewport gives about 1.333.
        _projection = Matrix.CreatePerspectiveFieldOfView(0.7853982F, _viewport.AspectRatio, nearPlane, farPlane)
    End Sub

    Public Function Host() As DebugDrawGame
        Return _host
    End Function

    Public Sub ApplyViewport()
        _host.GraphicsDevice.Viewport = _viewport
    End Sub

    Public Function Viewport() As Viewport
        Return _viewport
    End Function

    Public Sub SetViewport(ByVal viewport As Viewport)
        _viewport = viewport
        setProjectionMatrix()
    End Sub

    Public Function ViewportRectangle() As Rectangle
        Return ViewportHelper.GetSafeArea(_viewport)
    End Function

    Public Function ViewportSize() As Vector2
        Dim safeArea As Rectangle = ViewportHelper.GetSafeArea(_viewport)
        Return New Vector2(CSng(safeArea.Width), CSng(safeArea.Height))
    End Function

    Public Overridable Function Projection() As Matrix
        Return _projection
    End Function

    ''' <summary>
    ''' A new frustum is built on each call from the current view, so it follows camera moves but
    ''' allocates every time.
    ''' </summary>
    Public Function GetFrustum() As BoundingFrustum
        Return New BoundingFrustum(View() * Projection())
    End Function

    Public Function Project(ByVal worldPosition As Vector3) As Vector3
        Dim retVal As Vector3 = _viewport.Project(worldPosition, Projection(), View(), Matrix.Identity)
        ' Viewport.Project returns coordinates that include the viewport's X/Y offset, and
        ' subtracting it makes them viewport-relative; for example, pixel 500 in a viewport
        ' starting at X=400 becomes 100.
        retVal.X -= _viewport.X
        retVal.Y -= _viewport.Y
        Return retVal
    End Function

    Public Function GetPickRay(ByVal screenPoint As Point) As Ray
        ' Unprojecting at depth 0 and depth 1 gives the points on the near and far planes under
        ' the screen point, and the ray runs from the near point toward the far one.
        Dim nearPoint As Vector3 = _viewport.Unproject(New Vector3(CSng(screenPoint.X), CSng(screenPoint.Y), 0), Projection(), View(), Matrix.Identity)
        Dim farPoint As Vector3 = _viewport.Unproject(New Vector3(CSng(screenPoint.X), CSng(screenPoint.Y), 1), Projection(), View(), Matrix.Identity)
        Dim direction As Vector3 = farPoint - nearPoint
        direction.Normalize()
        Return New Ray(nearPoint, direction)
    End Function
End Class
