''' <summary>
''' An ordered list of items in use, backed by a store of released ones. Add hands out a released
''' item when there is one, else a new T. A reused item keeps the field values it had, so the caller
''' sets them again. Removing keeps the order of the remaining items, so a loop that removes while
''' walking backwards skips none.
''' </summary>
Friend NotInheritable Class ObjectPool2(Of T As New)
    Private ReadOnly _items As List(Of T)
    Private ReadOnly _free As New Stack(Of T)

    Public Sub New()
        _items = New List(Of T)
    End Sub

    Public Sub New(ByVal capacity As Integer)
        _items = New List(Of T)(capacity)
    End Sub

    Public Function Add() As T
        Dim item As T = If(_free.Count > 0, _free.Pop(), New T())
        _items.Add(item)
        Return item
    End Function

    ''' <summary>
    ''' An item that is not in use is ignored, so it cannot enter the store twice.
    ''' </summary>
    Public Sub Remove(ByVal item As T)
        If _items.Remove(item) Then _free.Push(item)
    End Sub

    Public Sub RemoveAt(ByVal index As Integer)
        Dim item As T = _items(index)
        _items.RemoveAt(index)
        _free.Push(item)
    End Sub

    Public Sub Clear()
        For Each item As T In _items
            _free.Push(item)
        Next
        _items.Clear()
    End Sub

    Public Function Count() As Integer
        Return _items.Count
    End Function

    Public Function Item(ByVal index As Integer) As T
        Return _items(index)
    End Function
End Class
