''' <summary>
''' Items with weights for random selection: an item is picked with probability weight / total
''' weight, so an item of weight 0 is never picked. Weights may be changed while enumerating.
''' </summary>
Public Class WeightedItemCollection(Of T)
    Implements IEnumerable(Of WeightedItemCollection(Of T).Entry)

    Public Class Entry
        Public Property Item As T
        Public Property Weight As Double
    End Class

    Private ReadOnly _entries As New List(Of Entry)

    Public Sub Add(ByVal item As T, ByVal weight As Double)
        _entries.Add(New Entry With {.Item = item, .Weight = weight})
    End Sub

    Public ReadOnly Property Count As Integer
        Get
            Return _entries.Count
        End Get
    End Property

    Public Function SelectOne() As T
        Dim total As Double = _entries.Sum(Function(e) e.Weight)
        Dim r As Double = RNG.RandomProbability() * total
        Dim cumulative As Double = 0
        For Each e In _entries
            cumulative += e.Weight
            If r < cumulative Then Return e.Item
        Next
        Throw New InvalidOperationException("No item has a weight above zero")
    End Function

    ''' <summary>
    ''' Makes count independent draws, so an item can be picked more than once.
    ''' </summary>
    Public Function SelectMany(ByVal count As Integer) As IEnumerable(Of T)
        Dim picks As New List(Of T)(count)
        For i As Integer = 1 To count
            picks.Add(SelectOne())
        Next
        Return picks
    End Function

    Public Function GetEnumerator() As IEnumerator(Of Entry) Implements IEnumerable(Of Entry).GetEnumerator
        Return _entries.GetEnumerator()
    End Function

    Private Function GetEnumerator1() As IEnumerator Implements IEnumerable.GetEnumerator
        Return GetEnumerator()
    End Function

End Class
