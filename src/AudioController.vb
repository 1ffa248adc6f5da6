' Plays one sound file at a time through NAudio, tracking a playing flag and a stopping flag under
' a single lock. A PlaySound call during playback stores the request as pending and stops the
' device. The PlaybackStopped handler then releases the device and reader, clears both flags and
' starts the pending file, so the latest request wins. PlayNotification plays only when nothing is
' playing or stopping.
Imports NAudio.Wave
Imports System.IO

Public Class AudioController
    Implements IDisposable

    Private _waveOut As IWavePlayer
    Private _reader As AudioFileReader
    Private ReadOnly _lock As New Object()

    Private _pendingPath As String = Nothing
    Private _pendingVolume As Single = 1.0F

    Private _isStopping As Boolean = False
    Private _isPlaying As Boolean = False

    Private _currentVolume As Single = 1.0F

    Public Sub PlaySound(path As String, volume As Single)
        If String.IsNullOrWhiteSpace(path) OrElse Not File.Exists(path) Then Return
        volume = ClampVolume(volume)

        SyncLock _lock
            _currentVolume = volume

            ' While a stop is already in flight, the request only replaces the pending one, and
            ' the stopped handler will play it.
            If _isStopping Then
                _pendingPath = path
                _pendingVolume = volume
                Return
            End If

            If _isPlaying Then
                _pendingPath = path
                _pendingVolume = volume
                RequestStop()
                Return
            End If

            StartPlayback(path, volume)
        End SyncLock
    End Sub

    Public Sub PlayNotification(path As String, volume As Single)
        If String.IsNullOrWhiteSpace(path) OrElse Not File.Exists(path) Then Return
        volume = ClampVolume(volume)

        SyncLock _lock
            ' Notifications never interrupt a sound that is playing or being stopped; they are
            ' dropped instead.
            If _isPlaying OrElse _isStopping Then
                Return
            End If
        End SyncLock

        PlaySound(path, volume)
    End Sub


    Public Sub StopPlaying()
        SyncLock _lock
            RequestStop()
        End SyncLock
    End Sub

    Public Sub AdjustVolume(volume As Single)
        volume = ClampVolume(volume)
        SyncLock _lock
            _currentVolume = volume
            If _waveOut IsNot Nothing Then
                _waveOut.Volume = volume
            End If
        End SyncLock
    End Sub

    Public Function IsSoundPlaying() As Boolean
        SyncLock _lock
            ' Reports false once a stop has been requested, even before the device has actually
            ' stopped.
            Return _isPlaying AndAlso Not _isStopping
        End SyncLock
    End Function

    Private Sub RequestStop()
        ' The stopping flag turns repeated stop requests made before the stopped event into
        ' no-ops.
        If _waveOut IsNot Nothing AndAlso Not _isStopping Then
            _isStopping = True
            _waveOut.Stop()
        End If
    End Sub

    Private Sub StartPlayback(path As String, volume As Single)
        Try
            _reader = New AudioFileReader(path)
            _waveOut = New WaveOutEvent()
            _waveOut.Volume = volume
            AddHandler _waveOut.PlaybackStopped, AddressOf OnPlaybackStopped
            _waveOut.Init(_reader)
            _waveOut.Play()
            ' Set only after Play succeeds, so a failed start leaves the controller idle.
            _isPlaying = True
        Catch
            ' A device that never started raises no stopped event, so its handler releases it here.
            OnPlaybackStopped(Nothing, Nothing)
        End Try
    End Sub

    Private Sub OnPlaybackStopped(ByVal sender As Object, ByVal e As StoppedEventArgs)
        Dim pending As String = Nothing
        Dim pendingVol As Single = 1.0F

        SyncLock _lock
            _isPlaying = False
            If _waveOut IsNot Nothing Then RemoveHandler _waveOut.PlaybackStopped, AddressOf OnPlaybackStopped
            _waveOut?.Dispose()
            _waveOut = Nothing
            _reader?.Dispose()
            _reader = Nothing
            _isStopping = False

            ' The pending request is taken and cleared under the lock, then replayed after the
            ' lock is released.
            pending = _pendingPath
            pendingVol = _pendingVolume
            _pendingPath = Nothing
        End SyncLock

        If pending IsNot Nothing Then
            PlaySound(pending, pendingVol)
        End If
    End Sub

    Private Shared Function ClampVolume(v As Single) As Single
        ' For example, 1.5 becomes 1.0 and -0.2 becomes 0.0.
        If v < 0.0F Then Return 0.0F
        If v > 1.0F Then Return 1.0F
        Return v
    End Function
    Public Sub Dispose() Implements IDisposable.Dispose
        StopPlaying()
    End Sub


End Class
