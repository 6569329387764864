''' <summary>
''' Counts down the delays between the shots of a burst and between bursts.
''' </summary>
Friend NotInheritable Class BurstCooldown

    Private _burstLength As Integer
    Private _shotCount As Integer
    Private _shotDelay As Integer
    ''' <summary>
    ''' Ticks left before IsReady. It starts at 0, so a new instance is ready at once.
    ''' </summary>
    Private _cooldown As Integer
    Private _burstDelay As Integer
    Private _manual As Boolean

    Friend Sub New(ByVal burstLength As Integer, ByVal shotDelay As Integer, ByVal burstDelay As Integer, ByVal manual As Boolean)
        Me._burstLength = burstLength
        Me._shotDelay = shotDelay
        Me._burstDelay = burstDelay
        Me._manual = manual
    End Sub

    Friend Function IsReady() As Boolean
        Return Me._cooldown = 0
    End Function

    Friend Sub AdvanceBurst()
        Me._shotCount += 1
        ' Every burstLength-th shot waits burstDelay instead of shotDelay and restarts the count.
        If Me._shotCount = Me._burstLength Then
            Me._cooldown = Me._burstDelay
            Me._shotCount = 0
            Return
        End If
        Me._cooldown = Me._shotDelay
    End Sub

    Friend Sub Tick()
        If Me._cooldown > 0 Then
            Me._cooldown -= 1
            Return
        End If
        ' Automatic mode starts the next wait and spends one tick of it now. With (8, 5, 120),
        ' IsReady comes true every 5 ticks, and after every 8th advance only after 120.
        If Not Me._manual Then
            Me.AdvanceBurst()
            Me._cooldown -= 1
        End If
    End Sub

End Class
