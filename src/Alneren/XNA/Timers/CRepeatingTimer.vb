Imports System.Threading
Imports System.Diagnostics
Imports System.Runtime.CompilerServices

Namespace Alneren.XNA.Timers
    Partial Friend Class CRepeatingTimer

    #Region "Variables"

        Protected Interval As Integer
        Protected Callback As TimerCallback
        Protected Ticker As Threading.Timer
        Protected ElapsedWatch As Stopwatch
        Protected State As TimerState
        Protected TickCount As ULong

        ''' <summary>
        ''' Delegate that handles the elapsed notifications of the timer
        ''' </summary>
        ''' <param name="sender">Originator of the event that needs to be handled</param>
        ''' <param name="e">TimerEventArgs AKA (timeelapsed)</param>
        Public Delegate Sub TimerEventHandler(ByVal sender As Object, ByVal e As TimerEventArgs)

        ''' <summary>
        ''' EventHandler list for 'this' instance
        ''' </summary>
        Private elapsedHandlers As TimerEventHandler

    #End Region

    #Region "Methods"

        Public Sub New()
            ' Interval stays 0. Start then calls Change(0, 0), which fires one immediate callback
            ' and no repeats.
            Initialize(-1)
        End Sub

        Public Sub New(ByVal milliseconds As Integer)
            Initialize(-1)
            ' Only stored here; the timer stays disabled until Start or StartWithInterval.
            Me.Interval = milliseconds
        End Sub

        Public Sub Initialize(ByVal ms As Integer)
            ElapsedWatch = New Stopwatch
            Callback = AddressOf Me.OnTick
            ' The state object is Me, so OnTick's sender is always this instance. Due time 0
            ' queues one callback at once, and Reset right after disables further ones.
            Ticker = New Threading.Timer(Callback, Me, 0, ms)
            Me.Reset()
        End Sub

        ''' <summary>
        ''' Adds handler to this timer class
        ''' </summary>
        ''' <param name="handler">TimerEventHandler type Handler</param>
        <MethodImpl(MethodImplOptions.Synchronized)> _
        Public Sub AddElapsedHandler(ByVal handler As TimerEventHandler)
            ' Synchronized locks on this instance. Combine returns a new delegate, so a list
            ' already being invoked is unchanged.
            elapsedHandlers = CType(System.Delegate.Combine(elapsedHandlers, handler), TimerEventHandler)
        End Sub

        ''' <summary>
        ''' Removes handler from 'this' instance
        ''' </summary>
        ''' <param name="handler"></param>
        <MethodImpl(MethodImplOptions.Synchronized)> _
        Public Sub RemoveElapsedHandler(ByVal handler As TimerEventHandler)
            elapsedHandlers = CType(System.Delegate.Remove(elapsedHandlers, handler), TimerEventHandler)
        End Sub

        ''' <summary>
        ''' Callback of the underlying timer
        ''' </summary>
        Protected Overridable Sub OnTick(ByVal sender As Object)
            ' Counts every callback, including those that raise nothing. Start and Reset set it
            ' back to 0.
            Me.TickCount += 1UL
            Dim handlers As TimerEventHandler = elapsedHandlers
            If handlers IsNot Nothing Then
                ' Since sender is this instance, the second branch applies only when this timer is
                ' a RestartableTimer, and then only on the first tick after a reset.
                If Me.GetState = TimerState.Running _
                        OrElse (TypeOf sender Is RestartableTimer AndAlso Me.TickCount = 1UL) Then
                    ' Reports total time on the stopwatch since the last Reset, not time within
                    ' the current period.
                    Dim e As New TimerEventArgs(Me.ElapsedWatch.ElapsedMilliseconds)
                    handlers.Invoke(sender, e)
                End If
            End If
        End Sub

        ''' <returns>Period of the clock in milliseconds</returns>
        Public Function GetInterval() As Integer
            Return Interval
        End Function

        ''' <param name="milliseconds">Adjust the expiration for the clock.</param>
        Public Sub SetInterval(ByVal milliseconds As Integer)
            ' Does not reschedule a running timer; the new value takes effect at the next Start.
            Interval = milliseconds
        End Sub

        ''' <returns>Is 'this' instance timer ticking?</returns>
        Public Function GetState() As TimerState
            Return State
        End Function

        ''' <summary>
        ''' Starts clock without changing the period of the clock
        ''' </summary>
        Public Overridable Sub Start()

            '' Start the StopWatch Instance
            ElapsedWatch.Start()
            ' The first tick comes one interval after Start, then one every interval: 500 gives
            ' ticks at 500, 1000 and 1500 ms. The stopwatch is not reset, so elapsed time keeps
            ' adding up across Stop and Start until Reset.
            Ticker.Change(GetInterval(), GetInterval())
            State = TimerState.Running
            TickCount = 0UL
        End Sub

        ''' <summary>
        ''' Starts the clock.
        ''' </summary>
        ''' <param name="milliseconds">New time interval to tick the clock at.</param>
        Public Overridable Sub StartWithInterval(ByVal milliseconds As Integer)
            SetInterval(milliseconds)

            '' Start the StopWatch Instance
            ElapsedWatch.Start()
            ' Same as Start, after storing the new interval.
            Ticker.Change(GetInterval(), GetInterval())
            State = TimerState.Running
            TickCount = 0UL
        End Sub

        ''' <summary>
        ''' Stop the clock
        ''' </summary>
        Public Overridable Sub [Stop]()

            '' Stop the StopWatch Instance
            ElapsedWatch.Stop()
            State = TimerState.Stopped
            ' Due time 0 with period -1 queues one immediate callback and no further ones.
            Ticker.Change(0, -1)
        End Sub

        ''' <summary>
        ''' Reset the clock
        ''' </summary>
        Public Overridable Sub Reset()
            ' Unlike Stop, this zeroes the stopwatch and disables the timer fully with (-1, -1),
            ' leaving State Inactive.
            If ElapsedWatch IsNot Nothing Then
                ElapsedWatch.Stop()
                ElapsedWatch.Reset()
            Else
                Console.WriteLine("CRepeatingTimer Error:  Reset Timer First")
            End If
            If Ticker IsNot Nothing Then
                Ticker.Change(-1, -1)
            Else
                Console.WriteLine("CRepeatingTimer Error:  Reset Timer First")
            End If
            State = TimerState.Inactive
            TickCount = 0UL
        End Sub

        ''' <summary>
        ''' Disposes the clock to free resources
        ''' </summary>
        Public Overridable Sub Dispose()
            ' Only the underlying timer is released. Start, Stop or Reset afterward call Change on
            ' a disposed timer and throw ObjectDisposedException.
            Ticker.Dispose()
        End Sub

        ''' <returns>Returns the milliseconds since the clock was started. Falls back on 0!</returns>
        Public Function GetElapsedMilliseconds() As Long
            ' Returns 0 while stopped, even though the stopwatch still holds the time gathered so
            ' far.
            If Not ElapsedWatch.IsRunning Then
                Return 0
            End If

            Return ElapsedWatch.ElapsedMilliseconds
        End Function

        ''' <returns>Milliseconds left of the current period. Falls back on 0!</returns>
        Public Function GetRemainingMilliseconds() As Long
            If Not Me.ElapsedWatch.IsRunning Then
                Return 0
            End If
            If Interval <= 0 Then
                Return 0
            End If
            ' Time within the current period: with Interval 500 and 1200 ms elapsed, this returns 300.
            Return Interval - (ElapsedWatch.ElapsedMilliseconds Mod Interval)
        End Function

    #End Region

        ''' <summary>
        ''' Reset leaves Inactive, Stop leaves Stopped, Start leaves Running. GamePadVibration reads
        ''' Running as the value 2.
        ''' </summary>
        Public Enum TimerState
            Inactive = 0
            Stopped = 1
            Running = 2
        End Enum

        <Serializable()> _
        Public NotInheritable Class TimerEventArgs
            Inherits System.EventArgs

            Private ReadOnly elapsedTime As Double

            Public Sub New(ByVal elapsed As Double)
                elapsedTime = elapsed
            End Sub

            Public Function GetElapsedTime() As Double
                Return Me.elapsedTime
            End Function

        End Class

    End Class
End Namespace
