' Wraps a reflected field as a tree node: it keeps the FieldInfo for retrieval and labels the node
' with the field's name.
Option Strict On
Option Explicit On
Option Infer On

Imports System.Reflection

Friend NotInheritable Class FieldKey
  Inherits TreeNode
  Public Sub New(ByVal pi As FieldInfo)
    _pi = pi
  End Sub
  Private _pi As FieldInfo
  Public Function GetField() As FieldInfo
    Return _pi
  End Function
  Public Overrides Function DescribeNode() As String
    Return _pi.Name
  End Function
End Class
