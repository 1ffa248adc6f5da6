''' <summary>
''' Hands out tips taken from a ShuffleEngine that holds its own copy of the given list. A Nothing
''' or empty list sets LoadedOK to False and leaves the engine's current source unchanged, so a
''' later failed SetSource keeps the earlier tips.
''' </summary>
Public Class StretchTips

    Private _engine As ShuffleEngine(Of String) = New ShuffleEngine(Of String)
    Private _loadedOK As Boolean = True

    Public Sub New(messages As List(Of String))
        SetSource(messages)
    End Sub

    Public Function RandomTip() As String
        Return _engine.NextItem
    End Function

    Public ReadOnly Property LoadedOK As Boolean
        Get
            Return _loadedOK
        End Get
    End Property

    Public Sub SetSource(messages As List(Of String))

        If messages Is Nothing OrElse messages.Count = 0 Then
            _loadedOK = False
            Exit Sub ' lists/options remain unchanged 
        End If

        _loadedOK = True
        _engine.SetSource(messages.ToList)

    End Sub


End Class
