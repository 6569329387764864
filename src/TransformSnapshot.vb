' Holds a frame index, a game time and a transform matrix together. Values are set only through
' the public constructor, so a snapshot does not change after it is created.
Imports Microsoft.Xna.Framework

Friend NotInheritable Class TransformSnapshot
    Public Sub New(ByVal framenumber_ As Integer, ByVal totaltime_ As TimeSpan, ByVal trans_ As Matrix)
        SetFrameIndex(framenumber_)
        SetTimestamp(totaltime_)
        SetTransform(trans_)
    End Sub
    ''' <summary>
    ''' Leaves every field at its default and cannot be called from outside the class.
    ''' </summary>
    Private Sub New()
    End Sub

    Private _frameIndex As Integer
    Public Function GetFrameIndex() As Integer
        Return _frameIndex
    End Function
    Private Sub SetFrameIndex(ByVal value_ As Integer)
        _frameIndex = value_
    End Sub
    Private _timestamp As TimeSpan
    Public Function GetTimestamp() As TimeSpan
        Return _timestamp
    End Function
    Private Sub SetTimestamp(ByVal value_ As TimeSpan)
        _timestamp = value_
    End Sub
    Private _transform As Matrix
    Public Function GetTransform() As Matrix
        Return _transform
    End Function
    Private Sub SetTransform(ByVal value_ As Matrix)
        _transform = value_
    End Sub

End Class
