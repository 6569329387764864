''' <summary>
''' A repeating timer that resets itself on every tick before running the base tick handling.
''' </summary>
Friend NotInheritable Class RestartableTimer
    Inherits Alneren.XNA.Timers.CRepeatingTimer
    Public Sub New()
    End Sub
    Protected Overrides Sub OnTick(ByVal adjust_ As Object)
        MyBase.Reset()
        MyBase.OnTick(adjust_)
    End Sub
End Class
