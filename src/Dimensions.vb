' A float width and height that can become an integer Rectangle, either at the origin or at a
' given position.
Imports Microsoft.Xna.Framework

Friend Structure Dimensions
    Public Sub New(ByVal width_ As Single, ByVal height_ As Single)
        Width = width_
        Height = height_
    End Sub

    Public Width As Single
    Public Height As Single


    Public Function ToRectangleAt(ByVal pos_ As Vector2) As Rectangle
        ' Fix truncates toward zero, so a position of (3.9, -2.7) places the rectangle at (3, -2).
        ' The size is truncated the same way.
        Return CreateRectangleAt(CInt(Fix(pos_.X)), CInt(Fix(pos_.Y)))
    End Function

    Public Function CreateRectangleAt(ByVal x_ As Integer, ByVal y_ As Integer) As Rectangle
        Return New Rectangle(x_, y_, CInt(Fix(Width)), CInt(Fix(Height)))
    End Function

    Public Function ToRectangle() As Rectangle
        Return New Rectangle(0, 0, CInt(Fix(Width)), CInt(Fix(Height)))
    End Function
End Structure
