' Provides a menu of camera subjects and turns the selected one into a position and viewing
' distance for an orbiting camera. PopulateTargetNames fills the options. FindTarget maps the
' current selection to a point while setting _cameraDistance and _hasTarget. GetLeadPosition
' places the camera around that point, so FindTarget's side effects feed both the distance used
' there and HasTarget. Choosing the last option returns the scene controller to its root mode.
Imports Microsoft.Xna.Framework

Friend NotInheritable Class TargetTracker
    Inherits MenuScreen

    ''' <summary>
    ''' True only when FindTarget resolved the selection itself; the ship and origin fallbacks leave
    ''' it false.
    ''' </summary>
    Private _hasTarget As Boolean
    Private _cameraDistance As Single = 512

    Friend Sub New(ByVal host As GameHost, ByVal context As DrawContext)
        MyBase.New(host, context, host.MenuFont, host.MenuFontSize)
        _title = StringResolver.Lookup(1016147446)
    End Sub

    Friend Overrides Sub Update()
        MyBase.Update()
    End Sub

    ''' <summary>
    ''' Seven fixed options come first, then one for each entity type of which the player holds a
    ''' positive item total. The closing option always comes last, which OnSelect relies on.
    ''' </summary>
    Friend Sub PopulateTargetNames()
        _options.Clear()
        _options.Add(StringResolver.Lookup(1016147361))
        _options.Add(StringResolver.Lookup(1016147380))
        _options.Add(StringResolver.Lookup(1016144369))
        _options.Add(StringResolver.Lookup(1016147273))
        _options.Add(StringResolver.Lookup(1016147292))
        _options.Add(StringResolver.Lookup(1016147283))
        _options.Add(StringResolver.Lookup(1016147298))
        If _hostScreen.Map.GetPlayer() IsNot Nothing Then
            For typeIndex As Integer = 0 To SpawnData.EntityTypes.Length - 1
                If _hostScreen.Map.GetPlayer().GetItemTotal(SpawnData.EntityTypes(typeIndex)) > 0.0F Then
                    _options.Add(SpawnData.EntityTypes(typeIndex).GetName())
                End If
            Next
        End If
        _options.Add(StringResolver.Lookup(1016147993))
    End Sub

    Protected Overrides Sub OnSelect()
        MyBase.OnSelect()
        If ClampSelectedIndex() = _options.Count - 1 Then
            _input.GetSceneController().SetMode(SceneController.Mode.Root)
        End If
    End Sub

    Friend Function GetLeadPosition() As Vector3
        ' Circles the target once every 4π ≈ 12.6 seconds of real time, turning at 0.5 radians per
        ' second about Y. At time zero Vector3.Forward is (0, 0, -1), so the result is target +
        ' (0, 0, _cameraDistance).
        Return FindTarget() - Vector3.TransformNormal(Vector3.Forward, Matrix.CreateRotationY(CSng(_hostScreen.GetGame().GetDrawTime().TotalRealTime.TotalSeconds) * 0.5F)) * _cameraDistance
    End Function

    Friend Function FindTarget() As Vector3
        _hasTarget = False
        Dim key As String = GetSelectedOption()
        If key IsNot Nothing Then
            ' The name-to-case table is built once and kept in shared state. Only the first six
            ' fixed options are in it, so the seventh option and the entity-type names go to the
            ' Else branch.
            If NameIndexCache.EffectIndices Is Nothing Then
                Dim buttons As New Dictionary(Of String, Integer)(6)
                buttons.Add(StringResolver.Lookup(1016147361), 0)
                buttons.Add(StringResolver.Lookup(1016147380), 1)
                buttons.Add(StringResolver.Lookup(1016144369), 2)
                buttons.Add(StringResolver.Lookup(1016147273), 3)
                buttons.Add(StringResolver.Lookup(1016147292), 4)
                buttons.Add(StringResolver.Lookup(1016147283), 5)
                NameIndexCache.EffectIndices = buttons
            End If
            Dim idx As Integer
            If NameIndexCache.EffectIndices.TryGetValue(key, idx) Then
                Select Case idx
                    Case 0
                        _cameraDistance = 1024
                        _hasTarget = True
                        Return New Vector3(1.0E+06F, 1.0E+06F, 1.0E+06F)
                    Case 1
                        _cameraDistance = 1024
                        ' If the count is positive but enumeration yields nothing, control falls
                        ' out of the Select to the ship fallback. With no active fragments, the
                        ' origin is returned with _hasTarget left false.
                        If _hostScreen.Map.Fragments.GetActiveCount() > 0 Then
                            For Each mobile As Seeker In _hostScreen.Map.Fragments.GetParticles()
                                _hasTarget = True
                                Return mobile.GetPosition()
                            Next
                        Else
                            Return Vector3.Zero
                        End If
                    Case 2
                        _cameraDistance = _hostScreen.Map.Core.GetRadius() * 4
                        _hasTarget = True
                        Return Vector3.Zero
                    Case 3, 4
                        For area As Integer = _hostScreen.Map.StarSystems.GetFirstIndex() To _hostScreen.Map.StarSystems.GetLastIndex()
                            If _hostScreen.Map.StarSystems.GetAt(area) IsNot Nothing Then
                                ' Cases 3 and 4 share the search for the first non-null star
                                ' system and tell themselves apart by option text rather than by
                                ' idx.
                                If GetSelectedOption() = StringResolver.Lookup(1016147273) Then
                                    _cameraDistance = _hostScreen.Map.StarSystems.GetAt(area).GetAverageSize() * 2.5F
                                Else
                                    _cameraDistance = _hostScreen.Map.StarSystems.GetAt(area)._mapField.GetRadius() * 4
                                End If
                                _hasTarget = True
                                Return _hostScreen.Map.StarSystems.GetAt(area).GetPosition()
                            End If
                        Next
                    Case 5
                        For area As Integer = _hostScreen.Map.StarSystems.GetFirstIndex() To _hostScreen.Map.StarSystems.GetLastIndex()
                            If _hostScreen.Map.StarSystems.GetAt(area) IsNot Nothing Then
                                ' Returns on the first component of the first star system that has
                                ' any; systems without components are passed over.
                                For collision As Integer = _hostScreen.Map.StarSystems.GetAt(area)._components.GetFirstIndex() To _hostScreen.Map.StarSystems.GetAt(area)._components.GetLastIndex()
                                    _cameraDistance = _hostScreen.Map.StarSystems.GetAt(area)._components.GetAt(collision).GetTether().Radius * 5
                                    _hasTarget = True
                                    Return _hostScreen.Map.StarSystems.GetAt(area)._components.GetAt(collision).GetPosition()
                                Next
                            End If
                        Next
                End Select
            Else
                For typeIndex As Integer = 0 To SpawnData.EntityTypes.Length - 1
                    If GetSelectedOption() = SpawnData.EntityTypes(typeIndex).GetName() Then
                        Dim entityList As IList(Of SpaceObject) = _hostScreen.Map.Entities.GetOfKind(SpawnData.EntityTypes(typeIndex))
                        If entityList.Count > 0 Then
                            ' Only the first entity of the kind is framed, at twice its
                            ' world-space bounds radius.
                            _cameraDistance = entityList(0).GetModelInstance().GetBounds().GetWorldRadius() * 2
                            _hasTarget = True
                            Return entityList(0).GetPosition()
                        End If
                    End If
                Next
            End If
        End If
        ' Fallbacks: the player's ship at twice its bounds radius, otherwise the origin at twice
        ' the core's radius.
        If _input.GetShip() IsNot Nothing Then
            _cameraDistance = _input.GetShip().GetModelInstance().GetBounds().GetWorldRadius() * 2
            Return _input.GetShip().GetPosition()
        End If
        _cameraDistance = _hostScreen.Map.Core.GetRadius() * 2
        Return Vector3.Zero
    End Function

    Friend Function HasTarget() As Boolean
        Return _hasTarget
    End Function
End Class
