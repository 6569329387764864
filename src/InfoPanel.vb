''' <summary>
''' A menu screen, set in the host's menu font 2 points smaller, that lists one option per
''' achievement name and then a final option. Choosing that final option returns the scene
''' controller to Root mode. Any other choice gets only the base handling.
''' </summary>
Friend NotInheritable Class InfoPanel
    Inherits MenuScreen

    Friend Sub New(ByVal host As GameHost, ByVal context As DrawContext)
        MyBase.New(host, context, host.MenuFont, host.MenuFontSize - 2.0F)
        _title = StringResolver.Lookup(1016161013)
        For i As Integer = 0 To AchievementData.Achievements.Length - 1
            _options.Add(AchievementData.Achievements(i).GetName())
        Next
        _options.Add(StringResolver.Lookup(1016147993))
    End Sub

    Friend Overrides Sub Update()
        MyBase.Update()
    End Sub

    Protected Overrides Sub OnSelect()
        MyBase.OnSelect()
        If ClampSelectedIndex() = _options.Count - 1 Then
            _input.GetSceneController().SetMode(SceneController.Mode.Root)
        End If
    End Sub
End Class
