' Holds timed text messages in a first-in list where only the front entry counts down; Tick
' removes it at zero and loads the next entry's duration.
Imports Microsoft.Xna.Framework.Graphics

Friend NotInheritable Class TextQueue

    Friend NotInheritable Class TextEntry
        Friend Duration As Integer
        Friend Text As String
        Friend Color As Color
        Public Sub New(ByVal msg As String, ByVal tint As Color, ByVal ticks As Integer)
            Me.Text = msg
            Me.Duration = ticks
            Me.Color = tint
        End Sub
    End Class

    Private timeleft As Integer
    Private pool As System.Collections.Generic.List(Of TextEntry) = _
    New System.Collections.Generic.List(Of TextEntry)
    Private talphaval As Color = Color.White

    Friend Sub Enqueue(ByVal str As String, ByVal cl As Color, ByVal val As Integer)
        If val <= 0 Then
            ' A non-positive duration becomes twice the text length: 12 characters give 24 ticks,
            ' or 8 once more than ten entries wait, and never below 1.
            val = str.Length() * 40 \ 20
            If pool.Count > 10 Then val \= 3
            If val < 1 Then val = 1
        End If
        pool.Add(New TextEntry(str, cl, val))
        ' Only the first entry starts the timer; later entries wait until Tick promotes them.
        If pool.Count = 1 Then timeleft = pool(0).Duration
    End Sub

    Default Friend ReadOnly Property GetEntry(ByVal a As Integer) As TextEntry
        Get
            Return pool(a)
        End Get
    End Property

    Friend Function GetCount() As Integer
        Return pool.Count()
    End Function

    Friend Sub Clear()
        pool.Clear() : timeleft = 0
    End Sub

    Friend Function GetProgress() As Single
        ' Rises from 0 toward 1 as the front entry ages; the queue must not be empty.
        Return 1.0F - CSng(timeleft) / CSng(pool(0).Duration)
    End Function

    Friend Sub Tick()
        If timeleft <= 0 Then Return
        timeleft -= 1
        If timeleft = 0 Then
            pool.RemoveAt(0)
            If pool.Count() > 0 Then timeleft = pool(0).Duration
        End If
    End Sub
End Class
