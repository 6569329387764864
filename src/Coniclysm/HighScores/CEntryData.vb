Imports Microsoft.VisualBasic
#Region "Imports"
Imports System
Imports System.Collections.Generic
Imports System.Collections.ObjectModel
Imports System.IO
Imports Coniclysm
Imports Alneren
#End Region

Namespace Coniclysm.HighScores
''' <summary>
''' <para>An individual into the top 10 of High Scores.</para>
''' <para>Stores a name, the boss and game statistics such as gates destroyed.</para>
''' </summary>
<TypeId(Priority.Normal)> _
              Friend Class CEntryData
                              Inherits CEntry
#Region "Members"
                              ''' <summary>
                              ''' Sentinel meaning the player has not died. GameOver compares
                              ''' against this exact text, so setting any other reason ends the
                              ''' game.
                              ''' </summary>
                              Private Const myNoReasonForDeath As String = "Not applicable."
                              ''' <summary>
                              ''' Count of gates destroyed. Each increment in AddGatesDestroyed also
                              ''' adds a gate bonus to the score and raises the multiplier, so this
                              ''' count and the multiplier rise together.
                              ''' </summary>
                              Private myGatesDestroyed As Integer
                              ''' <summary>
                              ''' Ramming kills. This and the next four counters are the five terms
                              ''' that EntitiesDestroyed adds up. Each of their Add methods also
                              ''' records a hit in entityCounters.
                              ''' </summary>
                              Private myEntitiesDestroyedByRamming As Integer
                              Private myEntitiesDestroyedByShooting As Integer
                              Private myEntitiesDestroyedByDrainingEnergy As Integer
                              Private myEntitiesDestroyedByOvercharging As Integer
                              Private myEntitiesDestroyedByVortexes As Integer
                              ''' <summary>
                              ''' Running total of the amounts passed to AddEnergyGained. No bounds
                              ''' are checked, so a negative amount lowers it.
                              ''' </summary>
                              Private myEnergyGained As Integer
                              Private myEnergyLost As Integer
                              ''' <summary>
                              ''' Energy given and energy stolen are the only statistics that score
                              ''' by amount and not by count. Each adds amount / 1000 to the score
                              ''' with no multiplier.
                              ''' </summary>
                              Private myEnergyGiven As Integer
                              Private myEnergyStolen As Integer
                              ''' <summary>
                              ''' Pickup and drop-off counts. They feed achievements and the best-of
                              ''' merge but never change the score.
                              ''' </summary>
                              Private myEntitiesPickedUp As Integer
                              Private myEntitiesDroppedOff As Integer
                              Private myEntitiesDisabled As Integer
                              ''' <summary>
                              ''' Total game ticks. PlayTime and ScorePerSecond divide it by
                              ''' myTicksPerSecond to get whole seconds.
                              ''' </summary>
                              Private myTicks As Integer
                              ''' <summary>
                              ''' Plain shots are counted only. Super shots in the next field score
                              ''' 25 times the multiplier each.
                              ''' </summary>
                              Private myShotsFired As Integer
                              Private mySuperShotsFired As Integer
                              Private myEntitiesEnslaved As Integer
                              ''' <summary>
                              ''' Each use of carrying as a shield adds 50 times the current
                              ''' multiplier to the score, the same as disabling an entity.
                              ''' </summary>
                              Private myUseCarryingAsShield As Integer
                              ''' <summary>
                              ''' Unlike the other statistics, this one is overwritten by
                              ''' SetMaximumEnergy, so a later lower value replaces a higher one for
                              ''' this run. SaveBestTo still keeps the larger of the two runs.
                              ''' </summary>
                              Private myMaximumEnergy As Integer
                              Private myMinionsBuilt As Integer
                              Private myVortexesBuilt As Integer
                              Private myWormholesEntered As Integer
                              ''' <summary>
                              ''' Gates built are counted without score. SaveBestTo does not merge
                              ''' this field, so a personal-best record keeps its own value.
                              ''' </summary>
                              Private myGatesBuilt As Integer
                              ''' <summary>
                              ''' Empty until the three-argument constructor supplies a boss name.
                              ''' The parameterless constructor leaves it empty.
                              ''' </summary>
                              Private myBossName As String = ""
                              ''' <summary>
                              ''' Starts at the sentinel so that a new entry reports GameOver as
                              ''' False until a real reason is set or the game is won.
                              ''' </summary>
                              Private myReasonForDeath As String = myNoReasonForDeath
                              ' Score
                              Private myScore As Single
                              ''' <summary>
                              ''' Starts at 1 so the first scoring event counts at face value. Each
                              ''' destroyed gate raises it by 1.
                              ''' </summary>
                              Private myMultiplier As Single = 1
                              ''' <summary>
                              ''' Converts ticks into seconds in ScorePerSecond and PlayTime. It
                              ''' must stay above zero because both divide by it.
                              ''' </summary>
                              Private myTicksPerSecond As Integer = 40
                              ''' <summary>
                              ''' Besides what Read restores, AddDestroyedGod sets this and
                              ''' SaveBestTo ORs it into a best record. Nothing in this class clears
                              ''' it.
                              ''' </summary>
                              Private myWon As Boolean
                              ''' <summary>
                              ''' Every achievement earned by this entry, in the order earned.
                              ''' AchievementPoints sums over it, and HaveAchievement scans it to
                              ''' keep UpdateAchievements from adding a duplicate.
                              ''' </summary>
                              Private myAchievements As New List(Of LevelRef)
                              ''' <summary>
                              ''' Achievements earned since this list was last emptied. The same
                              ''' entries also stay in myAchievements.
                              ''' </summary>
                              Private myRecentlyReceivedAchievements As New List(Of LevelRef)

                              ''' <summary>
                              ''' Holds one counter per entry in AchievementData.Resources, indexed
                              ''' the same way. The entityBriefIndex passed to the destroy methods
                              ''' must be inside that range.
                              ''' </summary>
                              Public entityCounters() As CacheStatistics
#End Region

                              ''' <summary>
                              ''' Gives a blank entry with full-length counters, the default rate of
                              ''' 40 ticks per second, the sentinel death reason and a multiplier of
                              ''' 1.
                              ''' </summary>
                              Public Sub New()
                                             Initialize()
                              End Sub

                              ''' <summary>
                              ''' ticksPerSecond replaces the default of 40 and must be positive.
                              ''' </summary>
                              Public Sub New(ByVal playerName As String, ByVal bossName As String, ByVal ticksPerSecond As Integer)
                                             ' Initialize runs before the arguments are stored.
                                             ' Because it only builds the counters, the
                                             ' assignments below are not overwritten.
                                             Initialize()
                                             myName = playerName
                                             myBossName = bossName
                                             ' Nothing here checks the rate. A zero value would
                                             ' make PlayTime and ScorePerSecond divide by zero
                                             ' later, not at construction.
                                             myTicksPerSecond = ticksPerSecond
                              End Sub

                              ''' <summary>
                              ''' Field initializers and Initialize set the defaults first, and Read
                              ''' then overwrites whatever the serializer restores from the reader.
                              ''' </summary>
                              Public Sub New(ByVal reader As BinaryReader)
                                             Initialize()
                                             Read(reader)
                              End Sub

                              ''' <summary>
                              ''' The packet form goes through Read(PacketBuffer), so an entry built
                              ''' this way also gets its receive time stamped.
                              ''' </summary>
                              Public Sub New(ByVal stream As PacketBuffer)
                                             Initialize()
                                             Read(stream)
                              End Sub

#Region "IO"
                              ''' <summary>
                              ''' Runs in every constructor before any Read, so entityCounters
                              ''' exists at its full length. AchievementData.Initialize is called
                              ''' first because the array size comes from AchievementData.Resources.
                              ''' </summary>
                              Private Sub Initialize()
                                             ' AchievementData.Initialize is called on every
                                             ' construction, so it is invoked once per entry and
                                             ' not once per program run.
                                             AchievementData.Initialize()
                                             ' The upper bound is Length - 1, which gives exactly
                                             ' Length slots. If Resources were empty, the bound
                                             ' would be -1 and the array would have no elements.
                                             ReDim entityCounters(AchievementData.Resources.Length - 1)
                                             For index = 0 To entityCounters.Length - 1
                                                            ' Each counter receives its own slot index, so
                                                            ' counter n is matched with resource n.
                                                            entityCounters(index) = New CacheStatistics(index)
                                             Next index
                              End Sub

                              Public Sub Read(ByVal reader As BinaryReader)
                                             ' A fresh serializer is created for each call. Read
                                             ' and Write must use the same serializer type for a
                                             ' written entry to read back as the same fields.
                                             Dim rw As New BinaryStreamSerializer
                                             rw.Deserialize(Me, reader)
                              End Sub

                              ''' <summary>
                              ''' Reads one entry that Write(PacketBuffer) stored as a single byte
                              ''' array, so the packet stays aligned for whatever follows.
                              ''' </summary>
                              Public Sub Read(ByVal stream As PacketBuffer)
                                             ' The whole entry comes out of the packet as one
                                             ' length-framed array, so a serializer reading too
                                             ' little or too much cannot shift later packet
                                             ' fields.
                                             Dim bytes() As Byte = stream.ReadByteArray()
                                             Dim ms As New MemoryStream(bytes)
                                             ' The reader is bounded by the array, so
                                             ' deserialization cannot read past this entry's bytes
                                             ' into the rest of the packet.
                                             Dim br As New BinaryReader(ms)
                                             Read(br)
                                             ' Only packet reads stamp the receive time.
                                             ' Read(BinaryReader) leaves it unchanged.
                                             Me.myDateTimeReceived = Date.Now
                              End Sub

                              ''' <summary>
                              ''' Mirrors Read(BinaryReader). The field layout written here is the
                              ''' one both Read overloads expect.
                              ''' </summary>
                              Public Sub Write(ByVal writer As BinaryWriter)
                                             Dim rw As New BinaryStreamSerializer
                                             rw.Serialize(Me, writer)
                              End Sub

                              ''' <summary>
                              ''' Serializes into memory first so the entry goes out as one byte
                              ''' array that Read(PacketBuffer) consumes whole.
                              ''' </summary>
                              Public Sub Write(ByVal stream As PacketBuffer)
                                             Dim ms As New MemoryStream
                                             Dim bw As New BinaryWriter(ms)
                                             ' The entry is written in full to the memory stream
                                             ' before anything reaches the packet.
                                             Write(bw)
                                             ' ToArray returns the stream's whole contents,
                                             ' whatever its current position, so the array holds
                                             ' everything Write produced.
                                             stream.WriteByteArray(ms.ToArray())
                              End Sub
#End Region

#Region "Properties"
                              ''' <summary>
                              ''' The whole-number figure is what ScorePerSecond, ToString and
                              ''' ScoreComparer use. MemberwiseEquals and SaveBestTo work on the raw
                              ''' fractional score.
                              ''' </summary>
                              Public ReadOnly Property Score() As Integer
                                             Get
                                                            ' The running score is fractional and the reported
                                                            ' score is rounded down, so 1234.9 gives 1234.
                                                            Return CInt(Math.Floor(myScore))
                                             End Get
                              End Property

                              Public ReadOnly Property Won() As Boolean
                                             Get
                                                            Return myWon
                                             End Get
                              End Property

                              Public ReadOnly Property BossName() As String
                                             Get
                                                            Return myBossName
                                             End Get
                              End Property

                              ''' <summary>
                              ''' Changes only the factor applied to later scoring events; points
                              ''' already earned keep their value. A fractional or negative amount
                              ''' is accepted. For example, at 2 an AddMultiplier(0.5) makes the
                              ''' next shooting kill worth 100 × 2.5 = 250. Unlike the other
                              ''' mutators, it does not run UpdateAchievements.
                              ''' </summary>
                              Public Sub AddMultiplier(ByVal amount As Single)
                                             myMultiplier += amount
                              End Sub

                              Public ReadOnly Property Multiplier() As Single
                                             Get
                                                            Return myMultiplier
                                             End Get
                              End Property

                              ''' <summary>
                              ''' Gate scoring grows with each gate. Without any AddMultiplier
                              ''' calls, after n gates the gate bonuses total 1000 × n(n+1)/2, so
                              ''' three gates give 1000 + 2000 + 3000 = 6000.
                              ''' </summary>
                              Public Sub AddGatesDestroyed()
                                             myGatesDestroyed += 1
                                             ' The gate is scored with the multiplier as it stood
                                             ' before this gate. Starting from 1, the first gate
                                             ' adds 1000, the second 2000 and the third 3000.
                                             ' Swapping this line with the next would change every
                                             ' gate's value.
                                             myScore += 1000 * myMultiplier
                                             ' Raising the multiplier also boosts every later kill
                                             ' and bonus. After two gates, a ramming kill is worth
                                             ' 200 × 3 = 600.
                                             myMultiplier += 1
                                             ' Achievements are checked only after the count,
                                             ' score and multiplier are all updated, so a rule
                                             ' that tests any of them sees this gate.
                                             UpdateAchievements()
                              End Sub

                              Public ReadOnly Property GatesDestroyed() As Integer
                                             Get
                                                            Return myGatesDestroyed
                                             End Get
                              End Property

                              ''' <summary>
                              ''' entityBriefIndex picks the entityCounters slot for the kind of
                              ''' entity destroyed. It is applied before scoring, so a bad index
                              ''' throws before the score changes.
                              ''' </summary>
                              Public Sub AddEntitiesDestroyedByRamming(ByVal entityBriefIndex As Integer)
                                             myEntitiesDestroyedByRamming += 1
                                             ' Throws if entityBriefIndex is outside
                                             ' entityCounters.
                                             entityCounters(entityBriefIndex).RecordHit()
                                             ' Each of these is multiplied by the current
                                             ' multiplier. Ramming and draining score 200,
                                             ' shooting and enslaving 100, and overcharging 300.
                                             ' Vortex kills and disabling score 50, while super
                                             ' shots, minions built and vortexes built score 25.
                                             myScore += 200 * myMultiplier
                                             ' Checked after both the counter and the score have
                                             ' changed.
                                             UpdateAchievements()
                              End Sub

                              ''' <summary>
                              ''' Builds no score and touches no entity counter. It only counts and
                              ''' rechecks achievements.
                              ''' </summary>
                              Public Sub AddGatesBuilt()
                                             myGatesBuilt += 1
                                             UpdateAchievements()
                              End Sub

                              Public ReadOnly Property GatesBuilt() As Integer
                                             Get
                                                            Return myGatesBuilt
                                             End Get
                              End Property

                              ''' <summary>
                              ''' Read-only views like this one are what EntitiesDestroyed and the
                              ''' achievement rules can read. The counters are changed only through
                              ''' the Add methods.
                              ''' </summary>
                              Public ReadOnly Property EntitiesDestroyedByRamming() As Integer
                                             Get
                                                            Return myEntitiesDestroyedByRamming
                                             End Get
                              End Property

                              ''' <summary>
                              ''' At the starting multiplier of 1 a shot kill gives 100. After one
                              ''' gate (multiplier 2) it gives 200.
                              ''' </summary>
                              Public Sub AddEntitiesDestroyedByShooting(ByVal entityBriefIndex As Integer)
                                             myEntitiesDestroyedByShooting += 1
                                             entityCounters(entityBriefIndex).RecordHit()
                                             myScore += 100 * myMultiplier
                                             UpdateAchievements()
                              End Sub

                              Public ReadOnly Property EntitiesDestroyedByShooting() As Integer
                                             Get
                                                            Return myEntitiesDestroyedByShooting
                                             End Get
                              End Property

                              ''' <summary>
                              ''' Scores the same 200 per multiplier as ramming.
                              ''' </summary>
                              Public Sub AddEntitiesDestroyedByDrainingEnergy(ByVal entityBriefIndex As Integer)
                                             myEntitiesDestroyedByDrainingEnergy += 1
                                             entityCounters(entityBriefIndex).RecordHit()
                                             myScore += 200 * myMultiplier
                                             UpdateAchievements()
                              End Sub

                              Public ReadOnly Property EntitiesDestroyedByDrainingEnergy() As Integer
                                             Get
                                                            Return myEntitiesDestroyedByDrainingEnergy
                                             End Get
                              End Property

                              ''' <summary>
                              ''' Overcharging is the highest per-kill value. At multiplier 3, one
                              ''' kill adds 900.
                              ''' </summary>
                              Public Sub AddEntitiesDestroyedByOvercharging(ByVal entityBriefIndex As Integer)
                                             myEntitiesDestroyedByOvercharging += 1
                                             entityCounters(entityBriefIndex).RecordHit()
                                             myScore += 300 * myMultiplier
                                             UpdateAchievements()
                              End Sub

                              Public ReadOnly Property EntitiesDestroyedByOvercharging() As Integer
                                             Get
                                                            Return myEntitiesDestroyedByOvercharging
                                             End Get
                              End Property

                              ''' <summary>
                              ''' At multiplier 1 a vortex kill adds 50, a quarter of a ramming
                              ''' kill.
                              ''' </summary>
                              Public Sub AddEntitiesDestroyedByVortexes(ByVal entityBriefIndex As Integer)
                                             myEntitiesDestroyedByVortexes += 1
                                             entityCounters(entityBriefIndex).RecordHit()
                                             myScore += 50 * myMultiplier
                                             UpdateAchievements()
                              End Sub

                              Public ReadOnly Property EntitiesDestroyedByVortexes() As Integer
                                             Get
                                                            Return myEntitiesDestroyedByVortexes
                                             End Get
                              End Property

                              ''' <summary>
                              ''' Only the counter changes. Gaining energy does not affect the
                              ''' score.
                              ''' </summary>
                              Public Sub AddEnergyGained(ByVal amount As Integer)
                                             myEnergyGained += amount
                                             UpdateAchievements()
                              End Sub

                              Public ReadOnly Property EnergyGained() As Integer
                                             Get
                                                            Return myEnergyGained
                                             End Get
                              End Property

                              ''' <summary>
                              ''' Losing energy is recorded for statistics and achievements and has
                              ''' no score penalty.
                              ''' </summary>
                              Public Sub AddEnergyLost(ByVal amount As Integer)
                                             myEnergyLost += amount
                                             UpdateAchievements()
                              End Sub

                              Public ReadOnly Property EnergyLost() As Integer
                                             Get
                                                            Return myEnergyLost
                                             End Get
                              End Property

                              ''' <summary>
                              ''' The division is done in Single, so 1500 energy adds 1.5. Because
                              ''' Score rounds down, several small gifts may only show once their
                              ''' fractions pass a whole number. Note that this is not scaled by the
                              ''' multiplier.
                              ''' </summary>
                              Public Sub AddEnergyGiven(ByVal amount As Integer)
                                             myEnergyGiven += amount
                                             myScore += amount / 1000.0F
                                             UpdateAchievements()
                              End Sub

                              Public ReadOnly Property EnergyGiven() As Integer
                                             Get
                                                            Return myEnergyGiven
                                             End Get
                              End Property

                              ''' <summary>
                              ''' Scores exactly like AddEnergyGiven: 2500 stolen adds 2.5 to the
                              ''' raw score.
                              ''' </summary>
                              Public Sub AddEnergyStolen(ByVal amount As Integer)
                                             myEnergyStolen += amount
                                             myScore += amount / 1000.0F
                                             UpdateAchievements()
                              End Sub

                              Public ReadOnly Property EnergyStolen() As Integer
                                             Get
                                                            Return myEnergyStolen
                                             End Get
                              End Property

                              ''' <summary>
                              ''' Counted only, with no score.
                              ''' </summary>
                              Public Sub AddEntitiesPickedUp()
                                             myEntitiesPickedUp += 1
                                             UpdateAchievements()
                              End Sub

                              Public ReadOnly Property EntitiesPickedUp() As Integer
                                             Get
                                                            Return myEntitiesPickedUp
                                             End Get
                              End Property

                              Public Sub AddEntitiesDroppedOff()
                                             myEntitiesDroppedOff += 1
                                             UpdateAchievements()
                              End Sub

                              Public ReadOnly Property EntitiesDroppedOff() As Integer
                                             Get
                                                            Return myEntitiesDroppedOff
                                             End Get
                              End Property

                              ''' <summary>
                              ''' Scores like a shooting kill, but takes no entityBriefIndex, so no
                              ''' entity counter is touched and EntitiesDestroyed is unchanged.
                              ''' </summary>
                              Public Sub AddEntitiesEnslaved()
                                             myEntitiesEnslaved += 1
                                             myScore += 100 * myMultiplier
                                             UpdateAchievements()
                              End Sub

                              Public ReadOnly Property EntitiesEnslaved() As Integer
                                             Get
                                                            Return myEntitiesEnslaved
                                             End Get
                              End Property

                              ''' <summary>
                              ''' Like enslaving, this leaves entityCounters and EntitiesDestroyed
                              ''' alone, and it is worth half as much per multiplier.
                              ''' </summary>
                              Public Sub AddEntitiesDisabled()
                                             myEntitiesDisabled += 1
                                             myScore += 50 * myMultiplier
                                             UpdateAchievements()
                              End Sub

                              Public ReadOnly Property EntitiesDisabled() As Integer
                                             Get
                                                            Return myEntitiesDisabled
                                             End Get
                              End Property

                              ''' <summary>
                              ''' The amount is added as given, so the caller decides how many ticks
                              ''' each call represents. Achievements are rechecked on every call,
                              ''' including ones that only advance time.
                              ''' </summary>
                              Public Sub AddTicks(ByVal amount As Integer)
                                             myTicks += amount
                                             UpdateAchievements()
                              End Sub

                              Public ReadOnly Property Ticks() As Integer
                                             Get
                                                            Return myTicks
                                             End Get
                              End Property

                              ''' <summary>
                              ''' A plain shot changes no score, only the count that achievement
                              ''' rules may test.
                              ''' </summary>
                              Public Sub AddShotsFired()
                                             myShotsFired += 1
                                             UpdateAchievements()
                              End Sub

                              Public ReadOnly Property ShotsFired() As Integer
                                             Get
                                                            Return myShotsFired
                                             End Get
                              End Property

                              ''' <summary>
                              ''' Each super shot adds 25 × multiplier, whether or not it hits
                              ''' anything.
                              ''' </summary>
                              Public Sub AddSuperShotsFired()
                                             mySuperShotsFired += 1
                                             myScore += 25 * myMultiplier
                                             UpdateAchievements()
                              End Sub

                              Public ReadOnly Property SuperShotsFired() As Integer
                                             Get
                                                            Return mySuperShotsFired
                                             End Get
                              End Property

                              ''' <summary>
                              ''' The shield bonus uses the multiplier at the time of use.
                              ''' </summary>
                              Public Sub AddUseCarryingAsShield()
                                             myUseCarryingAsShield += 1
                                             myScore += 50 * myMultiplier
                                             UpdateAchievements()
                              End Sub

                              Public ReadOnly Property UseCarryingAsShield() As Integer
                                             Get
                                                            Return myUseCarryingAsShield
                                             End Get
                              End Property

                              ''' <summary>
                              ''' Assigns and does not add, so passing a smaller value lowers the
                              ''' recorded maximum for this run.
                              ''' </summary>
                              Public Sub SetMaximumEnergy(ByVal value As Integer)
                                             myMaximumEnergy = value
                                             UpdateAchievements()
                              End Sub

                              Public ReadOnly Property MaximumEnergy() As Integer
                                             Get
                                                            Return myMaximumEnergy
                                             End Get
                              End Property

                              ''' <summary>
                              ''' Minions and vortexes built each add 25 × multiplier.
                              ''' </summary>
                              Public Sub AddMinionsBuilt()
                                             myMinionsBuilt += 1
                                             myScore += 25 * myMultiplier
                                             UpdateAchievements()
                              End Sub

                              Public ReadOnly Property MinionsBuilt() As Integer
                                             Get
                                                            Return myMinionsBuilt
                                             End Get
                              End Property

                              Public Sub AddVortexesBuilt()
                                             myVortexesBuilt += 1
                                             myScore += 25 * myMultiplier
                                             UpdateAchievements()
                              End Sub

                              Public ReadOnly Property VortexesBuilt() As Integer
                                             Get
                                                            Return myVortexesBuilt
                                             End Get
                              End Property

                              ''' <summary>
                              ''' Counts nothing and leaves the multiplier alone. Points earned
                              ''' after this call are added at normal value on top of the multiplied
                              ''' total, and are not themselves multiplied by 100.
                              ''' </summary>
                              Public Sub AddDestroyedGod()
                                             ' Setting Won also makes GameOver true.
                                             myWon = True
                                             ' Multiplies the whole score so far, so 5000 becomes
                                             ' 500000. Each further call multiplies again.
                                             myScore *= 100
                                             ' Achievements are checked after both Won and the
                                             ' multiplied score are set, so rules on either see
                                             ' the victory.
                                             UpdateAchievements()
                              End Sub

                              ''' <summary>
                              ''' Wormhole entries are counted only and carry no score.
                              ''' </summary>
                              Public Sub AddEnteredWormhole()
                                             myWormholesEntered += 1
                                             UpdateAchievements()
                              End Sub

                              Public ReadOnly Property WormholesEntered() As Integer
                                             Get
                                                            Return myWormholesEntered
                                             End Get
                              End Property

                              ''' <summary>
                              ''' The comparison is on text. Setting the reason back to the exact
                              ''' sentinel text makes this False again unless the game was won.
                              ''' </summary>
                              Public ReadOnly Property GameOver() As Boolean
                                             Get
                                                            ' True once the game is won, or once any reason for
                                                            ' death other than the sentinel has been set.
                                                            Return (myWon OrElse myReasonForDeath <> myNoReasonForDeath)
                                             End Get
                              End Property

                              ''' <summary>
                              ''' Any value, including Nothing or an empty string, differs from the
                              ''' sentinel under VB string comparison and so makes GameOver True.
                              ''' </summary>
                              Public Sub SetReasonForDeath(ByVal value As String)
                                             myReasonForDeath = value
                                             UpdateAchievements()
                              End Sub

                              Public ReadOnly Property ReasonForDeath() As String
                                             Get
                                                            Return myReasonForDeath
                                             End Get
                              End Property

                              ' Derived Scores
                              Public ReadOnly Property EntitiesDestroyed() As Integer
                                             Get
                                                            ' Sums the five kill counters. Enslaved and disabled
                                                            ' entities are not counted.
                                                            Return (EntitiesDestroyedByDrainingEnergy + EntitiesDestroyedByRamming + EntitiesDestroyedByShooting + EntitiesDestroyedByOvercharging + EntitiesDestroyedByVortexes)
                                             End Get
                              End Property

                              ''' <summary>
                              ''' The zero-tick guard keeps a brand-new entry at 0. Once any ticks
                              ''' are recorded, the Math.Max floor takes over.
                              ''' </summary>
                              Public ReadOnly Property ScorePerSecond() As Integer
                                             Get
                                                            If Ticks = 0 Then
                                                                          Return 0
                                                            Else
                                                                          ' Seconds are rounded down and never less than 1, so
                                                                          ' runs shorter than a second divide by 1. For
                                                                          ' example, a score of 12000 after 1200 ticks at 40
                                                                          ' per second is 30 seconds, giving 400 per second.
                                                                          Return Score \ Math.Max(myTicks \ myTicksPerSecond, 1)
                                                            End If
                                             End Get
                              End Property

                              ''' <summary>
                              ''' Uses integer division, so any part of a second is truncated. With
                              ''' the default rate, 39 ticks gives zero seconds.
                              ''' </summary>
                              Public ReadOnly Property PlayTime() As TimeSpan
                                             Get
                                                            ' Fractional seconds are dropped, so 5000 ticks at
                                                            ' 40 per second is 125 seconds.
                                                            Return New TimeSpan(0, 0, myTicks \ myTicksPerSecond)
                                             End Get
                              End Property

                              ' Achievements
                              Public ReadOnly Property Achievements() As ReadOnlyCollection(Of LevelRef)
                                             Get
                                                            ' Callers get a read-only view. Achievements are
                                                            ' only added through UpdateAchievements.
                                                            Return myAchievements.AsReadOnly
                                             End Get
                              End Property

                              ''' <summary>
                              ''' Recomputed on every read by walking the whole list, so an entry
                              ''' with no achievements scores 0. SaveBestTo and AchievementComparer
                              ''' call this repeatedly.
                              ''' </summary>
                              Public ReadOnly Property AchievementPoints() As Integer
                                             Get
                                                            Dim result As Integer = 0
                                                            For index = 0 To myAchievements.Count - 1
                                                                          ' Each achievement is worth its level's threshold in
                                                                          ' points.
                                                                          result += myAchievements(index).GetLevel().GetThreshold()
                                                            Next index
                                                            ' The total depends only on which levels are held,
                                                            ' not on the order they were earned.
                                                            Return result
                                             End Get
                              End Property

                              ''' <summary>
                              ''' Since the same LevelRef objects sit in myAchievements, clearing
                              ''' this list does not remove an earned achievement or change
                              ''' AchievementPoints.
                              ''' </summary>
                              Public ReadOnly Property RecentAchievements() As List(Of LevelRef)
                                             Get
                                                            ' Returns the list itself, not a copy or a view.
                                                            ' Changes the caller makes, such as clearing it, act
                                                            ' on this entry.
                                                            Return myRecentlyReceivedAchievements
                                             End Get
                              End Property

                              ''' <summary>
                              ''' Runs after every statistic change, so each check sees the updated
                              ''' values. An achievement is added at most once per entry, whatever
                              ''' its Matches result becomes later.
                              ''' </summary>
                              Private Sub UpdateAchievements()
                                             ' Categories are checked in
                                             ' AchievementData.Achievements order. One earned
                                             ' earlier in this pass is already in myAchievements,
                                             ' so HaveAchievement sees it if a later entry in the
                                             ' array repeats it.
                                             For index = 0 To AchievementData.Achievements.Length - 1
                                                            ' HaveAchievement comes first, so Matches is not
                                                            ' evaluated for achievements already held.
                                                            If Not HaveAchievement(AchievementData.Achievements(index)) AndAlso AchievementData.Achievements(index).Matches(Me) Then
                                                                          AddAchievement(AchievementData.Achievements(index))
                                                            End If
                                             Next index
                              End Sub

                              ''' <summary>
                              ''' Private, and reached only from UpdateAchievements after the
                              ''' duplicate check, so neither list gets the same category twice
                              ''' through this path.
                              ''' </summary>
                              Private Sub AddAchievement(ByVal achievement As HighScoreCategory)
                                             ' One LevelRef goes into both lists, so both lists
                                             ' refer to the same object.
                                             Dim aped As New LevelRef(achievement)
                                             myAchievements.Add(aped)
                                             ' Appending here is what lets a caller find out which
                                             ' achievements are new since it last cleared
                                             ' RecentAchievements.
                                             myRecentlyReceivedAchievements.Add(aped)
                              End Sub

                              ''' <summary>
                              ''' A linear scan over earned achievements that returns False for an
                              ''' empty list. It is public, so callers can ask about a single
                              ''' category without walking Achievements themselves.
                              ''' </summary>
                              Public Function HaveAchievement(ByVal achievement As HighScoreCategory) As Boolean
                                             For index = 0 To myAchievements.Count - 1
                                                            ' Compares by reference. GetLevel must return the
                                                            ' very instance held in AchievementData.Achievements
                                                            ' for an earned achievement to be recognised.
                                                            If myAchievements(index).GetLevel() Is achievement Then
                                                                          Return True
                                                            End If
                                             Next index
                                             Return False
                              End Function
#End Region

#Region "Interface"
                              ''' <summary>
                              ''' Merges this run into a record of personal bests. Each statistic
                              ''' takes the larger value independently, so best can combine figures
                              ''' from different runs. Fields not listed here keep best's values.
                              ''' </summary>
                              Public Sub SaveBestTo(ByVal best As CEntryData)
                                             ' Each Math.Max below is independent of the others,
                                             ' so best can keep figures from different runs side
                                             ' by side.
                                             best.myEnergyGained = Math.Max(Me.myEnergyGained, best.myEnergyGained)
                                             best.myEnergyGiven = Math.Max(Me.myEnergyGiven, best.myEnergyGiven)
                                             best.myEnergyLost = Math.Max(Me.myEnergyLost, best.myEnergyLost)
                                             best.myEnergyStolen = Math.Max(Me.myEnergyStolen, best.myEnergyStolen)
                                             best.myEntitiesDestroyedByDrainingEnergy = Math.Max(Me.myEntitiesDestroyedByDrainingEnergy, best.myEntitiesDestroyedByDrainingEnergy)
                                             best.myEntitiesDestroyedByOvercharging = Math.Max(Me.myEntitiesDestroyedByOvercharging, best.myEntitiesDestroyedByOvercharging)
                                             best.myEntitiesDestroyedByRamming = Math.Max(Me.myEntitiesDestroyedByRamming, best.myEntitiesDestroyedByRamming)
                                             best.myEntitiesDestroyedByShooting = Math.Max(Me.myEntitiesDestroyedByShooting, best.myEntitiesDestroyedByShooting)
                                             best.myEntitiesDestroyedByVortexes = Math.Max(Me.myEntitiesDestroyedByVortexes, best.myEntitiesDestroyedByVortexes)
                                             best.myEntitiesDisabled = Math.Max(Me.myEntitiesDisabled, best.myEntitiesDisabled)
                                             best.myEntitiesDroppedOff = Math.Max(Me.myEntitiesDroppedOff, best.myEntitiesDroppedOff)
                                             best.myEntitiesEnslaved = Math.Max(Me.myEntitiesEnslaved, best.myEntitiesEnslaved)
                                             best.myEntitiesPickedUp = Math.Max(Me.myEntitiesPickedUp, best.myEntitiesPickedUp)
                                             ' Gates destroyed keeps the larger count even when
                                             ' that run had a lower score.
                                             best.myGatesDestroyed = Math.Max(Me.myGatesDestroyed, best.myGatesDestroyed)
                                             best.myShotsFired = Math.Max(Me.myShotsFired, best.myShotsFired)
                                             best.mySuperShotsFired = Math.Max(Me.mySuperShotsFired, best.mySuperShotsFired)
                                             ' Ticks and score are merged apart, so the best
                                             ' record's ScorePerSecond is not either run's rate. A
                                             ' 12000-point run of 1200 ticks (400/s) merged with a
                                             ' 6000-point run of 4800 ticks (50/s) gives 12000
                                             ' over 120 seconds, which is 100.
                                             best.myTicks = Math.Max(Me.myTicks, best.myTicks)
                                             best.myUseCarryingAsShield = Math.Max(Me.myUseCarryingAsShield, best.myUseCarryingAsShield)
                                             ' Won stays true once any run has won.
                                             best.myWon = (Me.myWon OrElse best.myWon)
                                             best.myWormholesEntered = Math.Max(Me.myWormholesEntered, best.myWormholesEntered)
                                             best.myMinionsBuilt = Math.Max(Me.myMinionsBuilt, best.myMinionsBuilt)
                                             ' The larger peak energy wins, even though
                                             ' SetMaximumEnergy can lower it within a run.
                                             best.myMaximumEnergy = Math.Max(Me.myMaximumEnergy, best.myMaximumEnergy)
                                             best.myVortexesBuilt = Math.Max(Me.myVortexesBuilt, best.myVortexesBuilt)
                                             ' The raw fractional scores are compared, so a run
                                             ' with 1234.9 beats one with 1234.2 even though both
                                             ' show 1234.
                                             best.myScore = Math.Max(Me.myScore, best.myScore)
                                             ' The highest multiplier reached is kept, whether or
                                             ' not it came from the run with the highest score.
                                             best.myMultiplier = Math.Max(Me.myMultiplier, best.myMultiplier)
                                             ' Achievements are not merged. The whole set is
                                             ' replaced only when this run has strictly more
                                             ' points, so a tie keeps best's set.
                                             ' RecentAchievements is left alone.
                                             If Me.AchievementPoints > best.AchievementPoints Then
                                                            ' The list is cleared in place, not replaced, so any
                                                            ' read-only view that best.Achievements handed out
                                                            ' earlier will show the new set.
                                                            best.myAchievements.Clear()
                                                            ' The LevelRef objects are added themselves, not
                                                            ' copies, so this entry and best then share them.
                                                            best.myAchievements.AddRange(Me.myAchievements)
                                             End If
                              End Sub

                              ''' <summary>
                              ''' Equality here is a private test, not an override of Equals.
                              ''' Passing Nothing throws when entry.Name is read.
                              ''' </summary>
                              Friend Function MemberwiseEquals(ByVal entry As CEntryData) As Boolean
                                             ' Compares only name, raw score, ticks and won. Two
                                             ' entries that differ in any other statistic still
                                             ' count as equal.
                                             Return (myName = entry.Name AndAlso myScore = entry.myScore AndAlso myTicks = entry.myTicks AndAlso myWon = entry.myWon)
                              End Function

                              ''' <summary>
                              ''' The output is a single div whose id attribute is the player's name
                              ''' in double quotes made from Chr(34). The inner markup comes from
                              ''' HTML(True).
                              ''' </summary>
                              Public Function FullHTML() As String
                                             Dim result As String = "<div id=" & Chr(34) & myName & Chr(34) & ">"
                                             result &= HTML(True)
                                             result &= "</div>"
                                             Return result
                              End Function

                              Private Function WrapLinkToEntry(ByVal toWrap As String) As String
                                             ' Builds an anchor whose href is a fragment, "#"
                                             ' followed by FullHTMLName, so a link points at
                                             ' another element on the same page.
                                             Return "<a href=" & Chr(34) & "#" & Me.FullHTMLName & Chr(34) & ">" & toWrap & "</a>"
                              End Function
#End Region

                              ''' <summary>
                              ''' Built from PlayTime, so the same truncation to whole seconds
                              ''' applies.
                              ''' </summary>
                              Friend ReadOnly Property PlayTimeAsString() As String
                                             Get
                                                            ' Hours, Minutes and Seconds are TimeSpan's
                                                            ' components and not totals, so 3725 seconds splits
                                                            ' into 1, 2 and 5 and not into fractional hours.
                                                            Dim span As TimeSpan = Me.PlayTime
                                                            ' For example, 3725 seconds reads "1 hours, 2
                                                            ' minutes and 5 seconds."
                                                            Return span.Hours & " hours, " & span.Minutes & " minutes and " & span.Seconds & " seconds."
                                             End Get
                              End Property

                              ''' <summary>
                              ''' The summary that the Results page draws for this game and for the
                              ''' personal best, one figure a line: name, score, score per second,
                              ''' achievement points and play time.
                              ''' </summary>
                              Public Overrides Function ToString() As String
                                             ' Lines are separated with vbLf only. Score,
                                             ' ScorePerSecond and AchievementPoints are each
                                             ' computed fresh when the string is built.
                                             Return myName & vbLf & "Score: " & Score & vbLf & "Score Per Second: " & ScorePerSecond & vbLf & "Achievement Points: " & AchievementPoints & vbLf & PlayTimeAsString
                              End Function

#Region "Comparers"
                              ''' <summary>
                              ''' Sorting with this comparer lists entries from highest to lowest
                              ''' whole score per second, a different order from ScoreComparer
                              ''' because play time is part of it.
                              ''' </summary>
                              Public NotInheritable Class ScorePerSecondComparer
                                             Implements IComparer(Of CEntryData)

                                             Private Function IComparer_Compare(ByVal x As CEntryData, ByVal y As CEntryData) As Integer Implements IComparer(Of CEntryData).Compare
                                                            ' Compares the integer results, so two runs of 400.2
                                                            ' and 400.9 per second truncate to the same 400 and
                                                            ' fall through to name order.
                                                            If x.ScorePerSecond = y.ScorePerSecond Then
                                                                          ' Equal values fall back to ascending name order, so
                                                                          ' the table order does not depend on insertion
                                                                          ' order.
                                                                          Return x.Name.CompareTo(y.Name)
                                                            Else
                                                                          ' Arguments are reversed for a descending sort,
                                                                          ' putting the higher score per second first.
                                                                          Return y.ScorePerSecond.CompareTo(x.ScorePerSecond)
                                                            End If
                                             End Function
                              End Class

                              ''' <summary>
                              ''' Orders by the whole-number Score, highest first.
                              ''' </summary>
                              Public NotInheritable Class ScoreComparer
                                             Implements IComparer(Of CEntryData)

                                             Private Function IComparer_Compare(ByVal x As CEntryData, ByVal y As CEntryData) As Integer Implements IComparer(Of CEntryData).Compare
                                                            ' Uses the rounded-down Score, so entries that
                                                            ' differ only in fractional points tie and are
                                                            ' ordered by name.
                                                            If x.Score = y.Score Then
                                                                          Return x.Name.CompareTo(y.Name)
                                                            Else
                                                                          ' Reversed for a descending sort, putting the higher
                                                                          ' score first.
                                                                          Return y.Score.CompareTo(x.Score)
                                                            End If
                                             End Function
                              End Class

                              ''' <summary>
                              ''' Orders by total achievement points, highest first.
                              ''' </summary>
                              Public NotInheritable Class AchievementComparer
                                             Implements IComparer(Of CEntryData)

                                             Private Function IComparer_Compare(ByVal x As CEntryData, ByVal y As CEntryData) As Integer Implements IComparer(Of CEntryData).Compare
                                                            ' AchievementPoints is recomputed on both sides for
                                                            ' every comparison, so sorting a large table walks
                                                            ' each entry's achievement list many times.
                                                            If x.AchievementPoints = y.AchievementPoints Then
                                                                          ' Ties on points fall back to name order, as in the
                                                                          ' other two comparers.
                                                                          Return x.Name.CompareTo(y.Name)
                                                            Else
                                                                          ' Reversed for a descending sort, putting more
                                                                          ' points first.
                                                                          Return y.AchievementPoints.CompareTo(x.AchievementPoints)
                                                            End If
                                             End Function
                              End Class
#End Region

              End Class
End Namespace
