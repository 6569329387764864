' Plays XACT cues through an AudioEngine and its wave and sound banks, and tracks each started
' sound so it can be paused, resumed, stopped and cleaned up. Initialize must run first: most
' public methods throw until it has, while Update just returns. Plain cues go into one list.
' Positioned sounds become a group holding one cue per listener, which Update keeps re-positioning
' until the group's first cue stops, then disposes and queues for reuse. Category volumes are kept
' as percentages and sent to the engine multiplied by the master percentage.
Imports Microsoft.Xna.Framework
Imports Microsoft.Xna.Framework.Audio

Public NotInheritable Class AudioManager
	Private _engine As AudioEngine
	Private _waveBank As WaveBank
	Private _soundBank As SoundBank
	''' <summary>
	''' Cues started by PlayCue; Update disposes and removes each one once it reports stopped.
	''' </summary>
	Private _cues As New List(Of Cue)
	''' <summary>
	''' Groups from PlayCueAt, whose cue at index i is positioned for listener i.
	''' </summary>
	Private _cueGroups As New List(Of CueGroup)
	''' <summary>
	''' Disposed groups waiting for reuse by PlayCueAt, which gives them a new cue list and emitter.
	''' </summary>
	Private _freeGroups As New Queue(Of CueGroup)
	Private _categories As New Dictionary(Of String, AudioCategory)
	''' <summary>
	''' Per-category percentage, added at 100 together with the category's entry in _categories.
	''' </summary>
	Private _categoryVolumes As New Dictionary(Of AudioCategory, Single)
	Private _masterVolume As Single = 1.0F
	Private _listeners As New List(Of AudioListener)
	Private _initialized As Boolean

	Public Sub New()
		' Master volume starts at 50 and new categories at 100, both as percentages. SetVolume
		' receives their product scaled to an amplitude, for example 100 * 50 / 10000 = 0.5.
		Me._masterVolume = 50.0F
	End Sub

	Public Function GetMasterVolume() As Single
		Return Me._masterVolume
	End Function

	Public Sub SetMasterVolume(ByVal volume As Single)
		Me._masterVolume = volume
		' Only categories already cached in _categories receive the new product.
		Me.UpdateVolumes()
	End Sub

	Public Function GetListeners() As List(Of AudioListener)
		Return Me._listeners
	End Function

	Public Function IsInUse() As Boolean
		' Reads both banks, so Initialize must have run, since the banks are Nothing before it.
		Return Me._soundBank.IsInUse OrElse Me._waveBank.IsInUse
	End Function

	Public Function IsInitialized() As Boolean
		Return Me._initialized
	End Function

	Public Sub Initialize(ByVal settingsFile As String, ByVal waveBankFile As String, ByVal soundBankFile As String)
		' Both banks are constructed against the engine, so the engine is created first.
		Me._engine = New AudioEngine(settingsFile)
		Me._waveBank = New WaveBank(Me._engine, waveBankFile)
		Me._soundBank = New SoundBank(Me._engine, soundBankFile)
		Me._initialized = True
	End Sub

	Public Sub Update()
		If Not Me._initialized Then Return

		' Walking backward lets RemoveAt shift later items without skipping any; with three cues
		' where index 1 has stopped, index 0 is still visited next.
		For index = Me._cues.Count - 1 To 0 Step -1
			If Me._cues(index).IsStopped Then
				Me._cues(index).Dispose()
				Me._cues.RemoveAt(index)
			End If
		Next

		For index = Me._cueGroups.Count - 1 To 0 Step -1
			Dim group As CueGroup = Me._cueGroups(index)
			' A group counts as finished when its first cue stops; PlayCueAt only creates groups
			' while listeners exist, so index 0 is present.
			If group._cues(0).IsStopped Then
				group.Dispose()
				Me._freeGroups.Enqueue(group)
				Me._cueGroups.RemoveAt(index)
			Else
				' Groups still playing are re-positioned on every update, so moving listeners and
				' emitters are followed.
				Me.ApplyListeners(group)
			End If
		Next
		' The engine updates after disposal and the 3D changes, so it sees this frame's state.
		Me._engine.Update()
	End Sub

	Private Sub ApplyListeners(ByVal group As CueGroup)
		For index = 0 To Me._listeners.Count - 1
			' The count check skips listeners added after the group was built, since they have no
			' cue; a NaN X on either the listener or the emitter also skips that pair.
			If index < group._cues.Count AndAlso Not Single.IsNaN(Me._listeners(index).Position.X) AndAlso Not Single.IsNaN(group._emitter.Position.X) Then group._cues(index).Apply3D(Me._listeners(index), group._emitter)
		Next
	End Sub

	Private Sub UpdateVolumes()
		For Each entry As KeyValuePair(Of String, AudioCategory) In Me._categories
			Try
				' A failure on one category is swallowed so the remaining categories still get
				' their volume.
				entry.Value.SetVolume(Me._categoryVolumes(entry.Value) * Me._masterVolume / 10000.0F)
			Catch
			End Try
		Next
	End Sub

	Public Sub SetGlobalVariable(ByVal name As String, ByVal value As Single)
		Me._engine.SetGlobalVariable(name, value)
	End Sub

	Public Function GetGlobalVariable(ByVal name As String) As Single
		Return Me._engine.GetGlobalVariable(name)
	End Function

	Public Sub PauseAll()
		For index = 0 To Me._cues.Count - 1
			Me._cues(index).Pause()
		Next

		For index = 0 To Me._cueGroups.Count - 1
			Me._cueGroups(index).Pause()
		Next
	End Sub

	Public Sub ResumeAll()
		For index = 0 To Me._cues.Count - 1
			Me._cues(index).Resume()
		Next

		For index = 0 To Me._cueGroups.Count - 1
			Me._cueGroups(index).Resume()
		Next
	End Sub

	Public Sub StopAll(ByVal options As AudioStopOptions)
		For index = 0 To Me._cues.Count - 1
			Me._cues(index).[Stop](options)
		Next

		For index = 0 To Me._cueGroups.Count - 1
			Me._cueGroups(index).[Stop](options)
		Next
	End Sub

	Public Sub PrepareCategories(ByVal names As String())
		If Not Me._initialized Then Throw New Exception(StringResolver.Lookup(1016174472))

		' Each lookup caches a missing category at 100 percent, and the volumes are then applied
		' to all cached categories at once.
		For index = 0 To names.Length - 1
			Me.GetCategory(names(index))
		Next
		Me.UpdateVolumes()
	End Sub

	Public Function PlayCue(ByVal cueName As String, ByVal parameters As AudioParameter()) As SoundHandle
		Return Me.PlayCue(Me._soundBank.GetCue(cueName), parameters)
	End Function

	Public Function PlayCue(ByVal sound As Cue, ByVal parameters As AudioParameter()) As SoundHandle
		If Not Me._initialized Then Throw New Exception(StringResolver.Lookup(1016174472))

		' Parameters go on before Play so the cue starts with them.
		For index = 0 To parameters.Length - 1
			parameters(index).Apply(sound)
		Next

		sound.Play()
		' Kept so that Update can dispose the cue once it stops.
		Me._cues.Add(sound)
		Return New SoundHandle(sound)
	End Function

	Public Function PlayCueNearListener(ByVal cueName As String, ByVal emitter As AudioEmitter, ByVal range As Single, ByVal ParamArray parameters As AudioParameter()) As SoundHandle
		For index = 0 To Me._listeners.Count - 1
			' Squared distances are compared against range * range, so no square root is needed.
			' With range 10, the cue plays for a listener 8 units away (64 <= 100) but not for one
			' 11 away (121 > 100). With no listener in range, or none at all, the result is
			' Nothing.
			Dim distanceSquared As Single = Vector3.DistanceSquared(emitter.Position, Me._listeners(index).Position)
			If distanceSquared <= range * range Then Return Me.PlayCueAt(cueName, emitter, parameters)
		Next

		Return Nothing
	End Function

	Public Function PlayCueAt(ByVal cueName As String, ByVal emitter As AudioEmitter, ByVal ParamArray parameters As AudioParameter()) As SoundHandle
		' With no listeners there is nothing to position against, so a plain cue is played
		' instead, with an empty parameter array in place of the given one.
		If Me._listeners.Count = 0 Then Return Me.PlayCue(cueName, New AudioParameter(-1) {})
		If Not Me._initialized Then Throw New Exception(StringResolver.Lookup(1016174472))

		' Apply3D takes a single listener, so each listener needs its own cue of the same name.
		Dim groupCues As New List(Of Cue)(Me._listeners.Count)

		For index = 0 To Me._listeners.Count - 1
			Dim sound As Cue

			Try
				sound = Me._soundBank.GetCue(cueName)
			Catch ex As IndexOutOfRangeException
				Return Nothing
			End Try

			For parameterIndex = 0 To parameters.Length - 1
				parameters(parameterIndex).Apply(sound)
			Next

			Try
				groupCues.Add(sound)
			Catch
				Return Nothing
			End Try
		Next

		Dim group As CueGroup
		' A reused group takes the new cue list and emitter in place of its old ones.
		If (Me._freeGroups.Count > 0) Then
			group = Me._freeGroups.Dequeue()
			group._cues = groupCues
			group._emitter = emitter
		Else
			group = New CueGroup(groupCues, emitter)
		End If

		' 3D settings are applied before Play so the cues start at the emitter's position.
		Me.ApplyListeners(group)
		group.Play()
		Me._cueGroups.Add(group)
		Return New SoundHandle(group)
	End Function

	Public Function GetCue(ByVal cueName As String) As Cue
		If Not Me._initialized Then Throw New Exception(StringResolver.Lookup(1016174472))
		Return Me._soundBank.GetCue(cueName)
	End Function

	Public Function GetCategory(ByVal name As String) As AudioCategory
		If Not Me._initialized Then Throw New Exception(StringResolver.Lookup(1016174472))

		' Names are cached on first lookup, so a repeated name returns the same category and never
		' re-adds its volume entry.
		If Me._categories.ContainsKey(name) Then Return Me._categories(name)
		Dim category As AudioCategory = Me._engine.GetCategory(name)
		Me._categories.Add(name, category)
		Me._categoryVolumes.Add(category, 100.0F)
		Return category
	End Function

	Public Sub StopCategory(ByVal name As String, ByVal options As AudioStopOptions)
		If Not Me._initialized Then Throw New Exception(StringResolver.Lookup(1016174472))
		Me.GetCategory(name).[Stop](options)
	End Sub

	Public Sub PauseCategory(ByVal name As String)
		If Not Me._initialized Then Throw New Exception(StringResolver.Lookup(1016174472))
		Me.GetCategory(name).Pause()
	End Sub

	Public Sub ResumeCategory(ByVal name As String)
		If Not Me._initialized Then Throw New Exception(StringResolver.Lookup(1016174472))
		Me.GetCategory(name).Resume()
	End Sub

	Public Sub SetCategoryVolume(ByVal name As String, ByVal volume As Single)
		If Not Me._initialized Then Throw New Exception(StringResolver.Lookup(1016174472))
		Dim category As AudioCategory = Me.GetCategory(name)
		' The percentage is stored so later master-volume changes can recompute from it; 80 with
		' master 50 sends 80 * 50 / 10000 = 0.4.
		Me._categoryVolumes(category) = volume
		category.SetVolume(volume * Me._masterVolume / 10000.0F)
	End Sub

End Class
