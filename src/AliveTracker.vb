Public Class AliveTracker
    Private ReadOnly _minConfirmIntervalMs As Long = 1000
    Private _lastAliveUtc As DateTime = DateTime.UtcNow
    Private _lastConfirmTick As Long = Environment.TickCount

    Public ReadOnly Property LastAliveUtc As DateTime
        Get
            Return _lastAliveUtc
        End Get
    End Property

    Public ReadOnly Property AwayMs As Long
        Get
            Return CLng((DateTime.UtcNow - _lastAliveUtc).TotalMilliseconds)
        End Get
    End Property

    Public Sub ConfirmAlive(Optional reason As String = "")
        Dim now As Long = Environment.TickCount
        ' Confirmations within 1000 ms of the last accepted one are ignored, so LastAliveUtc,
        ' AwayMs and the log change at most once per second. The difference is taken on 32 bits,
        ' so it stays right when the tick counter wraps.
        If ((now - _lastConfirmTick) And &HFFFFFFFFL) >= _minConfirmIntervalMs Then
            _lastConfirmTick = now
            _lastAliveUtc = DateTime.UtcNow
            BSRLogger.Log($"Alive confirmed | {reason} | AwayMs reset")
        End If
    End Sub
End Class
