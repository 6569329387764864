''' <summary>
''' Where text stands against its anchor point. norm, the default, draws the text from the point;
''' Center and Right shift it left by half or all of its width.
''' </summary>
Public Enum HorizontalAlign
    norm
    Center
    Right
End Enum
