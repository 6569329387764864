' Drives one controller's two motors in two stages. Vibrate sets the first levels at once, stores
' the second pair, then resets and starts the timer with the given duration. When the timer raises
' its elapsed event, OnTimerElapsed writes the stored pair, so passing zeros as the second pair
' stops the motors after the duration. IsVibrating reports the timer's running state, not the
' motors' levels.
Imports Microsoft.Xna.Framework
Imports Microsoft.Xna.Framework.Input
Imports Alneren.XNA.Timers

''' <summary>
''' Vibrates a game pad for a while and then switches to a second vibration level.
''' </summary>
Friend NotInheritable Class GamePadVibration

    Private _playerIndex As PlayerIndex
    Private _afterLeft As Single
    Private _afterRight As Single
    Private _timer As RestartableTimer

    Public Sub New(ByVal index As PlayerIndex)
        Me._timer = New RestartableTimer()
        Me._timer.AddElapsedHandler(New CRepeatingTimer.TimerEventHandler(AddressOf Me.OnTimerElapsed))
        Me._playerIndex = index
    End Sub

    Protected Overrides Sub Finalize()
        Try
            Me._timer.RemoveElapsedHandler(New CRepeatingTimer.TimerEventHandler(AddressOf Me.OnTimerElapsed))
            Me._timer = Nothing
        Finally
            MyBase.Finalize()
        End Try
    End Sub

    Public Function GetPlayerIndex() As PlayerIndex
        Return Me._playerIndex
    End Function

    Private Sub OnTimerElapsed(ByVal sender As Object, ByVal e As CRepeatingTimer.TimerEventArgs)
        GamePad.SetVibration(Me._playerIndex, Me._afterLeft, Me._afterRight)
    End Sub

    Public Sub Vibrate(ByVal leftMotor As Single, ByVal rightMotor As Single, ByVal duration As Integer, ByVal afterLeft As Single, ByVal afterRight As Single)
        Me._afterLeft = afterLeft
        Me._afterRight = afterRight
        GamePad.SetVibration(Me._playerIndex, leftMotor, rightMotor)
        Me._timer.Reset()
        Me._timer.SetInterval(duration)
        Me._timer.Start()
    End Sub

    Public Function IsVibrating() As Boolean
        ' _timer is Nothing only after the finalizer has detached the handler, and then it reports
        ' False.
        If Me._timer Is Nothing Then
            Return False
        End If
        Return Me._timer.GetState() = CRepeatingTimer.TimerState.Running
    End Function

End Class
