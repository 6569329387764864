Imports System.Runtime.CompilerServices
Imports Microsoft.Xna.Framework

''' <summary>
''' A list widget that shows a window of its Items buttons starting at a scroll offset, with up and
''' down buttons when the list is long. UpdateLayout rebuilds the children: it detaches the
''' previously visible items, finds how many rows fit, places the visible buttons in rows, refreshes
''' group focus and snapshots Items. HandleMouse compares Items with that snapshot and lays out
''' again on any change. Clicking a visible item raises the selection handler with its index in
''' Items.
''' </summary>
Friend NotInheritable Class ScrollableList
    Inherits Widget

    Private ReadOnly _upButton As Button
    Private ReadOnly _downButton As Button
    Private _scrollOffset As Integer
    Private _selectionChanged As SelectionChangedHandler
    Private _itemHeight As Integer = 32
    Public Items As New List(Of Button)
    Private _lastItems As New List(Of Button)
    Private _visibleItems As New List(Of Button)

    Public Sub New(ByVal bounds As Rectangle)
        _isEnabled = False
        _upButton = New Button(StringResolver.Lookup(1016176225))
        _downButton = New Button(StringResolver.Lookup(1016176241))
        SetBounds(bounds)
    End Sub

    ''' <summary>
    ''' Synchronized add and remove lock on the instance, matching how event accessors combine
    ''' delegates.
    ''' </summary>
    <MethodImpl(MethodImplOptions.Synchronized)>
    Public Sub AddSelectionChanged(ByVal handler As SelectionChangedHandler)
        _selectionChanged = CType([Delegate].Combine(_selectionChanged, handler), SelectionChangedHandler)
    End Sub

    <MethodImpl(MethodImplOptions.Synchronized)>
    Public Sub RemoveSelectionChanged(ByVal handler As SelectionChangedHandler)
        _selectionChanged = CType([Delegate].Remove(_selectionChanged, handler), SelectionChangedHandler)
    End Sub

    Public Overrides Function Size() As Vector2
        Return MyBase.Size()
    End Function

    Public Overrides Sub SetSize(ByVal value As Vector2)
        MyBase.SetSize(value)
        UpdateLayout()
    End Sub

    Public Function GetItemHeight() As Integer
        Return _itemHeight
    End Function

    Public Sub SetItemHeight(ByVal height As Integer)
        _itemHeight = height
        UpdateLayout()
    End Sub

    ''' <summary>
    ''' Reading the offset may clamp it and trigger a fresh layout.
    ''' </summary>
    Public Function GetScrollOffset() As Integer
        ClampScroll(True)
        Return _scrollOffset
    End Function

    Public Sub SetScrollOffset(ByVal offset As Integer)
        _scrollOffset = offset
        ' Clamping uses the visible count from the previous layout, before UpdateLayout recomputes
        ' it.
        ClampScroll(False)
        UpdateLayout()
    End Sub

    Private Sub UpdateLayout()
        ' Items are removed from the end; the new delegate compares equal to the one added, so its
        ' click subscription is removed.
        While _visibleItems.Count > 0
            _visibleItems(_visibleItems.Count - 1).RemoveClickListener(New Button.ClickHandler(AddressOf OnItemClicked))
            _children.Remove(_visibleItems(_visibleItems.Count - 1))
            _visibleItems.RemoveAt(_visibleItems.Count - 1)
        End While
        _children.Remove(_upButton)
        _children.Remove(_downButton)

        Dim visibleCount As Integer = GetVisibleCount()
        ' With a height of 320 and an item height of 32 there are 10 rows, so 8 or more items
        ' bring in the buttons, which take two rows and leave 8 rows for items.
        Dim showButtons As Boolean = Items.Count >= visibleCount - 2
        If showButtons Then
            _children.Add(_upButton)
            LayoutUpButton()
            _children.Add(_downButton)
            visibleCount -= 2
        End If

        If visibleCount > 0 Then
            ' Item rows are limited to the items left after the offset.
            visibleCount = Math.Min(Items.Count - _scrollOffset, visibleCount)
            For index As Integer = 0 To visibleCount - 1
                _visibleItems.Add(Items(index + _scrollOffset))
                ' Rows stack down from the bounds' top edge, shifted one row lower when the up
                ' button takes the top row.
                _visibleItems(index).SetBounds(New Rectangle(GetBounds().X, GetBounds().Y + _itemHeight * index + If(showButtons, _itemHeight, 0), GetBounds().Width, _itemHeight))
                _children.Add(_visibleItems(index))
                _visibleItems(index).AddClickListener(New Button.ClickHandler(AddressOf OnItemClicked))
            Next
        End If
        If showButtons Then
            LayoutDownButton()
        End If

        If GetGroup() IsNot Nothing Then
            GetGroup().Refresh()
            GetGroup().ResetFocus()
        End If

        _lastItems.Clear()
        _lastItems.AddRange(Items)
        ' The first child is marked selected after each layout.
        If _children.GetCount() > 0 Then
            _children.GetChild(0).SetSelected(True)
        End If
    End Sub

    Private Function GetVisibleCount() As Integer
        ' Integer division truncates; a height of 100 with 32-pixel items gives 3 rows.
        Dim count As Integer = CInt(Fix(Size.Y)) \ _itemHeight
        Return count
    End Function

    Private Sub ClampScroll(ByVal refresh As Boolean)
        ' The offset is pulled back only when it runs past the end; 10 items with 4 visible and
        ' offset 8 becomes 6, and the offset never goes below 0.
        If _scrollOffset + _visibleItems.Count > Items.Count Then
            _scrollOffset = Items.Count - _visibleItems.Count
            If _scrollOffset < 0 Then
                _scrollOffset = 0
            End If
            If refresh Then
                UpdateLayout()
            End If
        End If
    End Sub

    Protected Sub LayoutUpButton()
        _upButton.SetBounds(New Rectangle(CInt(Fix(Position.X)), CInt(Fix(Position.Y)), CInt(Fix(Size.X)), _itemHeight))
        _upButton.SetText(StringResolver.Lookup(1016176225))
    End Sub

    Protected Sub LayoutDownButton()
        ' The down button sits one row below the last visible item row.
        _downButton.SetBounds(New Rectangle(CInt(Fix(Position.X)), CInt(Fix(Position.Y)) + _itemHeight * (1 + _visibleItems.Count), CInt(Fix(Size.X)), _itemHeight))
        _downButton.SetText(StringResolver.Lookup(1016176241))
    End Sub

    Protected Sub OnLayout()
    End Sub

    Public Overrides Sub HandleMouse(ByVal input As InputEvent)
        MyBase.HandleMouse(input)
        ' A change in count or any difference in reference at an index triggers a layout.
        If _lastItems.Count <> Items.Count Then
            UpdateLayout()
            Return
        End If
        For index As Integer = 0 To Items.Count - 1
            If Items(index) IsNot _lastItems(index) Then
                UpdateLayout()
                Return
            End If
        Next
    End Sub

    Private Sub OnItemClicked(ByVal clicked As Button)
        If _selectionChanged IsNot Nothing Then
            ' IndexOf gives -1 if the clicked button is no longer in Items.
            _selectionChanged.Invoke(Me, Items.IndexOf(clicked), clicked)
        End If
    End Sub

    Public Delegate Sub SelectionChangedHandler(ByVal list As ScrollableList, ByVal index As Integer, ByVal item As Button)
End Class
