' Part of the stand-in for the XNA Framework 3.1 (which does not run here): GameTime. Game time advances by the fixed
' step; real time is measured by a stopwatch.
Namespace Microsoft.Xna.Framework

    Public Class GameTime
        Private ReadOnly _totalRealTime As TimeSpan
        Private ReadOnly _elapsedRealTime As TimeSpan
        Private ReadOnly _totalGameTime As TimeSpan
        Private ReadOnly _elapsedGameTime As TimeSpan

        Friend Sub New(totalRealTime As TimeSpan, elapsedRealTime As TimeSpan, totalGameTime As TimeSpan, elapsedGameTime As TimeSpan)
            _totalRealTime = totalRealTime
            _elapsedRealTime = elapsedRealTime
            _totalGameTime = totalGameTime
            _elapsedGameTime = elapsedGameTime
        End Sub

        Public ReadOnly Property TotalRealTime As TimeSpan
            Get
                Return _totalRealTime
            End Get
        End Property

        Public ReadOnly Property ElapsedRealTime As TimeSpan
            Get
                Return _elapsedRealTime
            End Get
        End Property

        Public ReadOnly Property TotalGameTime As TimeSpan
            Get
                Return _totalGameTime
            End Get
        End Property

        Public ReadOnly Property ElapsedGameTime As TimeSpan
            Get
                Return _elapsedGameTime
            End Get
        End Property
    End Class

End Namespace
