' Part of the stand-in for the XNA Framework 3.1 (which does not run here): EffectTechnique, EffectPass and their
' collections. A technique has one pass (more when asked for by index); passes do nothing.
Namespace Microsoft.Xna.Framework.Graphics

    Public NotInheritable Class EffectTechnique
        Private ReadOnly _name As String
        Private ReadOnly _passes As New EffectPassCollection()

        Friend Sub New(name As String)
            _name = name
        End Sub

        Friend ReadOnly Property Name As String
            Get
                Return _name
            End Get
        End Property

        Public ReadOnly Property Passes As EffectPassCollection
            Get
                Return _passes
            End Get
        End Property
    End Class

    Public NotInheritable Class EffectTechniqueCollection
        Private ReadOnly _items As New List(Of EffectTechnique)

        Friend Sub New()
        End Sub

        ''' <summary>The technique of that name, made on first request.</summary>
        Default Public ReadOnly Property Item(name As String) As EffectTechnique
            Get
                If name Is Nothing Then Throw New ArgumentNullException("name")
                For Each technique As EffectTechnique In _items
                    If String.Equals(technique.Name, name, StringComparison.Ordinal) Then Return technique
                Next
                Dim made As New EffectTechnique(name)
                _items.Add(made)
                Return made
            End Get
        End Property

        ''' <summary>The technique at that index; techniques up to it are made when there are fewer.</summary>
        Default Public ReadOnly Property Item(index As Integer) As EffectTechnique
            Get
                If index < 0 Then Throw New ArgumentOutOfRangeException("index")
                While _items.Count <= index
                    _items.Add(New EffectTechnique("Technique" & (_items.Count + 1)))
                End While
                Return _items(index)
            End Get
        End Property
    End Class

    Public NotInheritable Class EffectPass
        Private ReadOnly _name As String

        Friend Sub New(name As String)
            _name = name
        End Sub

        Friend ReadOnly Property Name As String
            Get
                Return _name
            End Get
        End Property

        Public Sub Begin()
        End Sub

        Public Sub [End]()
        End Sub
    End Class

    Public NotInheritable Class EffectPassCollection
        Implements IEnumerable(Of EffectPass)

        Private ReadOnly _items As New List(Of EffectPass) From {New EffectPass("P0")}

        Friend Sub New()
        End Sub

        ''' <summary>The pass at that index; passes up to it are made when there are fewer.</summary>
        Default Public ReadOnly Property Item(index As Integer) As EffectPass
            Get
                If index < 0 Then Throw New ArgumentOutOfRangeException("index")
                While _items.Count <= index
                    _items.Add(New EffectPass("P" & _items.Count))
                End While
                Return _items(index)
            End Get
        End Property

        Public ReadOnly Property Count As Integer
            Get
                Return _items.Count
            End Get
        End Property

        Public Function GetEnumerator() As IEnumerator(Of EffectPass) Implements IEnumerable(Of EffectPass).GetEnumerator
            Return _items.GetEnumerator()
        End Function

        Private Function GetEnumeratorUntyped() As IEnumerator Implements IEnumerable.GetEnumerator
            Return GetEnumerator()
        End Function
    End Class

End Namespace
