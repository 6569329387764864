Partial Friend NotInheritable Class StateHolder
    Public Sub New()
    End Sub

    ''' <summary>
    ''' One function entry: its index, kind and name, plus the numeric parameters below.
    ''' </summary>
    Private Structure Snapshot
        Private _index As Integer
        Private _kind As FunctionKind
        Private _name As String

        Private _dimension As Integer 'N-dimension, could also represent argument count
        Private _rangeMultiplier As Single 'Multiplier of range to index of function
        Private _rangeOffset As Single 'Additive of range to index of function
        Private _addend As Single 'Value to Add

    End Structure

    ''' <summary>
    ''' The kind of a Snapshot's function. Nothing sets it, so every Snapshot holds None.
    ''' </summary>
    Private Enum FunctionKind
        None
    End Enum
End Class
