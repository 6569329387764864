Imports System.Net

Namespace Coniclysm.HighScores
''' <summary>
''' <para>The base of a high-score entry: the player's name and the time the entry was received.</para>
''' <para>CEntryData is the only kind of entry, so the HTML is built from its statistics.</para>
''' </summary>
Friend MustInherit Class CEntry
#Region "Members"
    Protected myName As String = ""
    ''' <summary>
    ''' Set by CEntryData.Read(PacketBuffer) when the entry arrives from the server.
    ''' </summary>
    Protected myDateTimeReceived As Date
#End Region

    Public Property Name() As String
        Get
            Return myName
        End Get
        Set(ByVal value As String)
            myName = value
        End Set
    End Property

    ''' <summary>
    ''' The name as HTML text. A browser reads it back as the name itself, so "#" and this name link
    ''' to the div that CEntryData.FullHTML gives the name as id.
    ''' </summary>
    Public ReadOnly Property FullHTMLName() As String
        Get
            Return WebUtility.HtmlEncode(myName)
        End Get
    End Property

    ''' <summary>
    ''' The entry's cells, in the columns of CHighScores.HTMLTable after the rank: name, score,
    ''' boss, won (only when wonColumn is True) and reason for death. The entry does not know the
    ''' table's sort, so its third cell is always the score.
    ''' </summary>
    Public Function HTML(ByVal wonColumn As Boolean) As String
        Dim entry As CEntryData = DirectCast(Me, CEntryData)
        Dim result As String = "<td>" & FullHTMLName & "</td><td>" & entry.Score & "</td><td>" & entry.BossName & "</td>"
        If wonColumn Then result &= "<td>" & entry.Won & "</td>"
        result &= "<td>" & entry.ReasonForDeath & "</td>"
        Return result
    End Function

    ''' <summary>
    ''' One row of CHighScores.HTMLTable: the 1-based rank, then the cells of HTML.
    ''' </summary>
    Public Function HTMLTableRow(ByVal rank As Integer, ByVal wonColumn As Boolean) As String
        Return "<tr><td>" & rank & "</td>" & HTML(wonColumn) & "</tr>"
    End Function
End Class
End Namespace
