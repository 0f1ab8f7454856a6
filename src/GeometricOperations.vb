Public Module GeometricOperations

    ''' <summary>
    ''' Distance from point (px, py) to the segment (x1, y1)-(x2, y2): to the nearest point on the
    ''' segment, which is an end when the point lies beyond it.
    ''' </summary>
    Public Function GetDistanceToSegment(ByVal x1 As Double, ByVal y1 As Double, ByVal x2 As Double, ByVal y2 As Double, ByVal px As Double, ByVal py As Double) As Double
        Dim dx As Double = x2 - x1
        Dim dy As Double = y2 - y1
        Dim lengthSquared As Double = dx * dx + dy * dy
        Dim t As Double = 0
        If lengthSquared > 0 Then
            t = Utility.Clamp(((px - x1) * dx + (py - y1) * dy) / lengthSquared, 0, 1)
        End If
        Dim nx As Double = x1 + t * dx - px
        Dim ny As Double = y1 + t * dy - py
        Return Math.Sqrt(nx * nx + ny * ny)
    End Function

End Module
