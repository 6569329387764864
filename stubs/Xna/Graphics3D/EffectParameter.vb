' Part of the stand-in for the XNA Framework 3.1 (which does not run here): EffectParameter and EffectParameterCollection.
' A parameter keeps the value last set (arrays are copied, as XNA copies them to the device).
Namespace Microsoft.Xna.Framework.Graphics

    Public NotInheritable Class EffectParameter
        Private ReadOnly _name As String
        Private _value As Object
        Private _elements As EffectParameterCollection

        Friend Sub New(name As String)
            _name = name
        End Sub

        Friend ReadOnly Property Name As String
            Get
                Return _name
            End Get
        End Property

        ''' <summary>The value last set (an array copy for array values), or Nothing.</summary>
        Friend ReadOnly Property Value As Object
            Get
                Return _value
            End Get
        End Property

        ''' <summary>
        ''' The elements of an array parameter: as many as the array last set has. A parameter of a placeholder effect
        ''' that has been given no array counts as one element (its own value), so that code sizing arrays from the
        ''' shader's element count gets at least one slot.
        ''' </summary>
        Public ReadOnly Property Elements As EffectParameterCollection
            Get
                If _elements Is Nothing Then _elements = New EffectParameterCollection()
                Dim values As Array = TryCast(_value, Array)
                Dim count As Integer = If(values Is Nothing, 1, values.Length)
                _elements.SetElementCount(_name, count)
                For i As Integer = 0 To count - 1
                    _elements.ElementAt(i)._value = If(values Is Nothing, _value, values.GetValue(i))
                Next
                Return _elements
            End Get
        End Property

        Public Sub SetValue(value As Matrix)
            _value = value
        End Sub

        Public Sub SetValue(value As Matrix())
            _value = CopyOf(value)
        End Sub

        Public Sub SetValue(value As Single)
            _value = value
        End Sub

        Public Sub SetValue(value As Single())
            _value = CopyOf(value)
        End Sub

        Public Sub SetValue(value As Integer)
            _value = value
        End Sub

        Public Sub SetValue(value As Vector2)
            _value = value
        End Sub

        Public Sub SetValue(value As Vector2())
            _value = CopyOf(value)
        End Sub

        Public Sub SetValue(value As Vector3)
            _value = value
        End Sub

        Public Sub SetValue(value As Vector4)
            _value = value
        End Sub

        Public Sub SetValue(value As Vector4())
            _value = CopyOf(value)
        End Sub

        Public Sub SetValue(value As Texture)
            _value = value
        End Sub

        Private Shared Function CopyOf(values As Array) As Object
            If values Is Nothing Then Return Nothing
            Return values.Clone()
        End Function
    End Class

    Public NotInheritable Class EffectParameterCollection
        Private ReadOnly _byName As New Dictionary(Of String, EffectParameter)(StringComparer.Ordinal)
        Private ReadOnly _items As New List(Of EffectParameter)

        Friend Sub New()
        End Sub

        ''' <summary>The parameter of that name, made on first request.</summary>
        Default Public ReadOnly Property Item(name As String) As EffectParameter
            Get
                If name Is Nothing Then Throw New ArgumentNullException("name")
                Dim parameter As EffectParameter = Nothing
                If Not _byName.TryGetValue(name, parameter) Then
                    parameter = New EffectParameter(name)
                    _byName.Add(name, parameter)
                    _items.Add(parameter)
                End If
                Return parameter
            End Get
        End Property

        Public ReadOnly Property Count As Integer
            Get
                Return _items.Count
            End Get
        End Property

        Friend Function ElementAt(index As Integer) As EffectParameter
            Return _items(index)
        End Function

        ''' <summary>For an array parameter's elements: makes the collection hold count elements, named "name[i]"
        ''' (those kept keep their identity).</summary>
        Friend Sub SetElementCount(arrayName As String, count As Integer)
            While _items.Count > count
                Dim last As EffectParameter = _items(_items.Count - 1)
                _items.RemoveAt(_items.Count - 1)
                _byName.Remove(last.Name)
            End While
            While _items.Count < count
                Dim unused As EffectParameter = Item(arrayName & "[" & _items.Count & "]")
            End While
        End Sub
    End Class

End Namespace
