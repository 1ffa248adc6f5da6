Imports System.IO
Imports System.Xml.Serialization

''' <summary>
''' The main window. It loads the settings, creates the helper classes and joins them through a
''' 1000 ms timer that counts down to the next break.
''' </summary>
Public Class BigStretch
    Inherits Form

    ''' <summary>
    ''' Main sets this for /debug; while it is False the logger writes nothing, as RulesTests shows.
    ''' </summary>
    Public Shared debugMode As Boolean

    ''' <summary>
    ''' This is both the timer interval and the amount OnTick takes off RemainingMs, so each OnTick
    ''' call, real or driven by a test, counts as one second.
    ''' </summary>
    Private Const TICK_MS As Integer = 1000
    Private Shared ReadOnly Serializer As New XmlSerializer(GetType(AppSettings))

    ''' <summary>
    ''' This is the same object the Settings tab's PropertyGrid edits, so OnTick, StartBreak and
    ''' EndBreak see edits on their next call.
    ''' </summary>
    Friend ReadOnly Settings As AppSettings
    Private ReadOnly _window As WindowController
    Private ReadOnly _alive As New AliveTracker()
    Friend ReadOnly Escalation As EscalationEngine
    Private ReadOnly _intensive As IntensiveUseTracker
    Private ReadOnly _tips As StretchTips
    Private ReadOnly _audio As New AudioController()

    ''' <summary>
    ''' Milliseconds until the next break. EndBreak resets it, and OnTick stops lowering it while
    ''' InBreak is set or the user is idle.
    ''' </summary>
    Friend RemainingMs As Integer
    Friend InBreak As Boolean
    ''' <summary>
    ''' Marks the current idle spell as already counted, so a long absence ends a break once and not
    ''' on every tick.
    ''' </summary>
    Private _idleCounted As Boolean

    Private WithEvents _timer As New Timer With {.Interval = TICK_MS}
    Private ReadOnly _tabs As New TabControl With {.Dock = DockStyle.Fill}
    Private ReadOnly _breakPage As New TabPage("Break")
    Friend ReadOnly TipLabel As New Label With {.Dock = DockStyle.Fill, .TextAlign = ContentAlignment.MiddleCenter}
    Private ReadOnly _statusLabel As New Label With {.Dock = DockStyle.Bottom}
    Private WithEvents _doneButton As New Button With {.Text = "Done"}
    Private WithEvents _skipButton As New Button With {.Text = "Skip"}
    Private WithEvents _postponeButton As New Button With {.Text = "Postpone"}
    Private WithEvents _saveButton As New Button With {.Text = "Save", .Dock = DockStyle.Bottom}

    <STAThread>
    Public Shared Sub Main(args As String())
        If args.Contains("/debug", StringComparer.OrdinalIgnoreCase) Then
            debugMode = True
            ' The folder is created first because a StreamWriter cannot open a file in a missing
            ' directory, and this puts the log beside settings.xml.
            Dim folder = Directory.CreateDirectory(Path.GetDirectoryName(SettingsPath())).FullName
            ' Append keeps lines from earlier runs. AutoFlush puts each line on disk at once, so
            ' the log can be read even after the process is killed.
            BSRLogger.SetExternalWriter(New StreamWriter(Path.Combine(folder, "BigStretch.log"), True) With {.AutoFlush = True})
        End If
        Application.EnableVisualStyles()
        Application.Run(New BigStretch(LoadSettings()))
    End Sub

    Friend Shared Function SettingsPath() As String
        Return Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), "BigStretch", "settings.xml")
    End Function

    ''' <summary>
    ''' Reads settings.xml, or starts from a new AppSettings, and writes the file back when
    ''' Normalize replaced a value or the file did not exist.
    ''' </summary>
    Friend Shared Function LoadSettings() As AppSettings
        ' This is checked before reading, so a first start with no file still writes the defaults
        ' out.
        Dim existed = File.Exists(SettingsPath())
        Dim settings As New AppSettings()
        If existed Then
            Using stream = File.OpenRead(SettingsPath())
                settings = CType(Serializer.Deserialize(stream), AppSettings)
            End Using
        End If
        ' Normalize sits left of OrElse so it runs on every load; reversed, a missing file would
        ' skip it. For example, a file with FrequencyMs 30000 comes back as 600000 and is
        ' rewritten.
        If settings.Normalize() OrElse Not existed Then SaveSettings(settings)
        Return settings
    End Function

    Friend Shared Sub SaveSettings(settings As AppSettings)
        ' File.Create truncates any old file, so the new XML replaces it entirely.
        Directory.CreateDirectory(Path.GetDirectoryName(SettingsPath()))
        Using stream = File.Create(SettingsPath())
            Serializer.Serialize(stream, settings)
        End Using
    End Sub

    Public Sub New(settings As AppSettings)
        ' This is assigned first because TipSource, called below, reads Settings.
        Me.Settings = settings
        _window = New WindowController(Me, settings)
        ' Idle time and the fullscreen test are passed as functions, so RulesTests can drive the
        ' engine with its own values. _alive is shared with EndBreak, which confirms activity
        ' after a completed break.
        Escalation = New EscalationEngine(settings.FrequencyMs, settings.MicroBreakTimeMs, settings,
                                           Function() IdleTracker.IdleTimeMs,
                                           AddressOf FullscreenDetector.IsForegroundFullscreen, _alive)
        _intensive = New IntensiveUseTracker(settings)
        _tips = New StretchTips(TipSource())
        RemainingMs = settings.FrequencyMs

        Text = "BigStretch"
        Size = New Size(480, 320)
        Dim buttons As New FlowLayoutPanel With {.Dock = DockStyle.Bottom, .AutoSize = True}
        buttons.Controls.AddRange({_doneButton, _skipButton, _postponeButton})
        _breakPage.Controls.AddRange({TipLabel, _statusLabel, buttons})
        Dim settingsPage As New TabPage("Settings")
        ' Edits go straight into the live object and reach the file only through SaveClicked or
        ' closing.
        settingsPage.Controls.AddRange({New PropertyGrid With {.Dock = DockStyle.Fill, .SelectedObject = settings}, _saveButton})
        _tabs.TabPages.AddRange({_breakPage, settingsPage})
        Controls.Add(_tabs)

        _window.ApplyInitialPlacement(Me)
        _timer.Start()
    End Sub

    ''' <summary>
    ''' Custom messages win when CustomOn is set. Otherwise tips come from tips.txt beside the
    ''' executable, one per line, and a missing file gives an empty list; RulesTests shows that
    ''' StretchTips keeps its earlier tips when handed one.
    ''' </summary>
    Private Function TipSource() As List(Of String)
        If Settings.CustomOn Then Return Settings.CustomMessages
        Dim tipsFile = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "tips.txt")
        If Not File.Exists(tipsFile) Then Return New List(Of String)
        Return File.ReadAllLines(tipsFile).ToList()
    End Function

    Private Function SoundFile() As String
        If Settings.CustomSound Then Return Settings.SoundPath
        Return Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Sounds", If(Settings.SelectedSound, ""))
    End Function

    Protected Overrides Sub OnShown(e As EventArgs)
        MyBase.OnShown(e)
        _window.MoveToPreferredScreenAfterStartup(Me)
    End Sub

    ''' <summary>
    ''' Order matters: Disabled stops everything, then escalation is checked, then idle can end a
    ''' break and freeze the countdown, and only after that does the countdown run.
    ''' </summary>
    Friend Sub OnTick(sender As Object, e As EventArgs) Handles _timer.Tick
        If Settings.Disabled Then Return

        If Settings.EscalationModeOn Then
            Dim before = Escalation.Level
            Dim level = Escalation.Update()
            ' Comparing with the level before Update reacts only to a rise, so the flash and
            ' notification happen once per rise. A jump from None straight to Hard fires this
            ' block and the interrupt below in the same tick.
            If level >= EscalationLevel.Soft AndAlso before < EscalationLevel.Soft Then
                NativeMethods.FlashTaskbar(Handle)
                _audio.PlayNotification(SoundFile(), Settings.Volume)
            End If
            If level = EscalationLevel.Hard AndAlso before < EscalationLevel.Hard Then _window.InterruptForeground()
        End If

        ' Being away for the idle threshold counts as a completed break, once per idle spell.
        If IdleTracker.IdleTimeMs >= Settings.MicroBreakTimeMs Then
            ' For example, with MicroBreakTimeMs 60000 and the user away for 61 s, the first such
            ' tick calls EndBreak(Completed) and resets RemainingMs; later ticks in that spell
            ' just return.
            If Not _idleCounted Then EndBreak(BreakOutcome.Completed)
            _idleCounted = True
            Return
        End If
        _idleCounted = False

        If InBreak Then Return
        RemainingMs -= TICK_MS
        ' Heavy use can start a break before the countdown ends; once a break starts, the InBreak
        ' check above stops further calls.
        If _intensive.IsTooIntense() OrElse RemainingMs <= 0 Then StartBreak()
        _statusLabel.Text = $"Next break in {TimeSpan.FromMilliseconds(Math.Max(RemainingMs, 0)):mm\:ss}"
    End Sub

    Friend Sub StartBreak()
        ' A skip goes through EndBreak, so a full FrequencyMs starts again rather than a retry on
        ' the next tick.
        If Settings.SkipOnFullscreen AndAlso FullscreenDetector.IsForegroundFullscreen() Then
            EndBreak(BreakOutcome.Skipped)
            Return
        End If

        InBreak = True
        TipLabel.Text = _tips.RandomTip()
        _tabs.SelectedTab = _breakPage
        BSRLogger.Log($"Break started | {TipLabel.Text}")
        If Settings.EnableSounds Then _audio.PlaySound(SoundFile(), Settings.Volume)
        If Settings.TaskbarFlashOn Then NativeMethods.FlashTaskbar(Handle)
        If Settings.IntrusiveOn Then
            _window.MakeTopmost()
            _window.InterruptForeground()
        Else
            _window.ShowNoActivate()
        End If
    End Sub

    ''' <summary>
    ''' The idle path also calls this when no break is showing, so every cleanup step runs whether
    ''' or not a break was started.
    ''' </summary>
    Friend Sub EndBreak(outcome As BreakOutcome)
        InBreak = False
        NativeMethods.StopTaskbarFlash(Handle)
        _audio.StopPlaying()
        _window.RemoveTopmost()
        _window.FixTabControlsAfterOverlay()
        MemoryOptimizer.FlushMemory()

        ' Only a completed break confirms activity, drops escalation to None and resets
        ' intensive-use tracking; skips and postpones leave those alone.
        If outcome = BreakOutcome.Completed Then
            _alive.ConfirmAlive("break completed")
            Escalation.ObeyedBreak()
            _intensive.Reset()
            If Settings.SoundEndBreak Then _audio.PlaySound(SoundFile(), Settings.Volume)
        End If
        ' Postponed waits PostponeTimeMs, while Completed and Skipped wait FrequencyMs, for
        ' example 120000 against 60000 in WindowTests.
        RemainingMs = If(outcome = BreakOutcome.Postponed, Settings.PostponeTimeMs, Settings.FrequencyMs)
        BSRLogger.Log($"Break ended | {outcome} | next in {RemainingMs}ms")
    End Sub

    Friend Sub DoneClicked(sender As Object, e As EventArgs) Handles _doneButton.Click
        EndBreak(BreakOutcome.Completed)
    End Sub

    Friend Sub SkipClicked(sender As Object, e As EventArgs) Handles _skipButton.Click
        EndBreak(BreakOutcome.Skipped)
    End Sub

    Friend Sub PostponeClicked(sender As Object, e As EventArgs) Handles _postponeButton.Click
        EndBreak(BreakOutcome.Postponed)
    End Sub

    Friend Sub SaveClicked(sender As Object, e As EventArgs) Handles _saveButton.Click
        ' Normalize runs before saving, so the file and the helpers get values checked against the
        ' minimums. The tip source is read again so that a CustomOn change applies to the next
        ' break.
        Settings.Normalize()
        SaveSettings(Settings)
        Escalation.UpdateSettings(Settings)
        _intensive.UpdateSettings(Settings)
        _window.UpdateSettings(Settings)
        _tips.SetSource(TipSource())
        _audio.AdjustVolume(Settings.Volume)
    End Sub

    Protected Overrides Sub OnFormClosing(e As FormClosingEventArgs)
        _window.BeginShutdown()
        ' The current monitor's device name is stored in the settings before they are written out.
        Settings.LastMonitorDeviceName = _window.GetCurrentMonitorDeviceName()
        SaveSettings(Settings)
        _audio.Dispose()
        MyBase.OnFormClosing(e)
    End Sub
End Class
