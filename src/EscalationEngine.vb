''' <summary>
''' Raises a reminder escalation level from None to Soft to Hard as the time since the last
''' confirmed-alive moment grows. It drops the level back to None when the user is idle long enough
''' or, if enabled, when a fullscreen window is in front. Idle time and fullscreen state come from
''' injected functions, and elapsed time comes from the shared AliveTracker. Between resets the
''' level only rises.
''' </summary>
Public Class EscalationEngine
    Private _level As EscalationLevel = EscalationLevel.None
    Private _breakIntervalMs As Integer
    Private _idleComplianceThresholdMs As Integer
    Private _settings As AppSettings

    Private ReadOnly _getIdleTime As Func(Of Long)
    Private ReadOnly _isFullscreen As Func(Of Boolean)
    Private ReadOnly _aliveTracker As AliveTracker

    Public Sub New(breakIntervalMs As Integer,
                   idleComplianceThresholdMs As Integer,
                   settings As AppSettings,
                   getIdleTime As Func(Of Long),
                   isFullscreen As Func(Of Boolean),
                   aliveTracker As AliveTracker)
        _breakIntervalMs = breakIntervalMs
        _idleComplianceThresholdMs = idleComplianceThresholdMs
        _settings = settings
        _getIdleTime = getIdleTime
        _isFullscreen = isFullscreen
        _aliveTracker = aliveTracker

        BSRLogger.Log($"[INIT] Engine ready | interval={breakIntervalMs}ms | idleCompliance={idleComplianceThresholdMs}ms")
    End Sub

    Public Function Update() As EscalationLevel
        Dim idleMs As Long = _getIdleTime()
        Dim awayMs As Long = _aliveTracker.AwayMs

        ' Fullscreen is checked before idle time, so with SkipOnFullscreen set, a fullscreen
        ' window always resets the level.
        If _settings.SkipOnFullscreen AndAlso _isFullscreen() Then
            BSRLogger.Log($"[RESET] Fullscreen skip | prevLevel={_level}")
            ObeyedBreak()
            Return EscalationLevel.None
        End If

        If idleMs >= _idleComplianceThresholdMs Then
            BSRLogger.Log($"[RESET] Idle/Away | idleMs={idleMs} >= threshold={_idleComplianceThresholdMs}")
            ObeyedBreak()
            Return EscalationLevel.None
        End If

        If idleMs < _idleComplianceThresholdMs Then
            ' With a 600000 ms interval, Soft starts once AwayMs passes 1200000 and Hard once it
            ' passes 1800000; the level comparisons keep each step from being logged again.
            If awayMs > _breakIntervalMs * 2 AndAlso _level < EscalationLevel.Soft Then
                _level = EscalationLevel.Soft
                BSRLogger.Log($"[ESCALATE] Soft | elapsed={awayMs}ms")
            End If

            If awayMs > _breakIntervalMs * 3 AndAlso _level < EscalationLevel.Hard Then
                _level = EscalationLevel.Hard
                BSRLogger.Log($"[ESCALATE] Hard | elapsed={awayMs}ms")
            End If
        End If

        Return _level
    End Function

    Public Sub ObeyedBreak()
        BSRLogger.Log($"[COMPLIANCE] Break obeyed → reset | prevLevel={_level}")
        _level = EscalationLevel.None
    End Sub

    Public ReadOnly Property Level As EscalationLevel
        Get
            Return _level
        End Get
    End Property

    ''' <summary>
    ''' Takes effect on the next Update; the current level is kept.
    ''' </summary>
    Public Sub UpdateBreakInterval(newInterval As Integer)
        _breakIntervalMs = newInterval
    End Sub

    Public Sub UpdateIdleThreshold(newThreshold As Integer)
        _idleComplianceThresholdMs = newThreshold
    End Sub

    Public Sub UpdateSettings(settings As AppSettings)
        _settings = settings
        ' Replacing the settings also resets both thresholds from them, so the idle threshold
        ' becomes MicroBreakTimeMs, for example 30000.
        _breakIntervalMs = settings.FrequencyMs
        _idleComplianceThresholdMs = settings.MicroBreakTimeMs
        BSRLogger.Log($"[UPDATE] Engine settings updated | interval={_breakIntervalMs} | idleThreshold={_idleComplianceThresholdMs}")
    End Sub
End Class
