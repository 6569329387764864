''' <summary>
''' Reads and writes values through XML data nodes.
''' </summary>
Friend NotInheritable Class DataSerializer
    Inherits ObjectSerializer(Of XmlConfig)

    ''' <summary>
    ''' This is the node every read or write works on. ReadObject and WriteObject set it,
    ''' OnContextChanged creates it if it is Nothing, and OnEndWrite clears it after a write.
    ''' </summary>
    Private data As DataNode

    Public Sub New()
    End Sub

    Public Sub ReadObject(ByRef value As Object, config As XmlConfig, node As DataNode)
        data = node
        Read(value, config)
    End Sub

    ''' <summary>
    ''' The value is boxed so the Object-based read can replace it, and the result is then cast back
    ''' to ReadType.
    ''' </summary>
    Public Overloads Sub ReadValue(Of ReadType)(ByRef toRead As ReadType, config As XmlConfig, node As DataNode)
        Dim o As Object = toRead
        ReadObject(o, config, node)
        toRead = CType(o, ReadType)
    End Sub

    Public Sub WriteObject(ByRef value As Object, config As XmlConfig, node As DataNode)
        data = node
        Write(value, config)
    End Sub

    Public Overloads Sub WriteValue(Of WriteType)(ByRef toWrite As WriteType, config As XmlConfig, node As DataNode)
        Dim o As Object = toWrite
        WriteObject(o, config, node)
    End Sub

    Protected Overrides Sub OnBeginWrite()
        MyBase.OnBeginWrite()
    End Sub

    Protected Overrides Sub OnEndWrite()
        MyBase.OnEndWrite()
        data = Nothing
    End Sub

    Protected Overrides Sub OnContextChanged(last As TreeNode, [next] As TreeNode)
        MyBase.OnContextChanged(last, [next])

        If data Is Nothing Then data = New DataNode()

        If last IsNot Nothing Then
            ' Once the node holds entries, leaving an ObjectHolder adds nothing to it.
            If data.GetCount() > 0 AndAlso TypeOf last Is ObjectHolder Then Return

            If TypeOf last Is IndexedToken Then
                ' Token values are stored one-based, so a token value of 2 is written as Type 3.
                data.AddValue("Type", DirectCast(last, IndexedToken).GetValue() + 1)
            Else
                data.Add(last.DescribeNode())
            End If
        ElseIf [next] IsNot Nothing Then
            ' When there is no previous context, entering a new one calls Back on the node instead
            ' of adding a description.
            data.Back()
        End If
    End Sub

    Protected Overrides Sub WriteValue(value As Object)
        _currentValue.SetValue(data, value.ToString())
    End Sub

    Protected Overrides Sub SerializeNullFlag(valueType As Type, ByRef value As Object, ByRef endNow As Boolean)
        If GetMode() = Direction.Write Then
            endNow = value Is Nothing
        Else
            ' On read, a missing node counts as a null value and ends reading that value early.
            endNow = Not _currentValue.HasNode(data)
            If endNow Then value = Nothing
        End If
    End Sub

    Protected Overrides Function ReadValue(valueType As Type) As Object
        Dim value As String = _currentValue.GetString(data)
        ' An empty string for a value type becomes "False" for Boolean and "0" otherwise, so
        ' Convert.ChangeType gets parseable text; an empty Integer field reads as 0.
        If value.Length = 0 AndAlso valueType.IsValueType Then
            If valueType Is GetType(Boolean) Then
                value = "False"
            Else
                value = "0"
            End If
        End If
        Return Convert.ChangeType(value, valueType)
    End Function
End Class
