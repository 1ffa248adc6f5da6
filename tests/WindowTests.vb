' The jobs through the main window, as the program joins its parts: ticks and buttons are driven
' through the window's own handlers. Each test gets a fresh settings folder.
Public Class WindowTests
    Implements IDisposable

    ''' <summary>
    ''' xUnit builds a new instance for each test, so each test gets its own random folder.
    ''' </summary>
    Private ReadOnly _folder As String = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())

    Public Sub New()
        ' SettingsPath follows this variable, as the StartsWith check below confirms, so settings
        ' never touch the real profile.
        Environment.SetEnvironmentVariable("XDG_CONFIG_HOME", _folder)
        ' Input within the last second counts as intensive use; the ticks here run faster than that.
        Thread.Sleep(CInt(Math.Max(0, 1100 - IdleTracker.IdleTimeMs)))
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        If Directory.Exists(_folder) Then Directory.Delete(_folder, True)
    End Sub

    ' Normalize is not run here, so a test may use intervals below the minimums.
    Private Shared Function NewSettings() As AppSettings
        ' Sixty ticks reach a break. The hour-long micro break keeps real idle time from ending
        ' breaks, and the postpone value differs from the frequency so the two can be told apart.
        Return New AppSettings With {.FrequencyMs = 60000, .MicroBreakTimeMs = 3600000, .PostponeTimeMs = 120000}
    End Function

    ''' <summary>
    ''' Each call subtracts a full 1000 ms however little real time passes.
    ''' </summary>
    Private Shared Sub Tick(window As BigStretch, count As Integer)
        For i = 1 To count
            window.OnTick(Nothing, EventArgs.Empty)
        Next
    End Sub

    <Fact>
    Public Sub StartNormalizesTheSettingsFileAndWritesItBack()
        ' A file below the minimums is loaded, normalized to 600000 and written back in normalized
        ' form.
        BigStretch.SaveSettings(New AppSettings With {.FrequencyMs = 30000, .MicroBreakTimeMs = 20000})
        Assert.Equal(AppSettings.DEFAULT_BREAK_MS, BigStretch.LoadSettings().FrequencyMs)
        Assert.StartsWith(_folder, BigStretch.SettingsPath())
        Assert.Contains("<FrequencyMs>600000</FrequencyMs>", File.ReadAllText(BigStretch.SettingsPath()))
    End Sub

    <Fact>
    Public Sub DebugStartWritesTheLogBesideTheSettings()
        ' The built program runs as its own process with /debug. AutoFlush lets the log show
        ' "Engine ready" before the process is killed.
        Dim start As New ProcessStartInfo("mono", "BigStretch.exe /debug") With {
            .UseShellExecute = False, .WorkingDirectory = AppDomain.CurrentDomain.BaseDirectory}
        start.EnvironmentVariables("XDG_CONFIG_HOME") = _folder
        Dim log = Path.Combine(_folder, "BigStretch", "BigStretch.log")
        Using program = Process.Start(start)
            Dim watch = Stopwatch.StartNew()
            While Not (File.Exists(log) AndAlso File.ReadAllText(log).Contains("Engine ready")) AndAlso watch.ElapsedMilliseconds < 30000
                Thread.Sleep(100)
            End While
            program.Kill()
        End Using
        Assert.Contains("Engine ready", File.ReadAllText(log))
        ' With no settings file present, the first start writes one.
        Assert.True(File.Exists(BigStretch.SettingsPath()))
    End Sub

    <Fact>
    Public Sub BreakStartsWhenTheCountdownRunsOutAndOutcomesSetTheNext()
        Dim tips = File.ReadAllLines(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "tips.txt"))
        Using window As New BigStretch(NewSettings())
            ' After 59 ticks 1000 ms remain; the sixtieth tick reaches zero and starts the break.
            Tick(window, 59)
            Assert.False(window.InBreak)
            Tick(window, 1)
            Assert.True(window.InBreak)
            Assert.Contains(window.TipLabel.Text, tips)

            ' Done restarts the full 60000 ms and drops escalation to None.
            window.DoneClicked(Nothing, EventArgs.Empty)
            Assert.False(window.InBreak)
            Assert.Equal(60000, window.RemainingMs)
            Assert.Equal(EscalationLevel.None, window.Escalation.Level)

            window.StartBreak()
            ' Postpone uses PostponeTimeMs, so 120000.
            window.PostponeClicked(Nothing, EventArgs.Empty)
            Assert.Equal(120000, window.RemainingMs)
        End Using
    End Sub

    <Fact>
    Public Sub IdleCountsAsACompletedBreakOnce()
        Dim settings = NewSettings()
        ' With a 1 ms threshold, the 5 ms sleep makes the next tick count as idle, which ends the
        ' break as completed and resets the countdown to 60000.
        settings.MicroBreakTimeMs = 1
        Using window As New BigStretch(settings)
            window.StartBreak()
            Thread.Sleep(5)
            Tick(window, 1)
            Assert.False(window.InBreak)
            Assert.Equal(60000, window.RemainingMs)

            ' The next tick is in the same idle spell, so it neither ends a break again nor counts
            ' down: 5000 stays.
            window.RemainingMs = 5000
            Tick(window, 1)
            Assert.Equal(5000, window.RemainingMs)
        End Using
    End Sub

    <Fact>
    Public Sub BreakFallingDueOverAFullscreenWindowIsSkipped()
        Dim settings = NewSettings()
        settings.SkipOnFullscreen = True
        ' The cover fills the primary screen and xdotool focuses it. The sixtieth tick's
        ' StartBreak sees it as fullscreen and skips, which resets the countdown to 60000.
        Using window As New BigStretch(settings), cover As New Form With {.StartPosition = FormStartPosition.Manual}
            cover.Bounds = Screen.PrimaryScreen.Bounds
            cover.Show()
            NativeTests.Xdotool($"windowfocus --sync {cover.Handle}")
            Application.DoEvents()
            Tick(window, 60)
            Assert.False(window.InBreak)
            Assert.Equal(60000, window.RemainingMs)
        End Using
    End Sub

    <Fact>
    Public Sub EscalationModeRaisesTheLevelEachTick()
        Dim settings = NewSettings()
        settings.FrequencyMs = 10
        settings.EscalationModeOn = True
        Using window As New BigStretch(settings)
            ' A 10 ms frequency and a 50 ms wait take the level from None to Hard in a single
            ' tick.
            Thread.Sleep(50)
            Tick(window, 1)
            Assert.Equal(EscalationLevel.Hard, window.Escalation.Level)
        End Using
    End Sub

    <Fact>
    Public Sub DisabledCountsNothing()
        Dim settings = NewSettings()
        settings.Disabled = True
        Using window As New BigStretch(settings)
            ' Disabled returns before any counting, so 61 ticks change nothing.
            Tick(window, 61)
            Assert.False(window.InBreak)
            Assert.Equal(60000, window.RemainingMs)
        End Using
    End Sub

    <Fact>
    Public Sub SaveHandsTheSettingsOn()
        Using window As New BigStretch(NewSettings())
            ' This edits the live settings as the PropertyGrid would. Save both writes them and
            ' switches the tip source to the custom list.
            window.Settings.CustomOn = True
            window.Settings.CustomMessages = New List(Of String) From {"Custom stretch"}
            window.SaveClicked(Nothing, EventArgs.Empty)
            Assert.Contains("<string>Custom stretch</string>", File.ReadAllText(BigStretch.SettingsPath()))
            window.StartBreak()
            Assert.Equal("Custom stretch", window.TipLabel.Text)
        End Using
    End Sub

    <Fact>
    Public Sub ClosingRemembersTheMonitorAndSaves()
        Dim settings = NewSettings()
        ' The window is not disposed here; Close runs OnFormClosing, which records the monitor and
        ' saves.
        Dim window As New BigStretch(settings)
        window.Show()
        window.Close()
        Assert.Equal(Screen.PrimaryScreen.DeviceName, settings.LastMonitorDeviceName)
        Assert.Contains($"<LastMonitorDeviceName>{settings.LastMonitorDeviceName}</LastMonitorDeviceName>", File.ReadAllText(BigStretch.SettingsPath()))
    End Sub
End Class
