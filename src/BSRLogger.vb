' Writes timestamped log lines to a writer supplied by the caller, and only when
' BigStretch.debugMode is set. One lock guards both swapping the writer and writing to it, and
' write failures are swallowed.
Imports System.IO


Public Module BSRLogger
    Private _externalWriter As StreamWriter = Nothing
    Private ReadOnly _lockObj As New Object()

    Public Sub SetExternalWriter(writer As StreamWriter)
        SyncLock _lockObj
            _externalWriter = writer
        End SyncLock
    End Sub

    Public Sub Log(message As String)
        If BigStretch.debugMode Then
            Dim entry As String = $"{DateTime.Now:HH:mm:ss.fff} | {message}"

            SyncLock _lockObj
                If _externalWriter IsNot Nothing Then
                    Try
                        _externalWriter.WriteLine(entry)
                    Catch
                    End Try
                End If
            End SyncLock
        End If
    End Sub

End Module
