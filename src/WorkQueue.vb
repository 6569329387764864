' Runs one fixed WorkHandler on the thread pool per Queue call and tracks progress. _started rises
' on the caller's thread before queuing, and _finished rises atomically after the handler returns,
' so their difference counts work queued or running, and equal counts mean idle.
Imports System.Threading

Friend NotInheritable Class WorkQueue

    Private _started As Int32
    Private _finished As Int32

    Private _callback As WaitCallback
    Private _t As WorkHandler

    Friend Sub New(t As WorkHandler)
        MyBase.New()
        _t = t
        _callback = AddressOf RunTask
    End Sub

    Friend Function GetQueuedCount() As Int32
        Return _started
    End Function
    Friend Function GetCompletedCount() As Int32
        Return _finished
    End Function
    Friend Function IsIdle() As Boolean
        Return _started = _finished
    End Function
    Friend Function GetPendingCount() As Int32
        Return _started - _finished
    End Function

    Friend Sub Queue()
        _started += 1
        ThreadPool.QueueUserWorkItem(_callback)
    End Sub

    Private Sub RunTask(ByVal stateInfo As [Object])
        _t.Invoke()
        ' Counted only after Invoke returns normally, so a handler that throws leaves the counts
        ' apart.
        Interlocked.Increment(_finished)
    End Sub

    Public Delegate Sub WorkHandler()

End Class
