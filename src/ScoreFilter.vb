''' <summary>
''' Base for high-score filters; each subclass decides what entries match.
''' </summary>
Friend MustInherit Class ScoreFilter
    Protected _score As Integer
    Public MustOverride Function IsMatch(ByVal entry As Coniclysm.HighScores.CEntryData) As Boolean

End Class
