' Gives a read-only view of a SlotList. Indexed reads and the count are forwarded directly to the
' list, and active indices and values are enumerated from it.
Option Strict On
Option Explicit On
Option Infer On

Friend NotInheritable Class ItemSequence(Of T0)
  Private _listWorker As SlotList(Of T0)
  Public Sub New(ByVal worker As SlotList(Of T0))
    _listWorker = worker
  End Sub
  Public Function GetAt(ByVal index As Integer) As T0
    Return _listWorker.[Get](index)
  End Function
  Public Function GetCount() As Integer
    Return _listWorker.Count()
  End Function
  ''' <summary>
  ''' Because this is an iterator, the list is not read until the caller starts enumerating. Each
  ''' index is then pulled from the list as it is needed.
  ''' </summary>
  Public Iterator Function GetIndices() As IEnumerable(Of Integer)
    For Each index As Integer In _listWorker.GetActiveIndices()
      Yield index
    Next
  End Function
  Public Iterator Function GetValues() As IEnumerable(Of T0)
    For Each item As T0 In _listWorker.GetValues()
      Yield item
    Next
  End Function
End Class
