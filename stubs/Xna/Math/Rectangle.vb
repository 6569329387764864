' Part of the stand-in for the XNA Framework 3.1 (which does not run here): Microsoft.Xna.Framework.Rectangle.
Namespace Microsoft.Xna.Framework

    ''' <summary>An integer rectangle: columns X .. X + Width - 1, rows Y .. Y + Height - 1 (Right and Bottom are outside).</summary>
    Public Structure Rectangle

        Public X As Integer
        Public Y As Integer
        Public Width As Integer
        Public Height As Integer

        Public Sub New(x As Integer, y As Integer, width As Integer, height As Integer)
            Me.X = x
            Me.Y = y
            Me.Width = width
            Me.Height = height
        End Sub

        Public ReadOnly Property Left As Integer
            Get
                Return X
            End Get
        End Property

        Public ReadOnly Property Top As Integer
            Get
                Return Y
            End Get
        End Property

        Public ReadOnly Property Right As Integer
            Get
                Return X + Width
            End Get
        End Property

        Public ReadOnly Property Bottom As Integer
            Get
                Return Y + Height
            End Get
        End Property

        Public Function Contains(x As Integer, y As Integer) As Boolean
            Return x >= Me.X AndAlso x < Me.X + Width AndAlso y >= Me.Y AndAlso y < Me.Y + Height
        End Function

        Public Function Contains(value As Point) As Boolean
            Return Contains(value.X, value.Y)
        End Function

        ''' <summary>Grows the rectangle by horizontalAmount on the left and right and verticalAmount on top and bottom.</summary>
        Public Sub Inflate(horizontalAmount As Integer, verticalAmount As Integer)
            X -= horizontalAmount
            Y -= verticalAmount
            Width += 2 * horizontalAmount
            Height += 2 * verticalAmount
        End Sub

    End Structure

End Namespace
