''' <summary>
''' Keeps a category as its integer index and turns it back into one by indexing
''' AchievementData.Achievements.
''' </summary>
<TypeId(Priority.Normal)>
Friend Structure LevelRef

    Private m_index As Integer

    Public Sub New(category As HighScoreCategory)
        m_index = category.GetIndex()
    End Sub

    Public Function GetLevel() As HighScoreCategory
        Return AchievementData.Achievements(m_index)
    End Function

End Structure
