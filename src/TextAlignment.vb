''' <summary>
''' Vertical place of text in a rectangle: its middle or its bottom edge.
''' </summary>
Public Enum TextAlignment
    Center
    Bottom
End Enum
