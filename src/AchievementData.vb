''' <summary>
''' Holds the fixed catalogue in shared fields that stay Nothing until Initialize has run.
''' Achievement conditions refer to resources by their index in Resources.
''' </summary>
Friend Module AchievementData
    ''' <summary>
    ''' Each slot is an OptionItem built from two looked-up strings and a flag. Condition objects
    ''' below store a position in this array, not the item itself, so the position of each entry
    ''' must stay stable after Initialize runs.
    ''' </summary>
    Public Resources() As OptionItem

    ''' <summary>
    ''' This array is filled in one step from the list that Initialize builds, so its order matches
    ''' the order of the Add calls. Each element pairs two looked-up strings and a reward with an
    ''' array of ScoreFilter conditions.
    ''' </summary>
    Public Achievements() As HighScoreCategory

    ''' <summary>
    ''' Work runs in three steps: fill Resources, build the achievement list (resolving resource
    ''' positions through FindResourceIndex), then copy the list into Achievements. A second call
    ''' returns at once and does no work, so a caller that needs Achievements must check that it is
    ''' not Nothing.
    ''' </summary>
    Public Sub Initialize()
        ' Only Resources is checked here. Resources is set on the next line, before any
        ' FindResourceIndex call can throw. If the build below fails, Resources stays set, and
        ' every later call returns here with Achievements still Nothing.
        If Resources IsNot Nothing Then Return
        ' An upper bound of 28 gives 29 slots, 0 to 28. Every slot is filled below, so
        ' FindResourceIndex never reaches a Nothing entry.
        Resources = New OptionItem(28) {}
        ' Each constructor calls StringResolver.Lookup twice, once for each string. The third
        ' argument is True for most entries; only positions 0, 18, 26, 27 and 28 pass False.
        Resources(0) = New OptionItem(StringResolver.Lookup(1016154893), StringResolver.Lookup(1016154883), False)
        Resources(1) = New OptionItem(StringResolver.Lookup(1016154292), StringResolver.Lookup(1016154187), True)
        Resources(2) = New OptionItem(StringResolver.Lookup(1016154472), StringResolver.Lookup(1016154485), True)
        Resources(3) = New OptionItem(StringResolver.Lookup(1016157706), StringResolver.Lookup(1016157697), True)
        Resources(4) = New OptionItem(StringResolver.Lookup(1016158147), StringResolver.Lookup(1016158166), True)
        Resources(5) = New OptionItem(StringResolver.Lookup(1016158112), StringResolver.Lookup(1016158133), True)
        Resources(6) = New OptionItem(StringResolver.Lookup(1016158004), StringResolver.Lookup(1016157377), True)
        Resources(7) = New OptionItem(StringResolver.Lookup(1016157538), StringResolver.Lookup(1016157554), True)
        Resources(8) = New OptionItem(StringResolver.Lookup(1016157115), StringResolver.Lookup(1016156994), True)
        Resources(9) = New OptionItem(StringResolver.Lookup(1016159981), StringResolver.Lookup(1016159992), True)
        Resources(10) = New OptionItem(StringResolver.Lookup(1016160047), StringResolver.Lookup(1016160035), True)
        Resources(11) = New OptionItem(StringResolver.Lookup(1016159379), StringResolver.Lookup(1016159394), True)
        Resources(12) = New OptionItem(StringResolver.Lookup(1016159527), StringResolver.Lookup(1016159545), True)
        Resources(13) = New OptionItem(StringResolver.Lookup(1016158887), StringResolver.Lookup(1016158905), True)
        Resources(14) = New OptionItem(StringResolver.Lookup(1016158374), StringResolver.Lookup(1016158386), True)
        Resources(15) = New OptionItem(StringResolver.Lookup(1016158504), StringResolver.Lookup(1016158525), True)

        ' Several entries in this block are used by achievements below. The keys for positions 16,
        ' 17, 19, 21 and 22 appear again as FindResourceIndex arguments.
        Resources(16) = New OptionItem(StringResolver.Lookup(1016178176), StringResolver.Lookup(1016178194), True)
        Resources(17) = New OptionItem(StringResolver.Lookup(1016177917), StringResolver.Lookup(1016177806), True)
        Resources(18) = New OptionItem(StringResolver.Lookup(1016178150), StringResolver.Lookup(1016178167), False)
        Resources(19) = New OptionItem(StringResolver.Lookup(1016178038), StringResolver.Lookup(1016177920), True)
        Resources(20) = New OptionItem(StringResolver.Lookup(1016177336), StringResolver.Lookup(1016177221), True)
        Resources(21) = New OptionItem(StringResolver.Lookup(1016177430), StringResolver.Lookup(1016177467), True)
        Resources(22) = New OptionItem(StringResolver.Lookup(1016176747), StringResolver.Lookup(1016176752), True)
        Resources(23) = New OptionItem(StringResolver.Lookup(1016177044), StringResolver.Lookup(1016177084), True)

        ' Position 24 is one of the four resources in the multi-condition entry. Position 27 is
        ' used by the two Total-kind entries further down.
        Resources(24) = New OptionItem(StringResolver.Lookup(1016180395), StringResolver.Lookup(1016180403), True)
        Resources(25) = New OptionItem(StringResolver.Lookup(1016180519), StringResolver.Lookup(1016180533), True)
        Resources(26) = New OptionItem(StringResolver.Lookup(1016179885), StringResolver.Lookup(1016179896), False)
        Resources(27) = New OptionItem(StringResolver.Lookup(1016179770), StringResolver.Lookup(1016180163), False)
        Resources(28) = New OptionItem(StringResolver.Lookup(1016180072), StringResolver.Lookup(1016180080), False)

        ' FindResourceIndex searches Resources. This block must therefore follow the 29
        ' assignments above; run any earlier, the search hits empty slots.
        Dim recipes As New List(Of HighScoreCategory)
        ' Arguments are two looked-up strings, the reward value and the conditions. Entries keep
        ' the order they are added in, so inserting one shifts the index of every later entry in
        ' Achievements.
        ' The condition kinds are the names that IsMatch tests.
        recipes.Add(New HighScoreCategory(StringResolver.Lookup(1016179448), StringResolver.Lookup(1016179357), 10, New ScoreFilter() { _
            New HighScoreCondition(HighScoreCondition.GlobalRequirementKind.Won, 1)}))
        ' This entry becomes Achievements(1). Like the entry before it, it holds a single
        ' HighScoreCondition with a count of 1 and no resource position, so FindResourceIndex is
        ' not called.
        recipes.Add(New HighScoreCategory(StringResolver.Lookup(1016179369), StringResolver.Lookup(1016179380), 10, New ScoreFilter() { _
            New HighScoreCondition(HighScoreCondition.GlobalRequirementKind.BossDefeated, 1)}))
        ' Four Collected conditions, each with a count of 1. The lookup keys are the first
        ' arguments of Resources(19), (24), (21) and (22). Each index is found by label at build
        ' time, so reordering Resources does not change which resource is meant.
        recipes.Add(New HighScoreCategory(StringResolver.Lookup(1016179295), StringResolver.Lookup(1016179301), 5, New ScoreFilter() { _
            New EntityCounterCondition(EntityCounterCondition.ResourceRequirementKind.Active, FindResourceIndex(StringResolver.Lookup(1016178038)), 1), _
            New EntityCounterCondition(EntityCounterCondition.ResourceRequirementKind.Active, FindResourceIndex(StringResolver.Lookup(1016180395)), 1), _
            New EntityCounterCondition(EntityCounterCondition.ResourceRequirementKind.Active, FindResourceIndex(StringResolver.Lookup(1016177430)), 1), _
            New EntityCounterCondition(EntityCounterCondition.ResourceRequirementKind.Active, FindResourceIndex(StringResolver.Lookup(1016176747)), 1)}))
        ' Key 1016178176 is the first argument of Resources(16). Its entries are: collected 15
        ' pays 5, collected 30 pays 10, spent 5 pays 5, and spent 10 further down pays 25.
        recipes.Add(New HighScoreCategory(StringResolver.Lookup(1016179220), StringResolver.Lookup(1016179236), 5, New ScoreFilter() { _
            New EntityCounterCondition(EntityCounterCondition.ResourceRequirementKind.Active, FindResourceIndex(StringResolver.Lookup(1016178176)), 15)}))
        ' This is the second Active tier on the Resources(16) key. It doubles the count from 15 to
        ' 30 and the reward from 5 to 10. If labels are unique, each of these lookups compares
        ' positions 0 through 16, which is 17 comparisons.
        recipes.Add(New HighScoreCategory(StringResolver.Lookup(1016179659), StringResolver.Lookup(1016179674), 10, New ScoreFilter() { _
            New EntityCounterCondition(EntityCounterCondition.ResourceRequirementKind.Active, FindResourceIndex(StringResolver.Lookup(1016178176)), 30)}))
        ' This entry uses the same resource key as the two entries above, but with the Idle kind.
        ' The kind is the first constructor argument, so changing it here changes which
        ' requirement IsMatch tests, while the resource position stays the same.
        recipes.Add(New HighScoreCategory(StringResolver.Lookup(1016179681), StringResolver.Lookup(1016179599), 5, New ScoreFilter() { _
            New EntityCounterCondition(EntityCounterCondition.ResourceRequirementKind.Idle, FindResourceIndex(StringResolver.Lookup(1016178176)), 5)}))
        ' Resources(17) entries: collected 5 pays 5, collected 10 pays 10, spent 5 pays 5.
        recipes.Add(New HighScoreCategory(StringResolver.Lookup(1016179643), StringResolver.Lookup(1016179522), 5, New ScoreFilter() { _
            New EntityCounterCondition(EntityCounterCondition.ResourceRequirementKind.Active, FindResourceIndex(StringResolver.Lookup(1016177917)), 5)}))
        ' This entry repeats the Resources(17) key with an Active count of 10, twice the 5 above.
        ' The reward rises from 5 to 10, the same ratio as the Resources(16) pair.
        recipes.Add(New HighScoreCategory(StringResolver.Lookup(1016179563), StringResolver.Lookup(1016179573), 10, New ScoreFilter() { _
            New EntityCounterCondition(EntityCounterCondition.ResourceRequirementKind.Active, FindResourceIndex(StringResolver.Lookup(1016177917)), 10)}))
        ' This is the Idle tier for the Resources(17) key, with a count of 5. It mirrors the Idle
        ' entry for Resources(16), which has the same count and reward.
        recipes.Add(New HighScoreCategory(StringResolver.Lookup(1016179483), StringResolver.Lookup(1016178899), 5, New ScoreFilter() { _
            New EntityCounterCondition(EntityCounterCondition.ResourceRequirementKind.Idle, FindResourceIndex(StringResolver.Lookup(1016177917)), 5)}))

        ' Resources(5) entries: collected 500 here, upgraded 10 and 50 below, and spent 5 near the
        ' end of the list.
        recipes.Add(New HighScoreCategory(StringResolver.Lookup(1016178846), StringResolver.Lookup(1016178862), 5, New ScoreFilter() { _
            New EntityCounterCondition(EntityCounterCondition.ResourceRequirementKind.Active, FindResourceIndex(StringResolver.Lookup(1016158112)), 500)}))
        ' Resources(13) entries: spent 10 here, collected 10 and collected 100 next.
        recipes.Add(New HighScoreCategory(StringResolver.Lookup(1016178869), StringResolver.Lookup(1016178774), 5, New ScoreFilter() { _
            New EntityCounterCondition(EntityCounterCondition.ResourceRequirementKind.Idle, FindResourceIndex(StringResolver.Lookup(1016158887)), 10)}))
        ' The key here is the first argument of Resources(13). This entry and the Idle entry above
        ' share a count of 10 and differ only in kind.
        recipes.Add(New HighScoreCategory(StringResolver.Lookup(1016178701), StringResolver.Lookup(1016178713), 5, New ScoreFilter() { _
            New EntityCounterCondition(EntityCounterCondition.ResourceRequirementKind.Active, FindResourceIndex(StringResolver.Lookup(1016158887)), 10)}))
        ' This is the same key and kind as the entry above, with the count raised tenfold from 10
        ' to 100. The reward doubles from 5 to 10.
        recipes.Add(New HighScoreCategory(StringResolver.Lookup(1016178748), StringResolver.Lookup(1016179165), 10, New ScoreFilter() { _
            New EntityCounterCondition(EntityCounterCondition.ResourceRequirementKind.Active, FindResourceIndex(StringResolver.Lookup(1016158887)), 100)}))
        ' This is a global condition with a count of 1, like the first two entries, and it needs
        ' no resource lookup.
        recipes.Add(New HighScoreCategory(StringResolver.Lookup(1016179169), StringResolver.Lookup(1016179073), 10, New ScoreFilter() { _
            New HighScoreCondition(HighScoreCondition.GlobalRequirementKind.AllEntitiesEncountered, 1)}))
        ' The key is the first argument of Resources(5), the same key as the Active 500 entry
        ' above, but this entry uses the Total kind. One resource position therefore backs
        ' conditions of three kinds in this list: Active, Total and Idle.
        recipes.Add(New HighScoreCategory(StringResolver.Lookup(1016179110), StringResolver.Lookup(1016179018), 5, New ScoreFilter() { _
            New EntityCounterCondition(EntityCounterCondition.ResourceRequirementKind.Total, FindResourceIndex(StringResolver.Lookup(1016158112)), 10)}))
        ' This is the Total tier above the previous entry for the same key. The count goes from 10
        ' to 50 and the reward from 5 to 10.
        recipes.Add(New HighScoreCategory(StringResolver.Lookup(1016179026), StringResolver.Lookup(1016179068), 10, New ScoreFilter() { _
            New EntityCounterCondition(EntityCounterCondition.ResourceRequirementKind.Total, FindResourceIndex(StringResolver.Lookup(1016158112)), 50)}))
        ' The key is the first argument of Resources(3). This is the only achievement that uses
        ' that resource, and it needs an Idle count of 50.
        recipes.Add(New HighScoreCategory(StringResolver.Lookup(1016178948), StringResolver.Lookup(1016178986), 5, New ScoreFilter() { _
            New EntityCounterCondition(EntityCounterCondition.ResourceRequirementKind.Idle, FindResourceIndex(StringResolver.Lookup(1016157706)), 50)}))
        ' Resources(27) entries: upgraded 5 pays 5, upgraded 10 pays 10.
        recipes.Add(New HighScoreCategory(StringResolver.Lookup(1016182477), StringResolver.Lookup(1016182492), 5, New ScoreFilter() { _
            New EntityCounterCondition(EntityCounterCondition.ResourceRequirementKind.Total, FindResourceIndex(StringResolver.Lookup(1016179770)), 5)}))
        ' This is the higher Total tier on the Resources(27) key. Resources(27) is one of the five
        ' entries built with a False flag.
        recipes.Add(New HighScoreCategory(StringResolver.Lookup(1016182523), StringResolver.Lookup(1016182429), 10, New ScoreFilter() { _
            New EntityCounterCondition(EntityCounterCondition.ResourceRequirementKind.Total, FindResourceIndex(StringResolver.Lookup(1016179770)), 10)}))
        ' This entry has a GatesBuilt count of 1. It is paired with the next entry, which needs 5
        ' and pays 10 instead of 5.
        recipes.Add(New HighScoreCategory(StringResolver.Lookup(1016182457), StringResolver.Lookup(1016182366), 5, New ScoreFilter() { _
            New HighScoreCondition(HighScoreCondition.GlobalRequirementKind.GatesBuilt, 1)}))
        ' This entry uses the same kind as the entry above, with a count five times larger.
        recipes.Add(New HighScoreCategory(StringResolver.Lookup(1016182285), StringResolver.Lookup(1016182316), 10, New ScoreFilter() { _
            New HighScoreCondition(HighScoreCondition.GlobalRequirementKind.GatesBuilt, 5)}))
        ' Each of these two entries has two conditions. The reward does not rise with the
        ' manaCoreFrail count: 2700 pays 15, while 1800 below pays 30.
        recipes.Add(New HighScoreCategory(StringResolver.Lookup(1016182744), StringResolver.Lookup(1016182755), 15, New ScoreFilter() { _
            New HighScoreCondition(HighScoreCondition.GlobalRequirementKind.Won, 1), _
            New HighScoreCondition(HighScoreCondition.GlobalRequirementKind.PlayTimeAtMost, 2700)}))
        ' This entry has the same Won condition as the entry above, with a tighter PlayTimeAtMost
        ' count of 1800 instead of 2700. If "at most" is read as "less than or equal to", any
        ' value that passes 1800 also passes 2700.
        recipes.Add(New HighScoreCategory(StringResolver.Lookup(1016182685), StringResolver.Lookup(1016182714), 30, New ScoreFilter() { _
            New HighScoreCondition(HighScoreCondition.GlobalRequirementKind.Won, 1), _
            New HighScoreCondition(HighScoreCondition.GlobalRequirementKind.PlayTimeAtMost, 1800)}))
        ' A tier ladder on one kind: counts 5, 15 and 25 pay 5, 10 and 15.
        recipes.Add(New HighScoreCategory(StringResolver.Lookup(1016182612), StringResolver.Lookup(1016182625), 5, New ScoreFilter() { _
            New HighScoreCondition(HighScoreCondition.GlobalRequirementKind.GatesDestroyed, 5)}))
        ' This is the middle step of the GatesDestroyed ladder, with a count of 15 and a reward of
        ' 10. Inserting a step here would shift the Achievements index of the 25 step and of every
        ' later entry.
        recipes.Add(New HighScoreCategory(StringResolver.Lookup(1016182536), StringResolver.Lookup(1016182572), 10, New ScoreFilter() { _
            New HighScoreCondition(HighScoreCondition.GlobalRequirementKind.GatesDestroyed, 15)}))
        ' This is the top GatesDestroyed step. Its count of 25 is five times the first step, and
        ' its reward of 15 is three times the first step's reward of 5.
        recipes.Add(New HighScoreCategory(StringResolver.Lookup(1016182580), StringResolver.Lookup(1016181980), 15, New ScoreFilter() { _
            New HighScoreCondition(HighScoreCondition.GlobalRequirementKind.GatesDestroyed, 25)}))
        ' ShotsFired appears only once in the list, as a single tier with a count of 10000.
        recipes.Add(New HighScoreCategory(StringResolver.Lookup(1016181988), StringResolver.Lookup(1016182003), 5, New ScoreFilter() { _
            New HighScoreCondition(HighScoreCondition.GlobalRequirementKind.ShotsFired, 10000)}))
        ' This entry pairs GameOver with PlayTimeAtMost 20, which is the smallest play-time count
        ' in the list. The 900 entry near the end uses the same pair of kinds.
        recipes.Add(New HighScoreCategory(StringResolver.Lookup(1016181906), StringResolver.Lookup(1016181950), 5, New ScoreFilter() { _
            New HighScoreCondition(HighScoreCondition.GlobalRequirementKind.GameOver, 1), _
            New HighScoreCondition(HighScoreCondition.GlobalRequirementKind.PlayTimeAtMost, 20)}))
        ' This is the first of two EnergyGiven tiers. The next tier doubles the count to 1000000
        ' and the reward to 10.
        recipes.Add(New HighScoreCategory(StringResolver.Lookup(1016181852), StringResolver.Lookup(1016181864), 5, New ScoreFilter() { _
            New HighScoreCondition(HighScoreCondition.GlobalRequirementKind.EnergyGiven, 500000)}))
        ' The count of 1000000 is still far below Int32.MaxValue, so the literal stays an Integer.
        recipes.Add(New HighScoreCategory(StringResolver.Lookup(1016181762), StringResolver.Lookup(1016181823), 10, New ScoreFilter() { _
            New HighScoreCondition(HighScoreCondition.GlobalRequirementKind.EnergyGiven, 1000000)}))
        ' This is the first EnergyStolen tier, with a count of 100000. The next tier multiplies
        ' the count by five while the reward only doubles.
        recipes.Add(New HighScoreCategory(StringResolver.Lookup(1016182231), StringResolver.Lookup(1016182245), 5, New ScoreFilter() { _
            New HighScoreCondition(HighScoreCondition.GlobalRequirementKind.EnergyStolen, 100000)}))
        ' This is the top EnergyStolen tier, with a count of 500000 and a reward of 10.
        recipes.Add(New HighScoreCategory(StringResolver.Lookup(1016182174), StringResolver.Lookup(1016182181), 10, New ScoreFilter() { _
            New HighScoreCondition(HighScoreCondition.GlobalRequirementKind.EnergyStolen, 500000)}))
        ' This is the first of three EntitiesDestroyed steps. The counts 250, 1000 and 2500 pay 5,
        ' 10 and 15.
        recipes.Add(New HighScoreCategory(StringResolver.Lookup(1016182110), StringResolver.Lookup(1016182125), 5, New ScoreFilter() { _
            New HighScoreCondition(HighScoreCondition.GlobalRequirementKind.EntitiesDestroyed, 250)}))
        ' This is the middle EntitiesDestroyed step, with a count four times the first.
        recipes.Add(New HighScoreCategory(StringResolver.Lookup(1016182021), StringResolver.Lookup(1016182032), 10, New ScoreFilter() { _
            New HighScoreCondition(HighScoreCondition.GlobalRequirementKind.EntitiesDestroyed, 1000)}))
        ' This is the top EntitiesDestroyed step, with a count of 2500 and a reward of 15.
        recipes.Add(New HighScoreCategory(StringResolver.Lookup(1016181449), StringResolver.Lookup(1016181487), 15, New ScoreFilter() { _
            New HighScoreCondition(HighScoreCondition.GlobalRequirementKind.EntitiesDestroyed, 2500)}))
        ' This is the first of a group of "EntitiesDestroyedBy..." kinds that each have their own
        ' ladder. The next entry raises this one to a count of 1000 for a reward of 15.
        recipes.Add(New HighScoreCategory(StringResolver.Lookup(1016181380), StringResolver.Lookup(1016181395), 5, New ScoreFilter() { _
            New HighScoreCondition(HighScoreCondition.GlobalRequirementKind.EntitiesDestroyedByShooting, 250)}))
        ' This is the top tier for EntitiesDestroyedByShooting. Its count of 1000 is four times
        ' the tier above.
        recipes.Add(New HighScoreCategory(StringResolver.Lookup(1016181322), StringResolver.Lookup(1016181343), 15, New ScoreFilter() { _
            New HighScoreCondition(HighScoreCondition.GlobalRequirementKind.EntitiesDestroyedByShooting, 1000)}))
        ' This is the first EntitiesDestroyedByDrainingEnergy tier, with a count of 100. The next
        ' tier needs 500.
        recipes.Add(New HighScoreCategory(StringResolver.Lookup(1016181367), StringResolver.Lookup(1016181256), 5, New ScoreFilter() { _
            New HighScoreCondition(HighScoreCondition.GlobalRequirementKind.EntitiesDestroyedByDrainingEnergy, 100)}))
        ' This tier raises the count fivefold, from 100 to 500, and doubles the reward.
        recipes.Add(New HighScoreCategory(StringResolver.Lookup(1016181307), StringResolver.Lookup(1016181702), 10, New ScoreFilter() { _
            New HighScoreCondition(HighScoreCondition.GlobalRequirementKind.EntitiesDestroyedByDrainingEnergy, 500)}))
        ' This overcharging ladder uses the same counts as the draining ladder (100 and 500) but
        ' pays double: 10 and 20 instead of 5 and 10.
        recipes.Add(New HighScoreCategory(StringResolver.Lookup(1016181753), StringResolver.Lookup(1016181663), 10, New ScoreFilter() { _
            New HighScoreCondition(HighScoreCondition.GlobalRequirementKind.EntitiesDestroyedByOvercharging, 100)}))
        ' This is the top overcharging tier, with a count of 500 and a reward of 20.
        recipes.Add(New HighScoreCategory(StringResolver.Lookup(1016181683), StringResolver.Lookup(1016181589), 20, New ScoreFilter() { _
            New HighScoreCondition(HighScoreCondition.GlobalRequirementKind.EntitiesDestroyedByOvercharging, 500)}))
        ' This ramming ladder also uses counts of 100 and 500. It pays 10 and 15.
        recipes.Add(New HighScoreCategory(StringResolver.Lookup(1016181513), StringResolver.Lookup(1016181525), 10, New ScoreFilter() { _
            New HighScoreCondition(HighScoreCondition.GlobalRequirementKind.EntitiesDestroyedByRamming, 100)}))
        ' This is the top ramming tier. Its reward rises by 5, not by doubling.
        recipes.Add(New HighScoreCategory(StringResolver.Lookup(1016180939), StringResolver.Lookup(1016180985), 15, New ScoreFilter() { _
            New HighScoreCondition(HighScoreCondition.GlobalRequirementKind.EntitiesDestroyedByRamming, 500)}))
        ' oldBlueGem counts 1000 and 5000 pay 30 and 50, the largest single-condition rewards in
        ' the list.
        recipes.Add(New HighScoreCategory(StringResolver.Lookup(1016180911), StringResolver.Lookup(1016180925), 30, New ScoreFilter() { _
            New HighScoreCondition(HighScoreCondition.GlobalRequirementKind.EntitiesDestroyedByVortexes, 1000)}))
        ' A reward of 50 is the highest in the list. Two other entries share it: the last score
        ' step and the PlayTimeAtLeast 3600 entry.
        recipes.Add(New HighScoreCategory(StringResolver.Lookup(1016180830), StringResolver.Lookup(1016180861), 50, New ScoreFilter() { _
            New HighScoreCondition(HighScoreCondition.GlobalRequirementKind.EntitiesDestroyedByVortexes, 5000)}))
        ' This is the first EntitiesDroppedOff tier, with a count of 25. The next tier quadruples
        ' the count to 100.
        recipes.Add(New HighScoreCategory(StringResolver.Lookup(1016180766), StringResolver.Lookup(1016180757), 5, New ScoreFilter() { _
            New HighScoreCondition(HighScoreCondition.GlobalRequirementKind.EntitiesDroppedOff, 25)}))
        ' This is the top EntitiesDroppedOff tier, with a reward of 10.
        recipes.Add(New HighScoreCategory(StringResolver.Lookup(1016180792), StringResolver.Lookup(1016181227), 10, New ScoreFilter() { _
            New HighScoreCondition(HighScoreCondition.GlobalRequirementKind.EntitiesDroppedOff, 100)}))
        ' EntitiesEnslaved has a single tier, with a count of 50 and a reward of 5.
        recipes.Add(New HighScoreCategory(StringResolver.Lookup(1016181135), StringResolver.Lookup(1016181139), 5, New ScoreFilter() { _
            New HighScoreCondition(HighScoreCondition.GlobalRequirementKind.EntitiesEnslaved, 50)}))
        ' This is the first EntitiesPickedUp tier, with a count of 50. The next entry doubles both
        ' the count and the reward.
        recipes.Add(New HighScoreCategory(StringResolver.Lookup(1016181175), StringResolver.Lookup(1016181084), 5, New ScoreFilter() { _
            New HighScoreCondition(HighScoreCondition.GlobalRequirementKind.EntitiesPickedUp, 50)}))
        ' This is the top EntitiesPickedUp tier, with a count of 100.
        recipes.Add(New HighScoreCategory(StringResolver.Lookup(1016181112), StringResolver.Lookup(1016180996), 10, New ScoreFilter() { _
            New HighScoreCondition(HighScoreCondition.GlobalRequirementKind.EntitiesPickedUp, 100)}))
        ' UseCarryingAsShield has a single tier, with a count of 50.
        recipes.Add(New HighScoreCategory(StringResolver.Lookup(1016181025), StringResolver.Lookup(1016184522), 5, New ScoreFilter() { _
            New HighScoreCondition(HighScoreCondition.GlobalRequirementKind.UseCarryingAsShield, 50)}))
        ' This is the first MinionsBuilt tier, with a count of 500. The next tier doubles the
        ' count for a reward of 10.
        recipes.Add(New HighScoreCategory(StringResolver.Lookup(1016184529), StringResolver.Lookup(1016184544), 5, New ScoreFilter() { _
            New HighScoreCondition(HighScoreCondition.GlobalRequirementKind.MinionsBuilt, 500)}))
        ' This is the top MinionsBuilt tier, with a count of 1000.
        recipes.Add(New HighScoreCategory(StringResolver.Lookup(1016184457), StringResolver.Lookup(1016184493), 10, New ScoreFilter() { _
            New HighScoreCondition(HighScoreCondition.GlobalRequirementKind.MinionsBuilt, 1000)}))
        ' This is the first SuperShotsFired tier, with a count of 10. The next tier multiplies the
        ' count by five.
        recipes.Add(New HighScoreCategory(StringResolver.Lookup(1016184499), StringResolver.Lookup(1016184384), 5, New ScoreFilter() { _
            New HighScoreCondition(HighScoreCondition.GlobalRequirementKind.SuperShotsFired, 10)}))
        ' This is the top SuperShotsFired tier, with a count of 50 and a reward of 10.
        recipes.Add(New HighScoreCategory(StringResolver.Lookup(1016184423), StringResolver.Lookup(1016184332), 10, New ScoreFilter() { _
            New HighScoreCondition(HighScoreCondition.GlobalRequirementKind.SuperShotsFired, 50)}))
        ' This is the first WormholesEntered tier, with a count of 5. The next tier needs 25.
        recipes.Add(New HighScoreCategory(StringResolver.Lookup(1016184339), StringResolver.Lookup(1016184372), 5, New ScoreFilter() { _
            New HighScoreCondition(HighScoreCondition.GlobalRequirementKind.WormholesEntered, 5)}))
        ' This is the top WormholesEntered tier. It is the last single-condition global entry
        ' before the multi-condition score steps.
        recipes.Add(New HighScoreCategory(StringResolver.Lookup(1016184796), StringResolver.Lookup(1016184709), 10, New ScoreFilter() { _
            New HighScoreCondition(HighScoreCondition.GlobalRequirementKind.WormholesEntered, 25)}))
        ' The first step of the longEars ladder has no beakCore condition and needs oldRedGem
        ' 10000 for a reward of 5.
        recipes.Add(New HighScoreCategory(StringResolver.Lookup(1016184746), StringResolver.Lookup(1016184755), 5, New ScoreFilter() { _
            New HighScoreCondition(HighScoreCondition.GlobalRequirementKind.GameOver, 1), _
            New HighScoreCondition(HighScoreCondition.GlobalRequirementKind.ScoreBelow, 10000)}))
        ' From here each step adds 5 to the reward, 10 through 50. Each step's beakCore count
        ' equals the previous step's oldRedGem count. For example, this step needs oldRedGem
        ' 50000, and the next needs beakCore 50000 with oldRedGem 250000.
        recipes.Add(New HighScoreCategory(StringResolver.Lookup(1016184676), StringResolver.Lookup(1016184699), 10, New ScoreFilter() { _
            New HighScoreCondition(HighScoreCondition.GlobalRequirementKind.GameOver, 1), _
            New HighScoreCondition(HighScoreCondition.GlobalRequirementKind.ScoreAtLeast, 10000), _
            New HighScoreCondition(HighScoreCondition.GlobalRequirementKind.ScoreBelow, 50000)}))
        ' The bounds run 50000 to 250000. Each step's ScoreAtLeast repeats the previous step's
        ' ScoreBelow, so the ranges touch with no gap. If "at least" means greater than or equal
        ' and "below" means less than, a final score of 30000 falls only into the 10000–50000
        ' step.
        recipes.Add(New HighScoreCategory(StringResolver.Lookup(1016184620), StringResolver.Lookup(1016184611), 15, New ScoreFilter() { _
            New HighScoreCondition(HighScoreCondition.GlobalRequirementKind.GameOver, 1), _
            New HighScoreCondition(HighScoreCondition.GlobalRequirementKind.ScoreAtLeast, 50000), _
            New HighScoreCondition(HighScoreCondition.GlobalRequirementKind.ScoreBelow, 250000)}))
        ' In this step the upper bound is twice the lower bound (250000 to 500000), where the two
        ' steps before it used a factor of five.
        recipes.Add(New HighScoreCategory(StringResolver.Lookup(1016184021), StringResolver.Lookup(1016184043), 20, New ScoreFilter() { _
            New HighScoreCondition(HighScoreCondition.GlobalRequirementKind.GameOver, 1), _
            New HighScoreCondition(HighScoreCondition.GlobalRequirementKind.ScoreAtLeast, 250000), _
            New HighScoreCondition(HighScoreCondition.GlobalRequirementKind.ScoreBelow, 500000)}))
        ' The bounds are 500000 and 1000000. Changing one boundary means editing the matching
        ' value in the neighbouring step as well, or the ranges will overlap or leave a gap.
        recipes.Add(New HighScoreCategory(StringResolver.Lookup(1016183965), StringResolver.Lookup(1016183974), 25, New ScoreFilter() { _
            New HighScoreCondition(HighScoreCondition.GlobalRequirementKind.GameOver, 1), _
            New HighScoreCondition(HighScoreCondition.GlobalRequirementKind.ScoreAtLeast, 500000), _
            New HighScoreCondition(HighScoreCondition.GlobalRequirementKind.ScoreBelow, 1000000)}))
        ' The bounds are 1000000 and 5000000, a factor of five again, and the reward is 30.
        recipes.Add(New HighScoreCategory(StringResolver.Lookup(1016183894), StringResolver.Lookup(1016183906), 30, New ScoreFilter() { _
            New HighScoreCondition(HighScoreCondition.GlobalRequirementKind.GameOver, 1), _
            New HighScoreCondition(HighScoreCondition.GlobalRequirementKind.ScoreAtLeast, 1000000), _
            New HighScoreCondition(HighScoreCondition.GlobalRequirementKind.ScoreBelow, 5000000)}))
        ' The bounds are 5000000 and 10000000, and the reward is 35.
        recipes.Add(New HighScoreCategory(StringResolver.Lookup(1016183826), StringResolver.Lookup(1016183840), 35, New ScoreFilter() { _
            New HighScoreCondition(HighScoreCondition.GlobalRequirementKind.GameOver, 1), _
            New HighScoreCondition(HighScoreCondition.GlobalRequirementKind.ScoreAtLeast, 5000000), _
            New HighScoreCondition(HighScoreCondition.GlobalRequirementKind.ScoreBelow, 10000000)}))
        ' The bounds are 10000000 and 20000000, and the reward is 40.
        recipes.Add(New HighScoreCategory(StringResolver.Lookup(1016184273), StringResolver.Lookup(1016184289), 40, New ScoreFilter() { _
            New HighScoreCondition(HighScoreCondition.GlobalRequirementKind.GameOver, 1), _
            New HighScoreCondition(HighScoreCondition.GlobalRequirementKind.ScoreAtLeast, 10000000), _
            New HighScoreCondition(HighScoreCondition.GlobalRequirementKind.ScoreBelow, 20000000)}))
        ' The bounds are 20000000 and 50000000, a factor of 2.5, and the reward is 45.
        recipes.Add(New HighScoreCategory(StringResolver.Lookup(1016184238), StringResolver.Lookup(1016184229), 45, New ScoreFilter() { _
            New HighScoreCondition(HighScoreCondition.GlobalRequirementKind.GameOver, 1), _
            New HighScoreCondition(HighScoreCondition.GlobalRequirementKind.ScoreAtLeast, 20000000), _
            New HighScoreCondition(HighScoreCondition.GlobalRequirementKind.ScoreBelow, 50000000)}))
        ' At 100000000, the largest count here stays below Int32.MaxValue (2,147,483,647), so the
        ' literal is still an Integer.
        recipes.Add(New HighScoreCategory(StringResolver.Lookup(1016184146), StringResolver.Lookup(1016184076), 50, New ScoreFilter() { _
            New HighScoreCondition(HighScoreCondition.GlobalRequirementKind.GameOver, 1), _
            New HighScoreCondition(HighScoreCondition.GlobalRequirementKind.ScoreAtLeast, 50000000), _
            New HighScoreCondition(HighScoreCondition.GlobalRequirementKind.ScoreBelow, 100000000)}))

        ' Same two-condition shape as the entries above, with counts of 900 frail and 3600
        ' severant paying 5 and 50.
        recipes.Add(New HighScoreCategory(StringResolver.Lookup(1016184122), StringResolver.Lookup(1016183495), 5, New ScoreFilter() { _
            New HighScoreCondition(HighScoreCondition.GlobalRequirementKind.GameOver, 1), _
            New HighScoreCondition(HighScoreCondition.GlobalRequirementKind.PlayTimeAtMost, 900)}))
        ' This is the only entry in the list that uses PlayTimeAtLeast. Every other play-time
        ' condition uses PlayTimeAtMost.
        recipes.Add(New HighScoreCategory(StringResolver.Lookup(1016183524), StringResolver.Lookup(1016183545), 50, New ScoreFilter() { _
            New HighScoreCondition(HighScoreCondition.GlobalRequirementKind.GameOver, 1), _
            New HighScoreCondition(HighScoreCondition.GlobalRequirementKind.PlayTimeAtLeast, 3600)}))

        ' VortexesBuilt has a single tier, with a count of 15.
        recipes.Add(New HighScoreCategory(StringResolver.Lookup(1016183445), StringResolver.Lookup(1016183457), 5, New ScoreFilter() { _
            New HighScoreCondition(HighScoreCondition.GlobalRequirementKind.VortexesBuilt, 15)}))
        ' Resources(6) entries: spent 5 pays 5, spent 10 pays 10. The entries that follow each
        ' hold one Spent condition.
        recipes.Add(New HighScoreCategory(StringResolver.Lookup(1016183361), StringResolver.Lookup(1016183396), 5, New ScoreFilter() { _
            New EntityCounterCondition(EntityCounterCondition.ResourceRequirementKind.Idle, FindResourceIndex(StringResolver.Lookup(1016158004)), 5)}))
        ' This is the second Idle tier for the Resources(6) key, with the count and reward both
        ' doubled.
        recipes.Add(New HighScoreCategory(StringResolver.Lookup(1016183297), StringResolver.Lookup(1016183359), 10, New ScoreFilter() { _
            New EntityCounterCondition(EntityCounterCondition.ResourceRequirementKind.Idle, FindResourceIndex(StringResolver.Lookup(1016158004)), 10)}))
        ' The key is the first argument of Resources(2). This is that resource's only achievement,
        ' with an Idle count of 5.
        recipes.Add(New HighScoreCategory(StringResolver.Lookup(1016183769), StringResolver.Lookup(1016183807), 5, New ScoreFilter() { _
            New EntityCounterCondition(EntityCounterCondition.ResourceRequirementKind.Idle, FindResourceIndex(StringResolver.Lookup(1016154472)), 5)}))
        ' The key is the first argument of Resources(8). This entry needs the same Idle count of 5
        ' as its neighbours but pays 10 instead of 5.
        recipes.Add(New HighScoreCategory(StringResolver.Lookup(1016183704), StringResolver.Lookup(1016183728), 10, New ScoreFilter() { _
            New EntityCounterCondition(EntityCounterCondition.ResourceRequirementKind.Idle, FindResourceIndex(StringResolver.Lookup(1016157115)), 5)}))
        ' Spending 20 of Resources(7) pays 25.
        recipes.Add(New HighScoreCategory(StringResolver.Lookup(1016183661), StringResolver.Lookup(1016183554), 25, New ScoreFilter() { _
            New EntityCounterCondition(EntityCounterCondition.ResourceRequirementKind.Idle, FindResourceIndex(StringResolver.Lookup(1016157538)), 20)}))
        ' Second Spent tier for Resources(16). Spending 10 pays 25, against 5 for spending 5
        ' earlier.
        recipes.Add(New HighScoreCategory(StringResolver.Lookup(1016183611), StringResolver.Lookup(1016182989), 25, New ScoreFilter() { _
            New EntityCounterCondition(EntityCounterCondition.ResourceRequirementKind.Idle, FindResourceIndex(StringResolver.Lookup(1016178176)), 10)}))
        ' This is the Idle tier for the Resources(5) key. It is the third kind used with that key,
        ' after the Active and Total entries.
        recipes.Add(New HighScoreCategory(StringResolver.Lookup(1016183012), StringResolver.Lookup(1016182922), 5, New ScoreFilter() { _
            New EntityCounterCondition(EntityCounterCondition.ResourceRequirementKind.Idle, FindResourceIndex(StringResolver.Lookup(1016158112)), 5)}))
        ' This is the last Add call. Its entry therefore takes the highest index in Achievements,
        ' and the key is the first argument of Resources(11).
        recipes.Add(New HighScoreCategory(StringResolver.Lookup(1016182951), StringResolver.Lookup(1016182967), 5, New ScoreFilter() { _
            New EntityCounterCondition(EntityCounterCondition.ResourceRequirementKind.Idle, FindResourceIndex(StringResolver.Lookup(1016159379)), 5)}))
        ' Calling ToArray next creates an array whose length equals the list's Count. The list is
        ' a local variable, so nothing holds it after Initialize returns.
        recipes.TrimExcess()
        ' Achievements is assigned only after every entry has been built. If anything above
        ' throws, it stays Nothing.
        Achievements = recipes.ToArray()
    End Sub

    ''' <summary>
    ''' Returns the index of the first Resources entry whose GetLabel() equals name, checked from 0
    ''' upward. With duplicate labels, the lower index always wins. Each call scans up to all 29
    ''' entries.
    ''' </summary>
    Private Function FindResourceIndex(name As String) As Integer
        ' This function is Private, and Initialize calls it only after all 29 slots are assigned,
        ' so neither the array nor any element is Nothing during the scan. For example, if no
        ' earlier entry has the same label, the key used for Resources(5) matches at index 5 after
        ' six comparisons.
        For index As Integer = 0 To Resources.Length - 1
            ' VB "=" on strings follows the file's Option Compare setting, which decides whether
            ' case counts in this match.
            If Resources(index).GetLabel() = name Then Return index
        Next
        ' There is no fallback index. A name with no matching label raises ArgumentException, with
        ' the name placed between two looked-up strings, and the exception propagates out of
        ' Initialize.
        Throw New ArgumentException(StringResolver.Lookup(1016182894) & name & StringResolver.Lookup(1016182904))
    End Function
End Module
