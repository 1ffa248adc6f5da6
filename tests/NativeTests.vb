' IdleTracker, FullscreenDetector and AudioController through the stand-ins of stubs/ under Xvfb.
Public Class NativeTests
    Friend Shared Sub Xdotool(args As String)
        Using p = Process.Start("xdotool", args)
            p.WaitForExit()
        End Using
    End Sub

    Private Shared Function WaitFor(condition As Func(Of Boolean), timeoutMs As Integer) As Boolean
        Dim watch = Stopwatch.StartNew()
        While Not condition()
            If watch.ElapsedMilliseconds > timeoutMs Then Return False
            Thread.Sleep(10)
        End While
        Return True
    End Function

    <Fact>
    Public Sub IdleTimeGrowsWhileNothingMovesAndDropsOnInput()
        Xdotool("mousemove 10 10")
        Thread.Sleep(1200)
        Dim idle = IdleTracker.IdleTimeMs
        Assert.InRange(idle, 1000L, 5000L)
        Xdotool("mousemove 20 20")
        Assert.InRange(IdleTracker.IdleTimeMs, 0L, 500L)
    End Sub

    <Fact>
    Public Sub NoFocusedWindowIsNotFullscreen()
        Assert.False(FullscreenDetector.IsForegroundFullscreen())
    End Sub

    <Fact>
    Public Sub OneSoundAtATime()
        Dim chime = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Sounds", "chime.wav")
        Using audio As New AudioController()
            ' The placeholder lasts half a second and plays for its length.
            Dim watch = Stopwatch.StartNew()
            audio.PlaySound(chime, 2.0F)
            Assert.True(audio.IsSoundPlaying())
            Assert.True(WaitFor(Function() Not audio.IsSoundPlaying(), 3000))
            Assert.InRange(watch.ElapsedMilliseconds, 400L, 2000L)

            ' A second request stops the first, waits for the device and then plays.
            audio.PlaySound(chime, 0.5F)
            audio.PlaySound(chime, 0.5F)
            Assert.True(WaitFor(Function() audio.IsSoundPlaying(), 1000))
            audio.StopPlaying()
            Assert.True(WaitFor(Function() Not audio.IsSoundPlaying(), 1000))

            ' A notification during playback is dropped, not queued.
            Thread.Sleep(200)
            audio.PlaySound(chime, 0.5F)
            audio.PlayNotification(chime, 0.5F)
            Assert.True(WaitFor(Function() Not audio.IsSoundPlaying(), 3000))
            Thread.Sleep(300)
            Assert.False(audio.IsSoundPlaying())

            ' A file the device refuses (four channels) leaves the next sound free to play.
            Dim surround = Path.Combine(Path.GetTempPath(), "surround.wav")
            Using writer As New NAudio.Wave.WaveFileWriter(surround, New NAudio.Wave.WaveFormat(8000, 16, 4))
                writer.Write(New Byte(799) {}, 0, 800)
            End Using
            audio.PlaySound(surround, 0.5F)
            Assert.False(audio.IsSoundPlaying())
            audio.PlaySound(chime, 0.5F)
            Assert.True(audio.IsSoundPlaying())
        End Using
    End Sub
End Class
