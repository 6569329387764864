' Base for menu controls that occupy a rectangle, form a tree through ChildList, and share
' selection through a ControlGroup. Each widget can link to a neighbour in four directions.
' NavigateLeft/Up/Right/Down move selection along those links, and deselecting a grouped widget
' hands selection to a neighbour or to another group member. Group membership set on a parent is
' pushed down to all its children, and Render draws the children recursively. HandleMouse raises
' Hovered and Pressed when the cursor is inside the bounds.
Imports Microsoft.Xna.Framework
Imports Microsoft.Xna.Framework.Graphics

Partial Public MustInherit Class Widget

#Region "Vars"

    Private _position As Vector2
    Private _size As Vector2
    ''' <summary>
    ''' Written directly only when the widget has no group, or through SetSelectedInternal.
    ''' </summary>
    Friend _isSelected As Boolean

    '*
    Public _children As ChildList
    Private _group As ControlGroup
    Private _isVisible As Boolean = True
    ''' <summary>
    ''' Four slots, indexes 0 to 3, ordered left, up, right, down to match Direction.
    ''' </summary>
    Friend _neighbours(3) As Widget
    Protected _isEnabled As Boolean = True

#End Region

#Region "Init"

    '* New
    Public Sub New()
        _children = New ChildList(Me)
    End Sub

#End Region

#Region "Events"

    '* Pressed
    Public Event Pressed As WidgetHandler

    '* Hovered
    Public Event Hovered As WidgetHandler

#End Region

#Region "Get & Sets"

    '* GetGroup
    Public Function GetGroup() As ControlGroup
        Return _group
    End Function

    '* SetGroup
    Public Sub SetGroup(ByVal staff As ControlGroup)
        '* Ignore Redundant Settings
        If _group Is staff Then Return
        '* Remove Old Group
        If Not _group Is Nothing Then
            ' The old group is left first, so the widget never sits in two groups.
            _group.Remove(Me)
            _group = Nothing
        End If
        '* Assign New Group
        _group = staff
        ' The Contains check keeps the widget from being added twice.
        If Not _group Is Nothing AndAlso Not _group.Contains(Me) Then
            _group.Add(Me)
        End If
        '* Move Children
        For i As Integer = 0 To _children.GetCount() - 1
            ' Recurses, so the whole subtree ends up in the same group; passing Nothing detaches
            ' them all.
            _children.GetChild(i).SetGroup(_group)
        Next
    End Sub

    '* JoinGroupOf
    Public Sub JoinGroupOf(ByVal staff As Widget)
        If staff Is Nothing Then
            SetGroup(Nothing)
        Else : SetGroup(staff.GetGroup())
        End If
    End Sub

    '*
    Public Function IsEnabled() As Boolean
        Return _isEnabled
    End Function

    '* GetLeft
    Public Function GetLeft() As Widget
        Return _neighbours(0)
    End Function

    '* SetLeft
    Public Sub SetLeft(ByVal neighbour As Widget)
        _neighbours(0) = neighbour
    End Sub

    '* GetUp
    Public Function GetUp() As Widget
        Return _neighbours(1)
    End Function

    '* SetUp
    Public Sub SetUp(ByVal neighbour As Widget)
        _neighbours(1) = neighbour
    End Sub

    '* GetRight
    Public Function GetRight() As Widget
        Return _neighbours(2)
    End Function

    '* SetRight
    Public Sub SetRight(ByVal neighbour As Widget)
        _neighbours(2) = neighbour
    End Sub

    '* GetDown
    Public Function GetDown() As Widget
        Return _neighbours(3)
    End Function

    '* SetDown
    Public Sub SetDown(ByVal neighbour As Widget)
        _neighbours(3) = neighbour
    End Sub

    '* IsVisible
    Public Function IsVisible() As Boolean
        Return _isVisible
    End Function

    '* SetVisible
    Public Sub SetVisible(visible As Boolean)
        _isVisible = visible
    End Sub

    '*
    Public Function IsSelected() As Boolean
        Return _isSelected
    End Function

    '*
    Public Sub SetSelected(ByVal selected As Boolean)
        ' A disabled widget throws on both selecting and deselecting, and so does handing
        ' selection to a disabled neighbour.
        If Not IsEnabled() Then Throw New InvalidOperationException(StringResolver.Lookup(1016174496))
        '* If in Group
        If Not _group Is Nothing Then
            '* If selecting, select this one.
            If selected Then
                ' The group decides how the selection flags change.
                _group.Select(Me)
            Else
                '*
                If Not GetUp() Is Nothing Then
                    ' Deselecting does not clear the flag here. It moves selection to the first
                    ' neighbour found in the order up, down, right, left.
                    GetUp().SetSelected(True)
                ElseIf Not GetDown() Is Nothing Then
                    GetDown().SetSelected(True)
                ElseIf Not GetRight() Is Nothing Then
                    GetRight().SetSelected(True)
                ElseIf Not GetLeft() Is Nothing Then
                    GetLeft().SetSelected(True)
                Else
                    ' With no neighbours, the first other group member takes the selection; a
                    ' group holding only this widget leaves it unchanged.
                    For i As Integer = 0 To _group.GetCount() - 1
                        If Not _group.GetItem(i) Is Me Then
                            _group.GetItem(i).SetSelected(True)
                            Exit For
                        End If
                    Next
                End If
            End If
        Else : 'If not in group
            ' Outside a group, no other widget is affected.
            _isSelected = selected
        End If
    End Sub

    '* SetSelectedInternal
    Friend Sub SetSelectedInternal(ByVal b As Boolean)
        _isSelected = b
    End Sub

#End Region

#Region "Get & Sets - Dimensions"
    '* ContainsPoint
    Public Function ContainsPoint(ByVal p As Vector2) As Boolean
        ' Truncation is toward zero, so (-0.5, 3.9) tests the point (0, 3).
        Return GetBounds().Contains(CInt(Math.Truncate(p.X)), CInt(Math.Truncate(p.Y)))
    End Function

    '* ContainsPoint
    Public Function ContainsPoint(ByVal p As Point) As Boolean
        Return GetBounds().Contains(p)
    End Function

    '* Position
    Public Overridable Function Position() As Vector2
        Return _position
    End Function

    '* SetPosition
    Public Overridable Sub SetPosition(ByVal p As Vector2)
        _position = p
    End Sub

    '* Size
    Public Overridable Function Size() As Vector2
        Return _size
    End Function

    '* SetSize
    Public Overridable Sub SetSize(ByVal s As Vector2)
        _size = s
    End Sub

    '* GetBounds
    Public Function GetBounds() As Rectangle
        ' Each component is truncated toward zero: position (10.7, -2.5) and size (99.9, 20) give
        ' X 10, Y -2, width 99, height 20.
        Return New Rectangle(CInt(Math.Truncate(Position().X)), CInt(Math.Truncate(Position().Y)), CInt(Math.Truncate(Size().X)), CInt(Math.Truncate(Size().Y)))
    End Function

    '* SetBounds
    Public Sub SetBounds(ByVal r As Rectangle)
        ' Goes through the overridable setters, so subclass overrides also apply here.
        SetPosition(New Vector2(CType(r.Left, Single), CType(r.Top, Single)))
        SetSize(New Vector2(CType(r.Width, Single), CType(r.Height, Single)))
    End Sub

    '* Render
    Public Overridable Sub Render(ByVal m As DebugDrawGame)
        '* Renders All Children
        For i As Integer = 0 To _children.GetCount() - 1
            ' Children are drawn in list order, each drawing its own children in turn.
            _children.GetChild(i).Render(m)
        Next
    End Sub

    '* GetBlinkColor
    Protected Function GetBlinkColor(ByVal m As DebugDrawGame) As Color
        Dim ts As TimeSpan = m.GetDrawTime().TotalRealTime
        ' TotalSeconds*50 Mod 75 cycles from 0 to 74 every 1.5 seconds. Values above 37 are
        ' mirrored (74 becomes 0) to form a triangle wave, then shifted by 25, so alpha swings
        ' between 25 and 62. At 0.5 s the value is 25, giving alpha 50.
        Dim cA As Integer = CInt(Math.Truncate(ts.TotalSeconds * 50 Mod 75))
        If cA > 37 Then cA = 37 - (cA - 37)
        cA = cA + 25
        Return New Color(CType(255, Byte), CType(255, Byte), CType(255, Byte), CType(cA, Byte))
    End Function

#End Region

#Region "Logic - Virtual"

    '* HandleMouse
    Public Overridable Sub HandleMouse(ByVal [mE] As InputEvent)
        '* Check if Contains Cursor.
        If Not GetBounds().Contains([mE].GetMouseState().GetPosition()) Then Return
        ' The cursor over the widget raises Hovered and the left button raises Pressed. Both can fire in one call.
        RaiseEvent Hovered(Me, [mE].GetMouseState())
        If [mE].GetMouseState().LeftIsPressed() Then RaiseEvent Pressed(Me, [mE].GetMouseState())
    End Sub

#End Region

#Region "Logic - Navigation"

    '* GetCenter
    Public Function GetCenter() As Vector2
        ' Position plus half the size: position (10, 20) with size (100, 40) gives (60, 40).
        Return New Vector2(
        Position().X + Size().X * 0.5F,
        Position().Y + Size().Y * 0.5F)
    End Function

    '* NavigateTo
    Private Shared Function NavigateTo(current As Widget, direction As Direction) As Boolean
        If current Is Nothing Then Throw New ArgumentNullException(StringResolver.Lookup(1016174429))
        ' The enum value is the array index.
        Dim entering As Widget = current._neighbours(CInt(direction))
        '*
        If entering Is Nothing Then Return False
        ' False means there is no link in that direction; a disabled neighbour throws from
        ' SetSelected.
        entering.SetSelected(True)
        Return True
    End Function

    '* NavigateLeft
    Public Function NavigateLeft() As Boolean
        Return NavigateTo(Me, Direction.Left)
    End Function

    '* NavigateUp
    Public Function NavigateUp() As Boolean
        Return NavigateTo(Me, Direction.Up)
    End Function

    '* NavigateRight
    Public Function NavigateRight() As Boolean
        Return NavigateTo(Me, Direction.Right)
    End Function

    '* NavigateDown
    Public Function NavigateDown() As Boolean
        Return NavigateTo(Me, Direction.Down)
    End Function

#End Region

    ''' <summary>
    ''' mouse is the state that triggered the event.
    ''' </summary>
    Public Delegate Sub WidgetHandler(sender As Widget, mouse As MouseHub)

    ''' <summary>
    ''' The values are the indexes of _neighbours.
    ''' </summary>
    Private Enum Direction
        Left = 0
        Up = 1
        Right = 2
        Down = 3
    End Enum

End Class
