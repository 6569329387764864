''' <summary>
''' Runs a list of RepeatingTexture tasks one after another. Start begins at index 0, subscribes to
''' that task's Tick event and calls its Start. When Tick fires, the handler unsubscribes and either
''' starts the next task or, after the last one, sets the index back to -1 and raises Completed.
''' Only the task in _activeTask has the handler attached at any time. IsRunning is true while the
''' index is 0 or more. Stop passes its flag to the current task's Draw and then detaches. Start
''' needs at least one task, since it reads Tasks.Item(0).
''' </summary>
Friend NotInheritable Class TaskSequence
    Public Delegate Sub CompletedHandler()

    Public Event Completed As CompletedHandler

    Public Tasks As New List(Of RepeatingTexture)
    Private _currentIndex As Integer = -1

    Public Sub New()

    End Sub

    Public Sub New(ByVal components As List(Of RepeatingTexture))
        Me.New()
        For Each d In components
            Tasks.Add(d)
        Next
    End Sub

    Public Sub New(ByVal components() As RepeatingTexture)
        Me.New()
        For i = 0 To components.Length - 1
            Tasks.Add(components(i))
        Next
    End Sub

    Private Sub StartTask(ByVal index As Integer)
        DetachActive()

        _currentIndex = index
        AddHandler Me.Tasks.Item(_currentIndex).Tick, New RepeatingTexture.TickHandler(AddressOf OnTaskFinished)

        _activeTask = Me.Tasks.Item(_currentIndex)
        Me.Tasks.Item(_currentIndex).Start()
    End Sub


    Private _activeTask As RepeatingTexture
    Private Sub DetachActive()
        If _activeTask Is Nothing Then
            Return
        End If
        RemoveHandler _activeTask.Tick, New RepeatingTexture.TickHandler(AddressOf OnTaskFinished)
    End Sub

    Private Sub OnTaskFinished()
        DetachActive()
        If _currentIndex = Tasks.Count - 1 Then
            _currentIndex = -1
            RaiseEvent Completed()
        Else
            StartTask(_currentIndex + 1)
        End If

    End Sub

    Public Function IsRunning() As Boolean
        Return _currentIndex > -1
    End Function

    Public Sub [Stop](ByVal b As Boolean)
        If Not IsRunning() Then
            Return
        End If
        Tasks.Item(_currentIndex).Draw(b)
        DetachActive()
        _currentIndex = -1
    End Sub

    Public Sub Start()
        StartTask(0)
    End Sub

End Class
