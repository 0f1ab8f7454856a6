''' <summary>
''' A closed polygon given by its corner points in order.
''' </summary>
Public Class Polygon

    Private ReadOnly _coordinates As New List(Of PointF)

    Public Sub New()
    End Sub

    Public Sub New(ByVal points As PointF())
        _coordinates.AddRange(points)
    End Sub

    Public ReadOnly Property Coordinates As List(Of PointF)
        Get
            Return _coordinates
        End Get
    End Property

    Public Sub AddPoint(ByVal x As Single, ByVal y As Single)
        _coordinates.Add(New PointF(x, y))
    End Sub

    Public ReadOnly Property XMin As Single
        Get
            Return _coordinates.Min(Function(p) p.X)
        End Get
    End Property
    Public ReadOnly Property XMax As Single
        Get
            Return _coordinates.Max(Function(p) p.X)
        End Get
    End Property
    Public ReadOnly Property YMin As Single
        Get
            Return _coordinates.Min(Function(p) p.Y)
        End Get
    End Property
    Public ReadOnly Property YMax As Single
        Get
            Return _coordinates.Max(Function(p) p.Y)
        End Get
    End Property

    ''' <summary>
    ''' True when the points run counterclockwise, taking y upwards (a positive signed area).
    ''' </summary>
    Public Function IsCounterclockwise() As Boolean
        Dim twiceArea As Double = 0
        For i As Integer = 0 To _coordinates.Count - 1
            Dim p = _coordinates(i)
            Dim q = _coordinates((i + 1) Mod _coordinates.Count)
            twiceArea += CDbl(p.X) * q.Y - CDbl(q.X) * p.Y
        Next
        Return twiceArea > 0
    End Function

    Public Sub EnsureCounterclockwise()
        If Not IsCounterclockwise() Then _coordinates.Reverse()
    End Sub

    ''' <summary>
    ''' Even-odd test: a ray from the point crosses the edges an odd number of times when the point
    ''' is inside.
    ''' </summary>
    Public Function ContainsPoint(ByVal x As Single, ByVal y As Single) As Boolean
        Dim inside As Boolean = False
        Dim j As Integer = _coordinates.Count - 1
        For i As Integer = 0 To _coordinates.Count - 1
            Dim a = _coordinates(i)
            Dim b = _coordinates(j)
            If (a.Y > y) <> (b.Y > y) AndAlso x < (b.X - a.X) * (y - a.Y) / (b.Y - a.Y) + a.X Then
                inside = Not inside
            End If
            j = i
        Next
        Return inside
    End Function

    Public Function ContainsPoint(ByVal point As PointF) As Boolean
        Return ContainsPoint(point.X, point.Y)
    End Function

End Class
