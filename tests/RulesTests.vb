' The rules the jobs rest on, without any Windows call.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Tests here sleep and change shared statics such as BigStretch.debugMode and the logger's writer,
''' so they rely on the assembly attribute above to run one at a time.
''' </summary>
Public Class RulesTests
    <Fact>
    Public Sub NormalizeReplacesValuesBelowMinimumWithDefaults()
        ' Both values are under their minimums, so both become defaults and Normalize reports a
        ' change.
        Dim settings As New AppSettings With {.FrequencyMs = 30000, .MicroBreakTimeMs = 5000}
        Assert.True(settings.Normalize())
        Assert.Equal(AppSettings.DEFAULT_BREAK_MS, settings.FrequencyMs)
        Assert.Equal(AppSettings.DEFAULT_MICRO_MS, settings.MicroBreakTimeMs)

        ' Values exactly at the minimum are kept and Normalize returns False, so LoadSettings
        ' would not rewrite such a file.
        Dim atMinimum As New AppSettings With {.FrequencyMs = AppSettings.MIN_BREAK_MS, .MicroBreakTimeMs = AppSettings.MIN_MICRO_MS}
        Assert.False(atMinimum.Normalize())
        Assert.Equal(AppSettings.MIN_BREAK_MS, atMinimum.FrequencyMs)
    End Sub

    <Fact>
    Public Sub EscalationRisesWithAwayTimeAndResetsOnBreak()
        Dim idleMs As Long = 0
        Dim fullscreen As Boolean = False
        Dim settings As New AppSettings With {.SkipOnFullscreen = True}
        ' The engine gets a 100 ms frequency and a 1000 ms micro break. The lambdas capture the
        ' locals, so the test can change idle time and fullscreen between Update calls.
        Dim engine As New EscalationEngine(100, 1000, settings, Function() idleMs, Function() fullscreen, New AliveTracker())

        Assert.Equal(EscalationLevel.None, engine.Update())
        ' About 250 ms in, the level reads Soft; about 350 ms in, it reads Hard.
        Thread.Sleep(250)
        Assert.Equal(EscalationLevel.Soft, engine.Update())
        Thread.Sleep(100)
        Assert.Equal(EscalationLevel.Hard, engine.Update())

        engine.ObeyedBreak()
        Assert.Equal(EscalationLevel.None, engine.Level)

        ' The engine reads the shared settings live, so turning SkipOnFullscreen off takes effect
        ' on the next Update without UpdateSettings.
        fullscreen = True
        Assert.Equal(EscalationLevel.None, engine.Update())
        settings.SkipOnFullscreen = False
        Assert.Equal(EscalationLevel.Hard, engine.Update())

        ' Idle time equal to the micro break length drops the level to None.
        idleMs = 1000
        Assert.Equal(EscalationLevel.None, engine.Update())
        Assert.Equal(EscalationLevel.None, engine.Level)
    End Sub

    <Fact>
    Public Sub AliveConfirmationsWithinOneSecondAreIgnored()
        Dim tracker As New AliveTracker()
        Dim started = tracker.LastAliveUtc
        Thread.Sleep(20)
        ' A confirmation 20 ms after construction falls within the one-second window and leaves
        ' LastAliveUtc unchanged.
        tracker.ConfirmAlive()
        Assert.Equal(started, tracker.LastAliveUtc)

        Thread.Sleep(1000)
        tracker.ConfirmAlive()
        Dim confirmed = tracker.LastAliveUtc
        Assert.True(confirmed > started)
        tracker.ConfirmAlive()
        Assert.Equal(confirmed, tracker.LastAliveUtc)

        ' Last confirmed at the tick counter's maximum, before it wrapped past zero.
        GetType(AliveTracker).GetField("_lastConfirmTick", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).SetValue(tracker, CLng(Integer.MaxValue))
        ' A stored tick at Integer.MaxValue lies above the current tick count, yet the
        ' confirmation still lands, so a wrapped counter is not taken as "too recent".
        tracker.ConfirmAlive()
        Assert.True(tracker.LastAliveUtc > confirmed)
    End Sub

    <Fact>
    Public Sub TipsComeOnceEachBeforeAnyRepeatsAndEmptyListsKeepThem()
        Dim tips As New StretchTips(New List(Of String) From {"a", "b", "c", "d"})
        For round = 1 To 3
            ' Over three rounds of four draws, each round is a permutation of the four tips.
            Dim seen = Enumerable.Range(0, 4).Select(Function(i) tips.RandomTip()).ToList()
            Assert.Equal({"a", "b", "c", "d"}, seen.OrderBy(Function(t) t))
        Next

        ' An empty list and Nothing each leave LoadedOK False and keep the earlier tips in use.
        tips.SetSource(New List(Of String))
        Assert.False(tips.LoadedOK)
        tips.SetSource(Nothing)
        Assert.False(tips.LoadedOK)
        Assert.Contains(tips.RandomTip(), {"a", "b", "c", "d"})

        tips.SetSource(New List(Of String) From {"e"})
        Assert.True(tips.LoadedOK)
        Assert.Equal("e", tips.RandomTip())
    End Sub

    <Fact>
    Public Sub LoggerWritesOnlyInDebugModeWithAWriter()
        Dim stream As New MemoryStream()
        Dim writer As New StreamWriter(stream) With {.AutoFlush = True}
        Try
            BSRLogger.SetExternalWriter(writer)
            BigStretch.debugMode = False
            BSRLogger.Log("hidden")
            Assert.Equal(0, stream.Length)

            BigStretch.debugMode = True
            BSRLogger.Log("shown")
            ' Once the writer is cleared, Log drops messages without throwing.
            BSRLogger.SetExternalWriter(Nothing)
            BSRLogger.Log("no writer")
            Dim written = Text.Encoding.UTF8.GetString(stream.ToArray())
            Assert.Contains("| shown", written)
            Assert.DoesNotContain("no writer", written)
        Finally
            ' The statics are restored so later tests start with logging off.
            BigStretch.debugMode = False
            BSRLogger.SetExternalWriter(Nothing)
        End Try
    End Sub
End Class
