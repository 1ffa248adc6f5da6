''' <summary>
''' Counts active time in one-second steps, where a call counts as active when the reported idle
''' time is under 1000 ms. It reports when the count reaches two thirds of the break frequency and
''' then starts counting again.
''' </summary>
Public Class IntensiveUseTracker
    Private _settings As AppSettings
    Private _intensiveCounterMs As Integer
    Private Const TICK_MS As Integer = 1000

    Public Sub New(settings As AppSettings)
        _settings = settings
    End Sub

    Public Function IsTooIntense() As Boolean
        If IdleTracker.IdleTimeMs < TICK_MS Then
            _intensiveCounterMs += TICK_MS
        End If

        ' With a FrequencyMs of 600000, the threshold is 400000, so 400 active calls trigger it.
        Dim threshold As Integer = CInt(_settings.FrequencyMs / 3 * 2)

        If _intensiveCounterMs >= threshold Then
            _intensiveCounterMs = 0
            Return True
        End If

        Return False
    End Function

    Public Sub Reset()
        _intensiveCounterMs = 0
    End Sub

    Public Sub UpdateSettings(settings As AppSettings)
        _settings = settings
    End Sub
End Class
