''' <summary>
''' Holds the user's reminder, break, sound and message options as plain properties, with constants
''' giving the floor and fallback for the two timing values. Normalize is the only logic: it repairs
''' break and micro-break durations that are too small and reports whether it changed anything.
''' </summary>
Public Class AppSettings
    ' Central defaults/minimums
    Public Const MIN_BREAK_MS As Integer = 60000      ' 1 min
    Public Const MIN_MICRO_MS As Integer = 10000      ' 10 sec
    Public Const DEFAULT_BREAK_MS As Integer = 600000 ' 10 min
    Public Const DEFAULT_MICRO_MS As Integer = 30000  ' 30 sec
    Public Const CURRENT_SCHEMA_VERSION As Integer = 29

    Public Property FrequencyMs As Integer
    Public Property MicroBreakTimeMs As Integer
    Public Property PostponeTimeMs As Integer
    Public Property IntrusiveOn As Boolean
    Public Property MicroBreakOn As Boolean
    Public Property TaskbarFlashOn As Boolean
    Public Property NotificationOn As Boolean
    Public Property EscalationModeOn As Boolean
    Public Property Disabled As Boolean
    Public Property EnforceMicro As Boolean
    Public Property IncreaseReminders As Boolean
    Public Property IdleOff As Boolean
    Public Property SkipOnFullscreen As Boolean
    Public Property IdleReset As Boolean
    Public Property MicroWaitStart As Boolean
    Public Property MicroWaitEnd As Boolean
    Public Property LastMonitorDeviceName As String
    Public Property EnableSounds As Boolean
    Public Property SelectedSound As String
    Public Property CustomSound As Boolean
    Public Property SoundPath As String
    Public Property Volume As Single
    Public Property SoundEndBreak As Boolean
    Public Property CustomOn As Boolean
    Public Property FamQuotes As Boolean
    Public Property CustomMessages As List(Of String) = New List(Of String)
    ''' <summary>
    ''' A fresh instance is stamped with the current schema version and flagged as a first run.
    ''' </summary>
    Public Property SettingsSchemaVersion As Integer = CURRENT_SCHEMA_VERSION
    Public Property FirstRun As Boolean = True

    ' Normalization to ensure sane values
    Public Function Normalize() As Boolean
        Dim changed As Boolean = False

        ' Out-of-range values fall back to the default, not the minimum: a FrequencyMs of 30000
        ' becomes 600000.
        If FrequencyMs < MIN_BREAK_MS Then
            FrequencyMs = DEFAULT_BREAK_MS
            changed = True
        End If
        ' A MicroBreakTimeMs of 0 or 5000 becomes 30000; values at or above 10000 are kept.
        If MicroBreakTimeMs < MIN_MICRO_MS Then
            MicroBreakTimeMs = DEFAULT_MICRO_MS
            changed = True
        End If

        ' Only these two fields are checked; every other property passes through unchanged.
        Return changed
    End Function
End Class
