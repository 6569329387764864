''' <summary>
''' Attribute for classes and structures that attaches a Priority value, which GetTypeId returns.
''' </summary>
<AttributeUsage(AttributeTargets.Class Or AttributeTargets.Struct)>
Friend NotInheritable Class TypeIdAttribute
    Inherits Attribute

    Private _typeId As Priority

    Public Sub New(ByVal value As Priority)
        _typeId = value
    End Sub

    Public Function GetTypeId() As Priority
        Return _typeId
    End Function
End Class
