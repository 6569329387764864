' Keeps a bounded list of CEntryData, ordered by the comparer for the first ESort in myPrintOrder
' and trimmed to myMaximumEntries after every Add. myPrintOrder also decides which HTML tables are
' printed and in what order. The binary form is an Int32 count of print-order bytes, those bytes,
' an Int32 entry count, and then each entry's own Write. The PacketBuffer overloads wrap that blob
' as one byte array. When built from a PacketBuffer, the field initializer's limit of 10 applies.
#Region "Imports"
Imports Microsoft.VisualBasic
Imports System.IO
Imports System.Collections.Generic
Imports Coniclysm.HighScores
Imports Alneren
#End Region

Namespace Coniclysm.HighScores
''' <summary>
''' <para>Contains up to ten entries with a score, sorted by the primary sort first.</para>
''' </summary>
<TypeId(Priority.Normal)> _
Friend Class CHighScores

#Region "Members"
	''' <summary>
	''' Element 0 is the primary sort; ToHTML prints one table per element.
	''' </summary>
	Private myPrintOrder As List(Of ESort)
	Private myMaximumEntries As Integer = 10
	Private myScores As New List(Of CEntryData)
#End Region

    Public Sub New(ByVal primarySort As ESort, ByVal maximumEntries As Integer)
        Me.myMaximumEntries = maximumEntries
        Initialize(primarySort)
    End Sub

    Public Sub New(ByVal byteStream As PacketBuffer)
        Read(byteStream)
    End Sub

    Public Sub New()
        myMaximumEntries = 10
        Initialize(ESort.score)
    End Sub

    ''' <summary>
    ''' Moves the primary sort to the front and keeps the rest in their order. For example,
    ''' achievementPoints gives [achievementPoints, score, scorePerSecond].
    ''' </summary>
    Private Sub Initialize(ByVal primary As ESort)
        myPrintOrder = New List(Of HighScores.CHighScores.ESort)
        myPrintOrder.Add(ESort.score)
        myPrintOrder.Add(ESort.scorePerSecond)
        myPrintOrder.Add(ESort.achievementPoints)
        If myPrintOrder(0) <> primary Then
            myPrintOrder.Remove(primary)
            myPrintOrder.Insert(0, primary)
        End If
    End Sub

	Friend ReadOnly Property PrimarySort() As ESort
		Get
			Return myPrintOrder(0)
		End Get
	End Property

	''' <summary>
	''' Any ESort value outside the three known ones throws an ArgumentException.
	''' </summary>
	Private Shared Function Comparer(ByVal sort As ESort) As IComparer(Of CEntryData)
		Select Case sort
			Case ESort.score
				Return New CEntryData.ScoreComparer
			Case ESort.achievementPoints
				Return New CEntryData.AchievementComparer
			Case ESort.scorePerSecond
				Return New CEntryData.ScorePerSecondComparer
			Case Else
				Throw New System.ArgumentException("Cannot establish " & sort.ToString())
		End Select
	End Function

	' Add entry.  Returns index of entry.
	Public Function Add(ByVal entry As CEntryData) As Integer
		myScores.Add(entry)
		' List.Sort is not stable, so entries that compare equal may change places on each Add.
		myScores.Sort(Comparer(PrimarySort))
		' Cull these results
		Do While myScores.Count > myMaximumEntries
			' Removes entries from the end of the sorted list, so the new entry itself can be
			' dropped.
			myScores.RemoveAt(myScores.Count - 1)
		Loop
		' Returns the first entry with the same name and score, which may be an earlier duplicate.
		' It returns -1 when the new entry was culled.
		For index = 0 To myScores.Count - 1
			If myScores(index).Name = entry.Name AndAlso myScores(index).Score = entry.Score Then
				Return index
			End If
		Next index
		Return -1
	End Function

	Public Sub Clear()
		myScores.Clear()
	End Sub

	Public ReadOnly Property Count() As Integer
		Get
			Return myScores.Count
		End Get
	End Property

	Default Public ReadOnly Property Item(ByVal index As Integer) As CEntryData
		Get
			Return myScores(index)
		End Get
	End Property

	Public Function ScoreWorthAdding(ByVal score As Integer) As Boolean
		' While the list is not full, any score qualifies.
		If myScores.Count < myMaximumEntries Then Return True
		' Compares against the Score of the last entry whatever the primary sort is. For example,
		' with 10 of 10 entries and a last score of 500, a score of 500 gives False and 501 gives
		' True. With a maximum of 0, the result is False.
		Return myScores.Count > 0 AndAlso score > myScores(myScores.Count - 1).Score
	End Function

	Public Sub Read(ByVal reader As BinaryReader)
        ' The print order is read before the entries, so each Add below sorts by the loaded
        ' primary sort.
        Dim length As Integer = reader.ReadInt32()
        myPrintOrder = New List(Of ESort)
        For index = 0 To length - 1
            myPrintOrder.Add(CType(reader.ReadByte(), CHighScores.ESort))
        Next index
        ' Replaces the current scores rather than merging with them; entries beyond the limit are
        ' culled on the way in.
        Clear()
        length = reader.ReadInt32()
        For index = 0 To length - 1
            Me.Add(New CEntryData(reader))
        Next index
    End Sub

    Public Sub Write(ByVal writer As BinaryWriter)
        writer.Write(myPrintOrder.Count)
        For index = 0 To myPrintOrder.Count - 1
            ' Each sort is stored as its Byte value, since ESort is declared As Byte.
            writer.Write(CType(myPrintOrder(index), Byte))
        Next index
        writer.Write(myScores.Count)
        For index = 0 To myScores.Count - 1
            myScores(index).Write(writer)
        Next index
    End Sub

	Public Sub Read(ByVal stream As PacketBuffer)
		' The whole high-score blob travels as a single byte array inside the packet.
		Dim bytes() As Byte = stream.ReadByteArray()
		Dim ms As New MemoryStream(bytes)
		Dim br As New BinaryReader(ms)
		Read(br)
	End Sub

	Public Sub Write(ByVal stream As PacketBuffer)
		Dim ms As New MemoryStream
		Dim bw As New BinaryWriter(ms)
		Write(bw)
		' ToArray copies all the bytes written, whatever the stream's current position.
		stream.WriteByteArray(ms.ToArray())
	End Sub

    Public Function ToHTML(ByVal title As String, ByVal shareThis As Boolean, ByVal wonColumn As Boolean) As String
        Dim result As String = "<div id=" & Chr(34) & title & Chr(34) & ">"
        If shareThis Then
            result &= ""
        End If
        ' The time stamp is the moment the HTML is built, not when the scores were set.
        result &= "Recorded on " & Date.Now.ToString() & "<br>"
        For index = 0 To myPrintOrder.Count - 1
            result &= HTMLTable(myPrintOrder(index), wonColumn)
            ' Puts a break only between tables, not after the last one.
            If index < myPrintOrder.Count - 1 Then
                result &= "<br>"
            End If
        Next index
        Return result
    End Function

	Private Function HTMLTable(ByVal sort As ESort, ByVal wonColumn As Boolean) As String
		Return HTMLTable(myScores, sort, wonColumn)
	End Function

	Friend Shared Function HTMLTable(ByVal entries As List(Of CEntryData), ByVal sort As ESort, ByVal wonColumn As Boolean) As String
		Dim result As String = "<table><tr><th>#</th><th>Name</th>"
                              ' Sorting a copy leaves myScores in its primary order. Ranks are
                              ' numbered from 1 in the display order, and an unknown sort adds no
                              ' column and leaves the copy unsorted.
                              Dim sortedEntries As New List(Of CEntryData)(entries)
		Select Case sort
			Case ESort.score
				result &= "<th>Score</th>"
				sortedEntries.Sort(New CEntryData.ScoreComparer)
			Case ESort.achievementPoints
				result &= "<th>Achievement Points</th>"
				sortedEntries.Sort(New CEntryData.AchievementComparer)
			Case ESort.scorePerSecond
				result &= "<th>Score Per Second</th>"
				sortedEntries.Sort(New CEntryData.ScorePerSecondComparer)
		End Select
		result &= "<th>Boss defeated</th>"
		If wonColumn Then result &= "<th>Won</th>"
		result &= "<th>Reason For Death</th></tr>"
		For index = 0 To sortedEntries.Count - 1
			result &= sortedEntries(index).HTMLTableRow(index + 1, wonColumn)
		Next index
		result &= "</table>"
		Return result
	End Function

	Public Function FullHTML(ByVal title As String, ByVal wonColumn As Boolean) As String
		Return "<!DOCTYPE html PUBLIC " & Chr(34) & "-//W3C//DTD XHTML 1.0 Strict//EN" & Chr(34) & " " & Chr(34) & "http://www.w3.org/TR/xhtml1/DTD/xhtml1 - strict.dtd" & Chr(34) & ">" & _
					"<html><head><title>" & title & "</title></head><body>" & _
					ToHTML(title, True, wonColumn) & _
					"</body></html>"
	End Function

	''' <summary>
	''' These byte values are the stored form, so reordering or renumbering them changes the meaning
	''' of saved data.
	''' </summary>
	Public Enum ESort As Byte
        score = 0
        scorePerSecond
        achievementPoints
    End Enum
End Class
End Namespace
