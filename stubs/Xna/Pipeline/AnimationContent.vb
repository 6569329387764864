' Part of the stand-in for the XNA Framework 3.1 (which does not run here): build-time animations: AnimationContent
' (named channels over a duration), AnimationChannel (keyframes of one bone), AnimationKeyframe, and the dictionaries
' that hold them by name.
Namespace Microsoft.Xna.Framework.Content.Pipeline.Graphics

    Public Class AnimationContent
        Inherits ContentItem

        Private ReadOnly _channels As New AnimationChannelDictionary()

        Public Property Duration As TimeSpan

        ''' <summary>The channels by the name of the bone each one moves.</summary>
        Public ReadOnly Property Channels As AnimationChannelDictionary
            Get
                Return _channels
            End Get
        End Property
    End Class

    Public NotInheritable Class AnimationContentDictionary
        Inherits Dictionary(Of String, AnimationContent)
    End Class

    Public NotInheritable Class AnimationChannelDictionary
        Inherits Dictionary(Of String, AnimationChannel)
    End Class

    ''' <summary>The keyframes of one bone, kept in time order.</summary>
    Public NotInheritable Class AnimationChannel
        Implements IEnumerable(Of AnimationKeyframe)

        Private ReadOnly _keyframes As New List(Of AnimationKeyframe)

        ''' <summary>Inserts the keyframe after any others at the same or an earlier time; returns its index.</summary>
        Public Function Add(item As AnimationKeyframe) As Integer
            If item Is Nothing Then Throw New ArgumentNullException(NameOf(item))
            Dim index As Integer = _keyframes.Count
            While index > 0 AndAlso _keyframes(index - 1).Time > item.Time
                index -= 1
            End While
            _keyframes.Insert(index, item)
            Return index
        End Function

        Public Function GetEnumerator() As IEnumerator(Of AnimationKeyframe) Implements IEnumerable(Of AnimationKeyframe).GetEnumerator
            Return _keyframes.GetEnumerator()
        End Function

        Private Function GetEnumeratorUntyped() As IEnumerator Implements IEnumerable.GetEnumerator
            Return _keyframes.GetEnumerator()
        End Function
    End Class

    ''' <summary>A bone's transform (relative to its parent) at a time.</summary>
    Public NotInheritable Class AnimationKeyframe
        Private ReadOnly _time As TimeSpan

        Public Sub New(time As TimeSpan, transform As Matrix)
            _time = time
            Me.Transform = transform
        End Sub

        Public ReadOnly Property Time As TimeSpan
            Get
                Return _time
            End Get
        End Property

        Public Property Transform As Matrix
    End Class

End Namespace
