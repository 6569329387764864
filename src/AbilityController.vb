' Shows tutorial hints in one shared Callout. LoadAbilities fills 48 fixed slots, each Ability
' registering itself with its owning EmitterConfig, and _progress gates which tier may show next.
' A hint reaches the callout in one of three ways: HandleAbilityPress shows it at once,
' QueueAbility parks it until TryCastOnTarget meets its owner on screen, and TryCastOnTarget also
' offers a target's own non-Manual abilities. ResolveCast and DrawCastCursor hide the hint once it
' is exhausted or its target dies or leaves the screen, and DrawCastCursor's Tick is what ages
' Timed hints. Separately, pending unit commands become pooled screen-space markers that
' DrawPointCommands pulses.
Imports Microsoft.Xna.Framework
Imports Microsoft.Xna.Framework.Graphics
Imports Microsoft.Xna.Framework.Input

Partial Friend NotInheritable Class AbilityController
    Private _host As GameHost
    ''' <summary>
    ''' The hint whose text the callout currently holds. HideAbility clears it together with the
    ''' callout's visibility.
    ''' </summary>
    Private _activeAbility As Ability
    Private _callout As Callout
    ''' <summary>
    ''' The object the callout points at. It is Nothing for hints shown without a target, and those
    ''' are never hidden for dying or leaving the screen.
    ''' </summary>
    Private _target As SpaceObject
    ''' <summary>
    ''' Tutorial stage. It starts at 0 and only grows in ShowAbility, by one, when the shown hint's
    ''' tier equals it. So tiers 0, 1, 2 and 3 unlock in sequence, and tier -1 hints are always
    ''' allowed.
    ''' </summary>
    Private _progress As Integer

    Private _lastTick As Integer = -1
    ''' <summary>
    ''' Indexed by CByte of a HintId. LoadAbilities fills all 48 slots, so it must run before
    ''' ResetAbilities, CanUse or anything else that indexes here.
    ''' </summary>
    Private _abilities(47) As Ability
    'Marks the commands which we are going to give to a bot now, waiting for confirmation
    Private _queuedAbilities As New List(Of Ability)
    ''' <summary>
    ''' Holds at most one entry per EmitterConfig, compared by reference. Each entry stays out of
    ''' the pool until it is cancelled or cleared.
    ''' </summary>
    Private _unitCommands As New List(Of PendingUnitCommand)
    ''' <summary>
    ''' Markers in projected screen pixels, drawn by DrawPointCommands.
    ''' </summary>
    Private _pointCommands As New List(Of PendingPointCommand)

    ''' <summary>
    ''' The second argument becomes the callout that every hint is written into.
    ''' </summary>
    Friend Sub New(ByVal host As GameHost, ByVal _hud As Callout)
        _host = host
        _callout = _hud
    End Sub

    '==========================================================================================

    Friend Sub QueueUnitCommand(ByVal unit As EmitterConfig, ByVal kind As AbilityKind)
        ' A unit never gets two pending commands. A second call with a different kind is ignored
        ' rather than replacing the first.
        If HasUnitCommand(unit) Then Exit Sub
        _unitCommands.Add(PendingUnitCommand.Obtain(unit, kind))
    End Sub

    ''' <summary>
    ''' Compares configs by reference, not by value.
    ''' </summary>
    Friend Function HasUnitCommand(ByVal unit As EmitterConfig) As Boolean

        For i = 0 To _unitCommands.Count - 1
            If _unitCommands(i).Unit Is unit Then Return True
        Next
        Return False
    End Function

    Friend Sub CancelUnitCommand(ByVal unit As EmitterConfig)
        For i = 0 To _unitCommands.Count - 1
            If _unitCommands(i).Unit Is unit Then

                ' Returned to the pool before removal so the item can be reused.
                _unitCommands(i).ReturnToPool()
                _unitCommands.RemoveAt(i)
                ' The For bound was fixed when the loop began, so stopping here after RemoveAt
                ' also keeps the index from running past the shortened list. One removal is enough
                ' because QueueUnitCommand keeps a single entry per unit.
                Exit For
            End If
        Next
    End Sub

    Friend Sub ClearUnitCommands()
        ' Every item goes back to the pool before the list is emptied.
        For i = 0 To _unitCommands.Count - 1
            _unitCommands(i).ReturnToPool()
        Next
        _unitCommands.Clear()
    End Sub

    Friend Sub ClearPointCommands()
        _pointCommands.Clear()
    End Sub

    Friend Sub DrawPointCommands()
        ' All markers in one call share the same real time, so they pulse in step. Each marker
        ' grows and fades together.
        For i = 0 To _pointCommands.Count - 1
            Dim tex As Texture2D = Nothing
            Select Case _pointCommands(i).Kind
                Case AbilityKind.destroy : tex = _host.DestroyMarker
                Case AbilityKind.[GoTo] : tex = _host.GoToMarker
                Case AbilityKind.shootAtCloseRange : tex = _host.CloseRangeMarker
                Case AbilityKind.stealEnergy : tex = _host.StealEnergyMarker
            End Select
            Dim rect As New Rectangle
            Dim baseWidth As Single = 0.5F
            Dim maxWidth As Single = 1.0F
            Dim time As TimeSpan = _host.GetGame().GetUpdateTime().TotalRealTime
            ' The scale comes from MathUtil.PingPongLerp over real elapsed seconds, with 0.5 and
            ' 1.0 as its two ends.
            Dim w As Single = MathUtil.PingPongLerp(baseWidth, maxWidth, CSng(time.TotalSeconds), 1.0F)
            rect.Width = CInt(Fix(tex.Width * w))
            rect.Height = CInt(Fix(tex.Height * w))
            ' Centres the scaled texture on the marker. For example, a 64-pixel texture at w = 0.5
            ' is 32 wide and starts 16 pixels left of Position.X.
            rect.X = CInt(Fix(_pointCommands(i).Position.X)) - rect.Width \ 2
            rect.Y = CInt(Fix(_pointCommands(i).Position.Y)) - rect.Height \ 2
            ' Each marker gets its own Begin and End pair.
            _host.GetGame().ShapeBatch.Begin()
            ' Alpha is 1 - w/2, so a w of 0.5 draws at 0.75 opacity and a w of 1 at 0.5: the
            ' marker is faintest when largest.
            _host.GetGame().ShapeBatch.Draw(tex, rect, New Color(1.0F, 1.0F, 1.0F, 1.0F - w * 0.5F))
            _host.GetGame().ShapeBatch.End()
        Next
    End Sub

    Friend Sub TryQueuePointCommand(ByVal camera As Camera2, ByVal encampPos As Vector3, ByVal kind As AbilityKind,
                   ByVal rect As Rectangle)
        ' Points outside the camera frustum are dropped before they are projected.
        If camera.GetFrustum().Contains(encampPos) = ContainmentType.Disjoint Then Exit Sub

        Dim screen3 = camera.Project(encampPos)
        Dim screen2 = New Vector2(screen3.X, screen3.Y)
        ' The projected point, truncated by Fix, must also fall inside rect. Rectangle.Contains
        ' counts the left and top edges but not the right and bottom ones.
        If Not rect.Contains(CInt(Fix(screen2.X)), CInt(Fix(screen2.Y))) Then Exit Sub

        ' Stores the screen position, so the marker stays where the unit was projected at queue
        ' time and does not follow later camera moves.
        _pointCommands.Add(PendingPointCommand.Obtain(screen2, kind))
    End Sub

    '==========================================================================================

    Friend Sub LoadAbilities()
        ' Each New Ability appends itself to its owner's Abilities list, so the order of these
        ' statements is the order TryCastOnTarget scans a config's abilities in. Reordering them
        ' changes which hint a target offers first.
        _abilities(45) = New Ability(AbilityType.Manual, -1,
                                   StringResolver.Lookup(1016150104), Nothing, SpawnData.SpawnKind02)
        ' A Manual tier-3 hint, so it shows only through the queue or a press once _progress has
        ' reached 3.
        _abilities(31) = New Ability(AbilityType.Manual, 3, StringResolver.Lookup(1016150488),
                                   Nothing, SpawnData.SpawnKind02)
        ' The only tier-0 hint, and the first stage. Being Automatic, it can be offered from a
        ' SpawnKind02 target's own list while _progress is 0.
        _abilities(0) = New Ability(AbilityType.Automatic, 0, StringResolver.Lookup(1016150455),
                                   Nothing, SpawnData.SpawnKind02)
        '========================

        _abilities(2) = New Ability(AbilityType.Automatic, 1,
                                   StringResolver.Lookup(1016150356),
                                   _host.GetGame().Content.Load(Of Texture2D)(
                                       StringResolver.Lookup(1016150319)), SpawnData.SpawnKind02)
        ' Slot 2, on the lines above, is the only slot with an icon. Its texture comes from the
        ' game's content manager, so this method needs content to be loadable.
        _abilities(8) = New Ability(AbilityType.Manual, 2, StringResolver.Lookup(1016137416),
                                   Nothing, SpawnData.SpawnKind02)
        _abilities(3) = New Ability(AbilityType.Manual, 3,
                                   StringResolver.Lookup(1016137463), Nothing, SpawnData.SpawnKind28)
        _abilities(4) = New Ability(AbilityType.Manual, -1, StringResolver.Lookup(1016137281),
                                   Nothing, SpawnData.SpawnKind02)
        _abilities(5) = New Ability(AbilityType.Manual, -1, StringResolver.Lookup(1016137232),
                                   Nothing, SpawnData.SpawnKind02)
        _abilities(7) = New Ability(AbilityType.Manual, -1, StringResolver.Lookup(1016137640),
                                   Nothing, SpawnData.SpawnKind05)
        _abilities(1) = New Ability(AbilityType.Manual, -1, StringResolver.Lookup(1016137472),
                                   Nothing, SpawnData.SpawnKind02)
        _abilities(15) = New Ability(AbilityType.Manual, -1, StringResolver.Lookup(1016136769),
                                   Nothing, SpawnData.SpawnKind02)
        _abilities(6) = New Ability(AbilityType.Manual, -1, StringResolver.Lookup(1016136742),
                                   Nothing, SpawnData.SpawnKind05)
        _abilities(25) = New Ability(AbilityType.Manual, -1, StringResolver.Lookup(1016137066),
                                   Nothing, SpawnData.SpawnKind02)
        _abilities(32) = New Ability(AbilityType.Manual, -1, StringResolver.Lookup(1016136298),
                                   Nothing, SpawnData.SpawnKind15)
        _abilities(27) = New Ability(AbilityType.Manual, -1, StringResolver.Lookup(1016136579),
                                   Nothing, SpawnData.SpawnKind07)
        _abilities(24) = New Ability(AbilityType.Manual, -1, StringResolver.Lookup(1016136459),
                                   Nothing, SpawnData.SpawnKind13)
        _abilities(26) = New Ability(AbilityType.Manual, -1, StringResolver.Lookup(1016135870),
                                   Nothing, SpawnData.SpawnKind28)
        _abilities(23) = New Ability(AbilityType.Manual, -1, StringResolver.Lookup(1016136119),
                                   Nothing, SpawnData.SpawnKind28)
        _abilities(28) = New Ability(AbilityType.Manual, -1, StringResolver.Lookup(1016139354),
                                   Nothing, SpawnData.SpawnKind28)
        _abilities(30) = New Ability(AbilityType.Manual, -1, StringResolver.Lookup(1016138996),
                                   Nothing, SpawnData.SpawnKind02)
        _abilities(9) = New Ability(AbilityType.Manual, -1, StringResolver.Lookup(1016138766),
                                   Nothing, SpawnData.SpawnKind02)
        _abilities(10) = New Ability(AbilityType.Manual, -1, StringResolver.Lookup(1016138805),
                                   Nothing, SpawnData.SpawnKind02)
        _abilities(11) = New Ability(AbilityType.Manual, -1, StringResolver.Lookup(1016138408),
                                   Nothing, SpawnData.SpawnKind02)
        _abilities(12) = New Ability(AbilityType.Manual, -1, StringResolver.Lookup(1016138701),
                                   Nothing, SpawnData.SpawnKind02)
        ' ===========================================================
        _abilities(13) = New Ability(AbilityType.Manual, -1, StringResolver.Lookup(1016138660),
                                   Nothing, SpawnData.SpawnKind02)
        _abilities(14) = New Ability(AbilityType.Manual, -1, StringResolver.Lookup(1016138539),
                                   Nothing, SpawnData.SpawnKind02)
        _abilities(16) = New Ability(AbilityType.Manual, -1, StringResolver.Lookup(1016141562),
                                   Nothing, SpawnData.SpawnKind02)
        _abilities(17) = New Ability(AbilityType.Manual, -1, StringResolver.Lookup(1016141339),
                                   Nothing, SpawnData.SpawnKind02)
        _abilities(18) = New Ability(AbilityType.Manual, -1, StringResolver.Lookup(1016141685),
                                   Nothing, SpawnData.SpawnKind02)
        _abilities(19) = New Ability(AbilityType.Manual, -1, StringResolver.Lookup(1016141620),
                                   Nothing, SpawnData.SpawnKind02)
        '========================
        _abilities(20) = New Ability(AbilityType.Manual, -1, StringResolver.Lookup(1016140869), Nothing, Nothing)
        ' Slots 20 to 22 (slot 20 is on the line above) have no owner, so they join no config's
        ' list. They show through a press or the queue, and the queue shows them with no target.
        _abilities(21) = New Ability(AbilityType.Manual, -1, StringResolver.Lookup(1016141272), Nothing, Nothing)
        _abilities(22) = New Ability(AbilityType.Manual, -1, StringResolver.Lookup(1016141160), Nothing, Nothing)
        '========================
        _abilities(34) = New Ability(AbilityType.Manual, -1, StringResolver.Lookup(1016140530),
                                   Nothing, SpawnData.SpawnKind02)
        _abilities(35) = New Ability(AbilityType.Manual, -1, StringResolver.Lookup(1016140591),
                                   Nothing, SpawnData.SpawnKind02)
        _abilities(36) = New Ability(AbilityType.Manual, -1, StringResolver.Lookup(1016139850),
                                   Nothing, SpawnData.SpawnKind02)
        _abilities(33) = New Ability(AbilityType.Manual, -1, StringResolver.Lookup(1016140249),
                                   Nothing, SpawnData.SpawnKind02)
        '========================
        _abilities(37) = New Ability(AbilityType.Manual, -1, StringResolver.Lookup(1016143584),
                                   Nothing, SpawnData.SpawnKind02)
        _abilities(38) = New Ability(AbilityType.Manual, -1, StringResolver.Lookup(1016143420),
                                   Nothing, SpawnData.SpawnKind02)
        _abilities(39) = New Ability(AbilityType.Manual, -1, StringResolver.Lookup(1016143847),
                                   Nothing, SpawnData.SpawnKind02)
        _abilities(40) = New Ability(AbilityType.Manual, -1, StringResolver.Lookup(1016143100),
                                   Nothing, SpawnData.SpawnKind02)
        _abilities(41) = New Ability(AbilityType.Manual, -1, StringResolver.Lookup(1016142934),
                                   Nothing, SpawnData.SpawnKind02)
        _abilities(42) = New Ability(AbilityType.Manual, -1, StringResolver.Lookup(1016143175),
                                   Nothing, SpawnData.SpawnKind02)
        '========================

        _abilities(46) = New Ability(AbilityType.Manual, -1, StringResolver.Lookup(1016142493),
                                   Nothing, SpawnData.SpawnKind02)
        _abilities(47) = New Ability(AbilityType.Manual, -1, StringResolver.Lookup(1016142438),
                                   Nothing, SpawnData.SpawnKind02)
        '========================
        _abilities(43) = New Ability(AbilityType.Manual, -1, StringResolver.Lookup(1016142784),
                                   Nothing, SpawnData.SpawnKind02)
        _abilities(44) = New Ability(AbilityType.Manual, -1, StringResolver.Lookup(1016141993),
                                   Nothing, SpawnData.SpawnKind02)
        _abilities(29) = New Ability(AbilityType.Manual, -1, StringResolver.Lookup(1016142330),
                                   Nothing, SpawnData.SpawnKind09)
        '========================
    End Sub

    Friend Sub ResetAbilities()
        ' Reset clears only ticks and the exhausted flag. Tiers, owners and list order survive, so
        ' LoadAbilities need not run again.
        For i = 0 To _abilities.Length - 1
            _abilities(i).Reset()
        Next
        ' Rewinds the tutorial to stage 0, so the tier-0 hint is again the next to advance it.
        _progress = 0
        ' Unit commands are cleared here, but queued hints and point markers keep their contents.
        ClearUnitCommands()
    End Sub

    Friend Function HasActiveAbility() As Boolean
        Return (_activeAbility IsNot Nothing)
    End Function

    Friend Function HasActiveTargetingAbility() As Boolean
        ' True for Manual and Automatic hints, which stay until ResolveCast is told to dismiss
        ' them. Timed hints expire on their own instead.
        Return (HasActiveAbility() AndAlso _activeAbility.Kind <> AbilityType.Timed)
    End Function

    '========================
    'Handling input
    '========================

    Friend Sub HandleAbilityPress(ByVal tick As Integer, ByVal hint As HintId, ByVal camera As Camera2,
                   ByVal target As SpaceObject)
        ' Shows the hint at once, without the queue, when CanUse allows it and the target's
        ' projected position lies inside the shrunk viewport, edges included. It replaces any hint
        ' already showing.
        If Not CanUse(hint) Then Exit Sub
        '=  Don't give new commands if any are already waiting for confirmation.
        If _queuedAbilities.Count > 0 Then Return

        ' The viewport is shrunk as ShrinkBounds describes, so hints only attach to targets near
        ' the centre.
        Dim encampRect = camera.ViewportRectangle()
        encampRect = ShrinkBounds(encampRect)
        Dim screen3 = camera.Project(target.GetPosition())
        ' Unlike IsOnScreen, this makes no frustum test, only the 2D bounds check.
        If screen3.X >= encampRect.X AndAlso screen3.X <= encampRect.Right AndAlso
           screen3.Y >= encampRect.Y AndAlso screen3.Y <= encampRect.Bottom Then
            ShowAbility(tick, _abilities(CByte(hint)), New Vector2(screen3.X, screen3.Y), target)
        End If
    End Sub

    Friend Sub QueueAbility(ByVal hint As HintId)
        ' The hint is parked until TryCastOnTarget meets a target of its owning config on screen.
        ' An ownerless hint waits for the next TryCastOnTarget call that gets past its early
        ' returns.
        If Not CanUse(hint) Then Exit Sub
        _queuedAbilities.Add(_abilities(CByte(hint)))
    End Sub

    Private Function CanUse(ByVal hint As HintId) As Boolean
        ' A hint is refused when it is exhausted, above the current stage or already queued. For
        ' example, tier 3 needs a _progress of at least 3, while tier -1 always passes because
        ' _progress starts at 0.
        Dim b = CByte(hint)
        If _abilities(b).IsExhausted() Then Return False
        '= Can't fulfill the requirements
        If _abilities(b).GetTier() > _progress Then Return False
        ' This also stops QueueAbility from adding the same hint twice.
        If _queuedAbilities.Contains(_abilities(b)) Then Return False
        Return True
    End Function

    Private Sub ShowAbility(ByVal tick As Integer, ByVal ability As Ability,
                    ByVal screen2 As Vector2?, ByVal target As SpaceObject)

        ' Every path that shows a hint ends here. It overwrites whatever was active without hiding
        ' it first.
        _activeAbility = ability
        _callout.SetVisible(True)

        ' A Nothing screen point clears the callout's pointer, as happens for ownerless queued
        ' hints.
        If Not screen2.HasValue Then
            _callout.ClearTarget()
        Else
            _callout.SetTargetVector(screen2.Value)
        End If
        _callout.SetText(CStr(_activeAbility.Tooltip))
        ' Non-Timed hints get an extra looked-up string appended to their tooltip.
        If _activeAbility.Kind <> AbilityType.Timed Then _callout.SetText(_callout.GetRawText() + StringResolver.Lookup(
                                          1016142090))
        ' The callout is laid out first and then grown to fit the icon beneath the text. It
        ' becomes as wide as the wider of the two and taller by the icon height, which is the
        ' space DrawCastCursor draws the icon into.
        If ability.Icon IsNot Nothing Then
            _callout.Layout(False)
            _callout.SetBounds(New Rectangle(_callout.GetBounds().Left, _callout.GetBounds().Top,
                                  Math.Max(_callout.GetBounds().Width,
                                           ability.Icon.Width),
                                  _callout.GetBounds().Height +
                                  ability.Icon.Height))
        Else
            _callout.Layout(True)
        End If
        _target = target
        _lastTick = tick
        ' Advances the stage only when this hint's tier equals it. At _progress 1, a tier-1 hint
        ' moves it to 2, while showing that hint again later, or any tier -1 hint, changes
        ' nothing.
        If _progress = ability.GetTier() Then _progress += 1
    End Sub

    ''' <summary>
    ''' Shrinks each side by a quarter of the width and an eighth of the height, keeping the centre.
    ''' A 1280x720 rectangle at the origin becomes X 320, Y 90, 640x540. The work is done on a copy,
    ''' so the caller's rectangle is unchanged.
    ''' </summary>
    Private Function ShrinkBounds(ByRef rect As Rectangle) As Rectangle
        Dim r2 = rect
        r2.Inflate(-rect.Width \ 2 \ 2, -rect.Height \ 4 \ 2)
        Return r2
    End Function

    ''' <summary>
    ''' The hold argument is the dismiss signal, and it only affects Manual and Automatic hints.
    ''' </summary>
    Friend Sub ResolveCast(ByVal hold As Boolean)

        If Not HasActiveAbility() Then Exit Sub
        '=  The time is up
        If _activeAbility.IsExhausted() Then
            HideAbility()
            Exit Sub
        End If

        ' Targeted hints vanish when their target dies. Ownerless ones have no _target and skip
        ' this test.
        If _target IsNot Nothing AndAlso Not _target.IsAlive() Then
            HideAbility()
            Exit Sub
        End If
        If Not HasActiveTargetingAbility() Then Exit Sub

        ' Both statements belong to the single-line If. A held dismiss marks the hint exhausted,
        ' so neither CanUse nor TryCastOnTarget offers it again until ResetAbilities runs.
        If hold Then _activeAbility.SetExhausted(True) : HideAbility()
    End Sub

    ''' <summary>
    ''' Ticks and the exhausted flag are not touched, so a hint hidden without being exhausted can
    ''' be shown again.
    ''' </summary>
    Private Sub HideAbility()
        _callout.SetVisible(False)
        _target = Nothing
        _activeAbility = Nothing
    End Sub

    Friend Function TryCastOnTarget(ByVal tick As Integer, ByVal bdy As Rectangle, ByVal camera As Camera2,
                   ByVal target As SpaceObject) As Boolean
        ' First, a pending unit command for this target's config becomes a point marker at the
        ' target's projected position within the full bdy. Aligned AnchoredParts get no marker,
        ' only the first matching command is used, and each call adds another marker until
        ' ClearPointCommands empties the list.
        For i = 0 To _unitCommands.Count - 1
            If _unitCommands(i).Unit Is target.GetDefinitionData() Then
                If TypeOf target Is AnchoredPart AndAlso CType(target, AnchoredPart).IsAligned() Then Exit For
                TryQueuePointCommand(camera, target.GetPosition(), _unitCommands(i).Kind, bdy)
                Exit For
            End If
        Next

        ' Returns True only when it shows one of the target's own abilities. It returns False in
        ' all other cases, including when it shows a queued hint.
        Dim rect = ShrinkBounds(bdy)
        Dim loc As Vector3
        If HasActiveAbility() Then
            ' Keeps the callout pointer on its target as the camera or the target moves.
            If target Is _target Then
                loc = camera.Project(target.GetPosition())
                _callout.SetTargetVector(New Vector2(loc.X, loc.Y))
            End If
            ' While a Manual or Automatic hint shows, nothing here can replace it. Only a Timed
            ' hint lets the code go on, and that hint is hidden if its target has left the full
            ' bounds.
            If _activeAbility.Kind = AbilityType.Automatic Then Return False
            If _activeAbility.Kind = AbilityType.Manual Then Return False

            If _target IsNot Nothing AndAlso Not IsOnScreen(bdy, camera, _target) Then HideAbility()
        End If
        ' A target whose config owns no abilities also stops the queue from being served in this
        ' call, even for ownerless hints.
        If target.GetDefinitionData().Abilities.Count = 0 Then Return False

        If _queuedAbilities.Count > 0 Then
            For id = 0 To _queuedAbilities.Count - 1
                ' At most one queued hint is shown per call, and it is removed from the queue. An
                ' owned hint whose target is outside the shrunk bounds stays queued for a later
                ' call.
                If _queuedAbilities(id)._owner Is target.GetDefinitionData() Then
                    If IsOnScreen(rect, camera, target) Then
                        loc = camera.Project(target.GetPosition())
                        Dim ability = _queuedAbilities(id)
                        _queuedAbilities.RemoveAt(id)
                        ShowAbility(tick, ability, New Vector2(loc.X, loc.Y), target)
                        Return False
                    End If
                ElseIf _queuedAbilities(id)._owner Is Nothing Then
                    Dim ability = _queuedAbilities(id)
                    _queuedAbilities.RemoveAt(id)
                    ShowAbility(tick, ability, Nothing, Nothing)
                    Return False
                End If
            Next
        End If

        ' Picks the first ability in the config's list, in LoadAbilities order, that is not
        ' exhausted, not Manual and within the stage. It must also find either no hint showing, or
        ' a Timed hint showing while the candidate is not Timed. So a non-Timed hint can take over
        ' from a Timed one, but Timed hints never replace each other.
        Dim id2 As Integer = 0
        While id2 < target.GetDefinitionData().Abilities.Count
            If Not target.GetDefinitionData().Abilities(id2).IsExhausted() AndAlso
               target.GetDefinitionData().Abilities(id2).Kind <> AbilityType.Manual AndAlso
               target.GetDefinitionData().Abilities(id2).GetTier() <= _progress AndAlso
               (_activeAbility Is Nothing OrElse
                (_activeAbility.Kind = AbilityType.Timed AndAlso
                 target.GetDefinitionData().Abilities(id2).Kind <> AbilityType.Timed)) Then Exit While
            id2 += 1
        End While
        ' The loop reached Count, so no ability was eligible.
        If id2 >= target.GetDefinitionData().Abilities.Count Then Return False
        ' The target must lie inside the shrunk bounds, a smaller area than the full bdy used to
        ' keep a shown hint visible.
        If Not IsOnScreen(rect, camera, target) Then Return False
        loc = camera.Project(target.GetPosition())
        ShowAbility(tick, target.GetDefinitionData().Abilities(id2), New Vector2(loc.X, loc.Y), target)
        Return True
    End Function

    Private Function IsOnScreen(ByVal rect As Rectangle, ByVal camera As Camera2,
                         ByVal target As SpaceObject) As Boolean

        ' A position outside the camera frustum fails here even if its projection would land in
        ' rect.
        If camera.GetFrustum().Contains(target.GetPosition()) <> ContainmentType.Contains Then Return False

        Dim o = camera.Project(target.GetPosition())
        ' The edges of rect count as on screen.
        If o.X < rect.Left OrElse o.Y < rect.Top OrElse
           o.X > rect.Right OrElse o.Y > rect.Bottom Then _
            Return False
        Return True
    End Function

    '=============================================================================

    Private Function IsButtonReleased(ByVal cpad As GamePadState,
                         ByVal oldcpad As GamePadState,
                         ByVal button As Buttons) As Boolean
        ' True only on the update where a button goes from down in the old state to up in the new
        ' one.
        Return (cpad.IsButtonUp(button) AndAlso oldcpad.IsButtonDown(button))
    End Function

    Friend Sub DrawCastCursor(ByVal rect As Rectangle, ByVal camera As Camera2,
                   ByVal spriteBatch As SpriteBatch)
        If Not HasActiveAbility() Then Exit Sub
        If Not _callout.IsVisible() Then Exit Sub

        ' Hiding may happen here, so the two checks are repeated before anything is drawn.
        If _target IsNot Nothing AndAlso Not IsOnScreen(rect, camera, _target) Then HideAbility()
        If Not HasActiveAbility() Then Exit Sub
        If Not _callout.IsVisible() Then Exit Sub
        ' Places the callout's right edge a quarter width in from the left and its bottom a
        ' quarter height above the bottom. With rect 0,0,1280,720 and an outer size of 300x100,
        ' left is 20 and top is 440.
        _callout.SetLeft(rect.Left - _callout.GetOuterWidth() + rect.Width \ 4)
        _callout.SetTop(rect.Bottom - _callout.GetOuterHeight() - rect.Height \ 4)

        ' Clamps the callout so it never starts left of rect or ends below it.
        If _callout.GetLeft() < rect.Left Then _callout.SetLeft(rect.Left)
        If _callout.GetTop() + _callout.GetOuterHeight() > rect.Bottom Then _
            _callout.SetTop(rect.Bottom - _callout.GetOuterHeight())
        ' Timed hints, and callouts for which ContainsTarget is true, are pinned to the
        ' bottom-left corner instead.
        If _activeAbility.Kind = AbilityType.Timed OrElse _callout.ContainsTarget() Then
            _callout.SetLeft(rect.Left)
            _callout.SetTop(rect.Bottom - _callout.GetOuterHeight())
        End If
        _callout.Draw(_host.GetGame(), spriteBatch)

        If _activeAbility.Icon IsNot Nothing Then
            Dim r = _callout.GetBounds()
            ' The icon goes just under the measured text, in the height ShowAbility added to the
            ' bounds.
            spriteBatch.Draw(_activeAbility.Icon, New Vector2(r.X, r.Y + _callout.MeasureText().Y),
                             Color.White)
        End If

        ' One tick per draw of a visible hint. A Timed hint becomes exhausted on its 2400th draw,
        ' and ResolveCast then hides it.
        _activeAbility.Tick()
    End Sub
#Region "BringupData"
    ''' <summary>
    ''' Selects which marker texture DrawPointCommands draws for a point command.
    ''' </summary>
    Friend Enum AbilityKind As Byte
        destroy = 0
        [GoTo] = 1
        shootAtCloseRange = 2
        stealEnergy = 3
    End Enum
    ''' <summary>
    ''' Only Manual abilities are never offered from a target's own list; they show when queued.
    ''' Timed ones run for 2400 ticks.
    ''' </summary>
    Friend Enum AbilityType
        Manual
        Automatic
        Timed
    End Enum
    ''' <summary>
    ''' The slot of each tutorial hint in _abilities. Orbiters, AnchoredParts and DestroyNest take
    ''' the only slots owned by the kinds the tutorial suggests with them (SpawnKind15, 07 and 13).
    ''' SpendEnergy and CaptureSystem are queued together on every update, and tiers 2 and 3 show
    ''' them in that order. The other slots are Manual tier -1 slots, owned by SpawnKind05 for the unit
    ''' hints and by SpawnKind02 otherwise.
    ''' None is an ownerless slot (20 to 22): a queued ownerless hint shows with no target, and
    ''' ResolveCast and DrawCastCursor need one.
    ''' </summary>
    Friend Enum HintId
        ''' <summary>
        ''' These values index _abilities through CByte, so each one must stay below 48.
        ''' </summary>
        HealAcrossTethers = 1
        NestLost = 4
        UnitsReady = 6
        BuyFirstUnit = 7
        SpendEnergy = 8
        NestLimit = 9
        RivalWarning = 10
        LastRival = 11
        DestroyNest = 24
        AnchoredParts = 27
        CaptureSystem = 31
        Orbiters = 32
    End Enum
#End Region
#Region "FieldData"
    Friend NotInheritable Class Ability
        Friend Kind As AbilityType
        Friend Icon As Texture2D
        Friend Tooltip As String
        ''' <summary>
        ''' Counts DrawCastCursor draws while the hint is shown, and only Reset clears it.
        ''' </summary>
        Private _ticks As UInteger
        ''' <summary>
        ''' The config this hint belongs to. Nothing makes the hint ownerless.
        ''' </summary>
        Friend _owner As EmitterConfig
        Friend _slotIndex As Integer
        Private _exhausted As Boolean
        ''' <summary>
        ''' The stage the hint needs, where -1 means any stage.
        ''' </summary>
        Private _tier As Integer

        Friend Sub New(ByVal _uType As AbilityType, ByVal _UpgradeNotifyId As Integer,
                       ByVal _text As String, ByVal _iconTex As Texture2D,
                       ByVal _config As EmitterConfig)
            Kind = _uType
            Tooltip = _text
            Icon = _iconTex
            _tier = _UpgradeNotifyId
            _owner = _config
            ' Constructing an Ability with an owner adds it to that config's list, so a second
            ' LoadAbilities call would add a second set alongside the first.
            If _owner IsNot Nothing Then _owner.Abilities.Add(Me)
        End Sub

        Friend Function IsFullyCharged() As Boolean
            ' Timed hints count as charged from 2400 ticks onward, and all others from their first
            ' tick.
            Select Case Kind
                Case AbilityType.Timed : Return (_ticks >= 2400UI)
                Case AbilityType.Manual, AbilityType.Automatic : Return (_ticks <> 0UI)
                Case Else : Return (_ticks <> 0UI)
            End Select
        End Function

        Friend Function IsExhausted() As Boolean
            Return _exhausted
        End Function

        Friend Sub SetExhausted(ByVal b As Boolean)
            _exhausted = b
        End Sub

        Friend Sub Reset()
            ' Tier and owner are kept, and only the per-run state is cleared.
            _ticks = 0UI : _exhausted = False
        End Sub

        Friend Sub Tick()
            _ticks += 1UI
            Select Case Kind
                ' Once the count reaches 2400, a Timed hint stays exhausted until Reset.
                Case AbilityType.Timed : _exhausted = (_ticks >= 2400UI)
            End Select
        End Sub

        Friend Function GetTier() As Integer
            Return _tier
        End Function
    End Class
#End Region
#Region "Input"
    ''' <summary>
    ''' A pooled record of a command kind waiting for a unit config. Activated fills its fields from
    ''' the arguments given to Obtain.
    ''' </summary>
    Friend NotInheritable Class PendingUnitCommand : Inherits PooledItem(Of PendingUnitCommand)

        Friend Unit As EmitterConfig
        Friend Kind As AbilityKind

        Friend Shared Function Create(ByVal _unit As EmitterConfig,
                                   ByVal _arrowType As AbilityKind) As PendingUnitCommand
            Return Obtain(_unit, _arrowType)
        End Function

        Public Overrides Sub Activated(ByVal ParamArray Args() As Object)
            ' Arguments are read by position, unit at 0 and kind at 1, the same order Create and
            ' QueueUnitCommand pass to Obtain.
            Unit = CType(Args(0), EmitterConfig)
            Kind = DirectCast(Args(1), AbilityKind)
        End Sub

    End Class

    ''' <summary>
    ''' A pooled screen-space marker, holding a projected position and a kind.
    ''' </summary>
    Friend NotInheritable Class PendingPointCommand : Inherits PooledItem(Of PendingPointCommand)
        Friend Position As Vector2
        Friend Kind As AbilityKind

        Friend Shared Function Create(ByVal _p As Vector2,
                                   ByVal _arrowType As AbilityKind) As PendingPointCommand
            Return Obtain(_p, _arrowType)
        End Function

        Public Overrides Sub Activated(ByVal ParamArray Args() As Object)
            ' Position at 0 and kind at 1, matching the order used by Create and
            ' TryQueuePointCommand.
            Position = CType(Args(0), Vector2)
            Kind = DirectCast(Args(1), AbilityKind)
        End Sub

    End Class
#End Region
End Class
