''' <summary>
''' Holds a named category defined by a set of ScoreFilter conditions and tests score entries
''' against it. Matches accepts an entry only when every filter accepts it, and HasRuleWithId looks
''' for an EntityCounterCondition filter on a given entity index. GetIndex finds this object's
''' position in AchievementData.Achievements by reference and caches it.
''' </summary>
Friend NotInheritable Class HighScoreCategory
	Private m_uniqueName, m_displayName As String
	Private m_type As Integer
	Private m_columns() As ScoreFilter
	''' <summary>
	''' -1 means the index has not been found yet.
	''' </summary>
	Private m_id As Integer = -1
	Friend Sub New( uniqueName As String, displayName As String, type As Integer, ParamArray columns() As ScoreFilter )
		Me.m_uniqueName = uniqueName
		Me.m_displayName = displayName
		m_type = type
		m_columns = columns
	End Sub
	Friend Function GetIndex() As Integer
		If m_id < 0 Then
			For indx = 0 To AchievementData.Achievements.Length - 1
				If AchievementData.Achievements( indx ) Is Me Then
					m_id = indx
					Return m_id
				End If
			Next
		Else
			Return m_id
		End If
		' Reached when no entry is this object; nothing is cached, so the next call searches
		' again.
		Throw New Exception( "Unable to find constant index name for class!" )
	End Function
	Public Function GetName() As String
		Return m_uniqueName
	End Function
	Public Function GetDescription() As String
		Return m_displayName
	End Function
	Public Function GetThreshold() As Integer
		Return m_type
	End Function
	Public Function Matches( data As Coniclysm.HighScores.CEntryData ) As Boolean
		' An empty filter list matches every entry.
		For i = 0 To m_columns.Length - 1
			If Not m_columns(i).IsMatch( data ) Then
				Return False
			End If
		Next
		Return True
	End Function

	Public Function HasRuleWithId(itemEnum As Integer) As Boolean
		For i = 0 To m_columns.Length - 1
			' Only EntityCounterCondition filters are checked; other filter kinds never count as a
			' rule with the id.
			If TypeOf (m_columns(i)) Is EntityCounterCondition Then
				If DirectCast(m_columns(i), EntityCounterCondition).GetEntityIndex() = itemEnum Then
					Return True
				End If
			End If
        Next
        Return False
    End Function

End Class
