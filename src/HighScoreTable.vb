' Keeps a bounded list of high-score entries and renders it as HTML. BuildDocument closes the tags
' of BuildHtmlReport, which embeds three tables of the same entries sorted by achievement points,
' score and score per second.
Imports Coniclysm.HighScores

<TypeId(Priority.Normal)> _
Friend NotInheritable Class HighScoreTable
    Private maxSize As Integer = 100
    Private entries As New List(Of CEntryData)()
    Public Sub New(ByVal theMaxSize As Integer)
        Me.maxSize = theMaxSize
    End Sub
    Public Sub Add(ByVal entry As CEntryData)
        Me.entries.Add(entry)
        ' Evicts the earliest-added entry: with a limit of 3, the fourth Add makes the count 4 and
        ' removes index 0, leaving 3.
        If Me.entries.Count > Me.maxSize Then
            Me.entries.RemoveAt(0)
        End If
    End Sub
    Public Function GetCount() As Integer
        Return Me.entries.Count
    End Function
    Public Function BuildHtmlReport(ByVal topTitle As String, ByVal bFullPage As Boolean) As String
        Dim ret As String = "<HTML><HEAD><TITLE>" & topTitle & "</TITLE></HEAD><BODY><FONT SIZE=5><B>"
        If bFullPage Then
            ret &= "</FONT>"
        End If
        ret = ret & "<BR><FONT SIZE=1>Updated: " & DateTime.Now.ToString() & "</FONT>"
        ret = ret & CHighScores.HTMLTable(entries, CHighScores.ESort.achievementPoints, True) & "</FONT>" & CHighScores.HTMLTable(entries, CHighScores.ESort.Score, True) & "</FONT>" & CHighScores.HTMLTable(entries, CHighScores.ESort.scorePerSecond, True)
        Return ret
    End Function
    Public Function BuildDocument(ByVal topTitle As String) As String
        Dim ret As String = Me.BuildHtmlReport(topTitle, True) & "</FONT></B></BODY></HTML>"
        Return ret
    End Function
End Class
