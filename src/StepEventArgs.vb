' Event data with two identifiers that are fixed at construction. The long one is exposed as a
' timestamp and the short one as a frame.
Option Strict On
Option Explicit On
Option Infer On

Friend NotInheritable Class StepEventArgs
  Inherits EventArgs
  Public Sub New(ByVal longId As ULong, ByVal shortId As Integer)
    _LongId = longId
    _ShortId = shortId
  End Sub
  Private _LongId As ULong
  Private _ShortId As Integer
  Public Function GetTimestamp() As ULong
    Return _LongId
  End Function
  Public Function GetFrame() As Integer
    Return _ShortId
  End Function
End Class
