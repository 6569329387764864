''' <summary>
''' Holds a duration and a list of TransformSnapshot keyframes, both set once in the public
''' constructor through private setters.
''' </summary>
Friend NotInheritable Class Timeline
    Private _TimeAllocation As TimeSpan
    Private _Tasks As List(Of TransformSnapshot)

    Public Sub New(ByVal _TimeAllocation As TimeSpan, ByVal _Tasks As List(Of TransformSnapshot))
        Me.setAmountOfTime(_TimeAllocation)
        Me.setBreakDownOfTasks(_Tasks)
    End Sub

    Private Sub New()
    End Sub

    Public Function Duration() As TimeSpan
        Return Me._TimeAllocation
    End Function

    Private Sub setAmountOfTime(ByVal duration As TimeSpan)
        Me._TimeAllocation = duration
    End Sub

    Public Function Keyframes() As List(Of TransformSnapshot)
        ' Returns the stored list itself, so changes made by callers are visible through this
        ' Timeline.
        Return Me._Tasks
    End Function

    Private Sub setBreakDownOfTasks(ByVal keyframes As List(Of TransformSnapshot))
        Me._Tasks = keyframes
    End Sub
End Class
