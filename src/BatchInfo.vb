''' <summary>
''' Handed on by UiPanel's PointerDown and PointerUp events (ModelCallbacks.DrawHandler). Nothing in
''' the game reads it, so it holds nothing.
''' </summary>
Public NotInheritable Class BatchInfo
End Class
