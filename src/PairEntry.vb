''' <summary>
''' Holds an ordered pair of objects, a flip flag, and a key from their world indices that ignores
''' order: the smaller index times 1000 plus the larger, so indices 7 and 3 give 3007 either way,
''' distinct while indices stay below 1000.
''' </summary>
Friend NotInheritable Class PairEntry
	Private m_Key As Integer
	Private m_Flipped As Boolean
	Friend _pair As SpaceObject() = New SpaceObject(1) {}

	Friend Sub New(first As SpaceObject, second As SpaceObject, flipped As Boolean)
		SetPair(first, second, flipped)
	End Sub

	Friend Shared Function KeyOf(pair As SpaceObject()) As Integer
		Return CombineKey(pair(0), pair(1))
	End Function

	Friend Shared Function CombineKey(first As SpaceObject, second As SpaceObject) As Integer
		If first.GetWorldIndex() < second.GetWorldIndex() Then
			Return first.GetWorldIndex() * 1000 + second.GetWorldIndex()
		End If
		Return second.GetWorldIndex() * 1000 + first.GetWorldIndex()
	End Function

	Friend Sub SetPair(first As SpaceObject, second As SpaceObject, flipped As Boolean)
		_pair(0) = first
		_pair(1) = second
		m_Key = KeyOf(_pair)
		m_Flipped = flipped
	End Sub

	Friend Function GetKey() As Integer
		Return m_Key
	End Function

	Friend Function IsFlipped() As Boolean
		Return m_Flipped
	End Function
End Class
