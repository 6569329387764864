''' <summary>
''' Immutable record: all three values are fixed at construction.
''' </summary>
Friend NotInheritable Class OptionItem

    Private _label As String
    Private _value As String
    Private _enabled As Boolean

    Public Sub New(ByVal path As String, ByVal name As String, ByVal premultiplyAlpha As Boolean)
        ' Stores path as the label, name as the value and premultiplyAlpha as the enabled flag;
        ' nothing is checked, so Nothing is kept as given.
        _label = path : _value = name : _enabled = premultiplyAlpha
    End Sub

    Public Function GetLabel() As String
        Return _label
    End Function

    Public Function GetValue() As String
        Return _value
    End Function

    ''' <summary>
    ''' Returns the flag passed as premultiplyAlpha.
    ''' </summary>
    Public Function IsEnabled() As Boolean
        Return _enabled
    End Function
End Class
