' A full-window overlay that is drawn only while its timer runs. It raises Tick each time the
' timer elapses and then resets the timer, so it keeps repeating. Start reads Interval, which must
' be set before Start to take effect.
Imports Microsoft.Xna.Framework
Imports Microsoft.Xna.Framework.Graphics
Imports Alneren.XNA.Timers

Friend NotInheritable Class RepeatingTexture

#Region "Vars"

    Private main As DebugDrawGame
    Public Texture As Texture2D
    Private timerVariable As CRepeatingTimer
    Public Event Tick As TickHandler
    ''' <summary>
    ''' Read only by Start; changing it while the timer runs has no effect until Start is called
    ''' again.
    ''' </summary>
    Public Interval As Integer = 1000

#End Region

#Region "Init"

    Sub New(l As DebugDrawGame, texTxtr As Texture2D)
        main = l
        Texture = texTxtr
        timerVariable = New CRepeatingTimer()
        ' The handler raises Tick and then resets the timer.
        timerVariable.AddElapsedHandler(New CRepeatingTimer.TimerEventHandler(AddressOf timerLoop))
    End Sub

    Sub New(l As DebugDrawGame, texTxtr As Texture2D, time As Integer)
        Me.New(l, texTxtr)
        Interval = time
    End Sub

#End Region

#Region "Timer"

    '* TimerLogic
    Private Sub timerLoop(ByVal s As Object, ByVal o As CRepeatingTimer.TimerEventArgs)
        '* When time expires, call method.
        RaiseEvent Tick()
        '* Start another loop.
        timerVariable.Reset()
    End Sub

    Public Sub Start()
        StartRepeating(Interval)
    End Sub

    '* StartRepeating
    Public Sub StartRepeating(t As Integer)
        timerVariable.SetInterval(t)
        timerVariable.Start()
    End Sub

    '* IsRunning
    Public Function IsRunning() As Boolean
        Return timerVariable.GetState() <> CRepeatingTimer.TimerState.Stopped
    End Function

#End Region

#Region "Methods"

    '* Draw
    Public Sub Draw(beginSpriteBatch As Boolean)
        '* If Stopped, no drawable.
        If Not IsRunning() Then Return
        If beginSpriteBatch Then main.ShapeBatch.Begin()
        ' Stretches the texture over the whole client area. Pass False when a ShapeBatch Begin is
        ' already open.
        main.ShapeBatch.Draw(Texture, New Rectangle(0, 0, main.Window.ClientBounds.Width, main.Window.ClientBounds.Height), Color.White)
        If beginSpriteBatch Then main.ShapeBatch.End()
    End Sub

#End Region

    Public Delegate Sub TickHandler()

End Class
