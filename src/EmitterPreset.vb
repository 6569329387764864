''' <summary>
''' Holds one set of tuning values (speed, lifetime, spread, damping, weight, fade) under a fixed
''' name, plus a shared table of six ready-made sets; only Name is read-only.
''' </summary>
Friend NotInheritable Class EmitterPreset

    Public ReadOnly Name As String
    Public Speed As Single
    Public Lifetime As Single
    Public Spread As Single
    Public Damping As Single
    Public Weight As Single
    Public Fade As Single

    Public Sub New(ByVal presetName As String, ByVal speedValue As Single, ByVal lifetimeValue As Single, _
            ByVal spreadValue As Single, ByVal dampingValue As Single, ByVal weightValue As Single, ByVal fadeValue As Single)
        Name = presetName
        Speed = speedValue
        Lifetime = lifetimeValue
        Spread = spreadValue
        Damping = dampingValue
        Weight = weightValue
        Fade = fadeValue
    End Sub

    ''' <summary>
    ''' Shared and mutable: any code can replace entries or change their fields, and every reader
    ''' sees the change. All six names are empty, so the names don't tell the entries apart.
    ''' </summary>
    Public Shared Presets As EmitterPreset() = New EmitterPreset() { _
        New EmitterPreset("", 0.25F, 4.0F, 1.25F, 1.0F, 1.0F, 1.0F), _
        New EmitterPreset("", 0.0F, 3.0F, 1.0F, 1.0F, 1.0F, 1.0F), _
        New EmitterPreset("", 0.5F, 8.0F, 2.0F, 1.0F, 0.0F, 1.0F), _
        New EmitterPreset("", 0.25F, 4.0F, 2.0F, 1.0F, 2.0F, 0.0F), _
        New EmitterPreset("", 0.0F, 2.0F, 1.0F, 0.1F, 1.0F, 1.0F), _
        New EmitterPreset("", 0.5F, 2.0F, 1.0F, 1.0F, 1.0F, 1.0F)}

End Class
