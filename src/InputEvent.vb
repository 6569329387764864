''' <summary>
''' The mouse input handed to Widget.HandleMouse.
''' </summary>
Public NotInheritable Class InputEvent
    Private ReadOnly _mouse As MouseHub

    Public Sub New(ByVal mouse As MouseHub)
        _mouse = mouse
    End Sub

    Public Function GetMouseState() As MouseHub
        Return _mouse
    End Function
End Class
