''' <summary>
''' Hands out every item once, in a random order, before any item repeats; then reshuffles for the
''' next round. SetSource starts a new round over the new items.
''' </summary>
Public Class ShuffleEngine(Of T)
    Private ReadOnly _random As New Random()
    Private _items As List(Of T) = New List(Of T)
    Private ReadOnly _round As New Queue(Of T)

    Public Sub SetSource(items As List(Of T))
        _items = items
        _round.Clear()
    End Sub

    Public Function NextItem() As T
        If _round.Count = 0 Then
            For Each item In _items.OrderBy(Function(x) _random.Next())
                _round.Enqueue(item)
            Next
        End If
        If _round.Count = 0 Then Return Nothing
        Return _round.Dequeue()
    End Function
End Class
