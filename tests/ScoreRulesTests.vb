Imports System.IO
Imports Coniclysm.HighScores
Imports Xunit

''' <summary>
''' The score record (CEntryData) that a game fills, its saved form, and the filters that achievements test it with.
''' </summary>
Public Class ScoreRulesTests

    ''' <summary>
    ''' Builds an entry with two gates, one shot, one shot-down entity of kind 0 and 400 ticks; the
    ''' tests expect this to give a score of 100 and a play time of 10 seconds.
    ''' </summary>
    Private Shared Function PlayedEntry() As CEntryData
        Dim entry As New CEntryData("Ann", "Boss", 40)
        entry.AddGatesBuilt()
        entry.AddGatesBuilt()
        entry.AddShotsFired()
        entry.AddEntitiesDestroyedByShooting(0)
        entry.AddTicks(400)
        Return entry
    End Function

    <Fact>
    Public Sub EntrySavedAndReadBackByTheBinarySerializerKeepsItsFields()
        Dim entry As CEntryData = PlayedEntry()
        Dim stream As New MemoryStream()
        entry.Write(New BinaryWriter(stream))
        ' Rewinds the stream so the reader starts at the first byte written, not at the end.
        stream.Position = 0
        Dim copy As New CEntryData(New BinaryReader(stream))
        Assert.Equal("Ann", copy.Name)
        Assert.Equal("Boss", copy.BossName)
        Assert.Equal(2, copy.GatesBuilt)
        Assert.Equal(1, copy.ShotsFired)
        Assert.Equal(100, copy.Score)
        ' Counter 0 holds the one hit recorded by AddEntitiesDestroyedByShooting(0).
        Assert.Equal(1, copy.entityCounters(0).GetHits())
        ' Compares the seconds to three decimal places, so rounding of the stored time does not
        ' fail the check.
        Assert.Equal(10.0, copy.PlayTime.TotalSeconds, 3)
    End Sub

    <Fact>
    Public Sub ACarriedShieldScoresByTheMultiplierEachTime()
        Dim entry As New CEntryData("Ann", "Boss", 40)
        ' With the multiplier raised by one, each of the two shield uses below is expected to add
        ' 100, for 200 in total.
        entry.AddMultiplier(1)
        entry.AddUseCarryingAsShield()
        entry.AddUseCarryingAsShield()
        Assert.Equal(200, entry.Score)
    End Sub

    <Fact>
    Public Sub StatisticsWrittenAsTextAndReadBackByTheTextSerializerKeepTheirFields()
        ' A size of 3, two hits, one miss and no evictions, so every field differs from the fresh
        ' copy's.
        Dim stats As New CacheStatistics(3)
        stats.RecordHit()
        stats.RecordHit()
        stats.RecordMiss()
        ' The options file's own declaration is a hidden string, so the text is written into a document made in memory.
        Dim config As New XmlConfig(XmlConfig.XmlSourceMode.Memory, "<CacheStatistics/>")
        Dim writer As New DataSerializer()
        ' Writes the statistics into the in-memory document; its text is what the text serializer
        ' reads back below.
        writer.Write(stats, config)
        ' The copy starts with size 0, so the 3 checked below can only come from the text.
        Dim copy As New CacheStatistics(0)
        ' The document's text is fed to the reader as ASCII bytes.
        Dim text As New MemoryStream(System.Text.Encoding.ASCII.GetBytes(config.ToString()))
        Call New TextStateSerializer().ReadState(copy, text)
        Assert.Equal(3, copy.GetSize())
        Assert.Equal(2, copy.GetHits())
        Assert.Equal(1, copy.GetMisses())
        Assert.Equal(0, copy.GetEvictions())
    End Sub

    <Fact>
    Public Sub CountersMatchExactlyAndBoundsMatchOnTheirSide()
        Dim entry As CEntryData = PlayedEntry()
        ' GatesBuilt needs the count exactly: the entry's 2 matches, and 1 fails even though the
        ' entry has more than one.
        Assert.True(New HighScoreCondition(HighScoreCondition.GlobalRequirementKind.GatesBuilt, 2).IsMatch(entry))
        Assert.False(New HighScoreCondition(HighScoreCondition.GlobalRequirementKind.GatesBuilt, 1).IsMatch(entry))
        ' ScoreAtLeast includes its bound, while ScoreBelow excludes it, so a score of exactly 100
        ' passes the first and fails the second.
        Assert.True(New HighScoreCondition(HighScoreCondition.GlobalRequirementKind.ScoreAtLeast, 100).IsMatch(entry))
        Assert.False(New HighScoreCondition(HighScoreCondition.GlobalRequirementKind.ScoreBelow, 100).IsMatch(entry))
        ' With 10 seconds played, a limit of at most 10 matches and a minimum of 11 does not.
        Assert.True(New HighScoreCondition(HighScoreCondition.GlobalRequirementKind.PlayTimeAtMost, 10).IsMatch(entry))
        Assert.False(New HighScoreCondition(HighScoreCondition.GlobalRequirementKind.PlayTimeAtLeast, 11).IsMatch(entry))
        ' Won and GameOver are flags: the entry has neither.
        Assert.False(New HighScoreCondition(HighScoreCondition.GlobalRequirementKind.GameOver, 1).IsMatch(entry))
        Assert.False(New HighScoreCondition(HighScoreCondition.GlobalRequirementKind.Won, 1).IsMatch(entry))
    End Sub

    <Fact>
    Public Sub EntityCountersAndCategoriesNeedEveryRule()
        Dim entry As CEntryData = PlayedEntry()
        ' Both conditions test entity kind 0 as Active: the one recorded hit meets a count of 1
        ' but not a count of 2.
        Dim shotOne As New EntityCounterCondition(EntityCounterCondition.ResourceRequirementKind.Active, 0, 1)
        Dim shotTwo As New EntityCounterCondition(EntityCounterCondition.ResourceRequirementKind.Active, 0, 2)
        Assert.True(shotOne.IsMatch(entry))
        Assert.False(shotTwo.IsMatch(entry))
        ' Idle for kind 0 fails on this entry, which recorded a hit but nothing else for that
        ' kind.
        Assert.False(New EntityCounterCondition(EntityCounterCondition.ResourceRequirementKind.Idle, 0, 1).IsMatch(entry))

        Dim gates As New HighScoreCondition(HighScoreCondition.GlobalRequirementKind.GatesBuilt, 2)
        ' A category matches only when all of its conditions match: b fails through shotTwo even
        ' though its gates rule holds.
        Assert.True(New HighScoreCategory("a", "a", 0, gates, shotOne).Matches(entry))
        Assert.False(New HighScoreCategory("b", "b", 0, gates, shotTwo).Matches(entry))
    End Sub

End Class
