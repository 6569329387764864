' A high-score filter that matches an entry when one counter of the entity at _entityIndex in its
' entityCounters is at least the score threshold, with the counter picked by the kind given at
' construction.
Imports Coniclysm.HighScores

Partial Friend NotInheritable Class EntityCounterCondition : Inherits ScoreFilter

    Private _kind As ResourceRequirementKind
    Private _entityIndex As Int32

#Region "Methods"

    Public Sub New(kind As ResourceRequirementKind, entityIndex As Int32, score As Int32)
        MyBase.New()
        _kind = kind
        _entityIndex = entityIndex
        ' _score is inherited from ScoreFilter and compared inclusively in IsMatch.
        _score = score

    End Sub

    Public Overrides Function IsMatch(ecc As CEntryData) As Boolean
        Select Case _kind
            Case ResourceRequirementKind.Active
                Return ecc.entityCounters(_entityIndex).GetHits() >= _score
            Case ResourceRequirementKind.Idle
                Return ecc.entityCounters(_entityIndex).GetMisses() >= _score
            Case ResourceRequirementKind.Total
                Return ecc.entityCounters(_entityIndex).GetEvictions() >= _score
            ' Any kind value outside the three defined ones throws rather than returning False.
            Case Else
                Throw New Exception(StringResolver.Lookup(1016170232))
        End Select
    End Function

    Friend Function GetEntityIndex() As Int32
        Return _entityIndex
    End Function
#End Region ' /Methods

    ''' <summary>
    ''' Which counter of the entity's CacheStatistics a condition tests: Active the hits, Idle the
    ''' misses, Total the evictions.
    ''' </summary>
    Public Enum ResourceRequirementKind
        Active
        Idle
        Total
    End Enum
End Class
