''' <summary>
''' Keeps three counters that start at zero, each raised by one per call to its own Record method
''' and read back by a matching Get method. It also holds an integer identifier that is fixed at
''' construction and never changes.
''' </summary>
<TypeId(Priority.Normal)> _
Friend NotInheritable Class CacheStatistics
    Private uploadID As Integer
    Private completed As Integer
    Private uploaded As Integer
    Private verified As Integer
    Public Sub New(ByVal id As Integer)
        MyBase.New()
        Me.uploadID = id
        Me.completed = 0
        Me.uploaded = 0
        Me.verified = 0
    End Sub
    Friend Sub RecordHit()
        Me.completed += 1
    End Sub
    Public Sub RecordMiss()
        Me.uploaded += 1
    End Sub
    Public Sub RecordEviction()
        Me.verified += 1
    End Sub
    ''' <summary>
    ''' Returns the id passed to the constructor, not a count of entries.
    ''' </summary>
    Public Function GetSize() As Integer
        Return Me.uploadID
    End Function
    Public Function GetHits() As Integer
        Return Me.completed
    End Function
    Public Function GetMisses() As Integer
        Return Me.uploaded
    End Function
    Public Function GetEvictions() As Integer
        Return Me.verified
    End Function
End Class
