''' <summary>
''' Represents a polygon tagged with a map ID and decides whether a track section's first endpoint
''' lies inside it. ParseMIMData builds these from text: each line beginning with MIM starts a
''' polygon and supplies its map ID, the following x:y lines add its points, and the finished shape
''' is made counterclockwise before it is listed. Contains runs the cheap rejection in
''' IntersectsBoundingBox before the point test.
''' </summary>
Public Class MIMPolygon
    Inherits Polygon
    Public MapID As MapID
    Public Function Contains(ts As TrackSection) As Boolean
        If Not IntersectsBoundingBox(ts) Then Return False

        'If the endpoint of the trackwalk is in the polygon, return TRUE
        If ContainsPoint(ts.X1, ts.Y1) Then
            Return True
        Else
            Return False
        End If
    End Function
    ''' <summary>
    ''' Rejects only when both endpoints lie beyond the same edge; a section from X1 -5 to X2 5 with
    ''' an XMin of 0 still passes, so true means possibly overlapping.
    ''' </summary>
    Public Function IntersectsBoundingBox(ts As TrackSection) As Boolean
        If ts.X1 < Me.XMin And ts.X2 < Me.XMin Then
            Return False
        End If
        If ts.X1 > Me.XMax And ts.X2 > Me.XMax Then
            Return False
        End If
        If ts.Y1 < Me.YMin And ts.Y2 < Me.YMin Then
            Return False
        End If
        If ts.Y1 > Me.YMax And ts.Y2 > Me.YMax Then
            Return False
        End If
        Return True
    End Function

    Public Shared Function ParseMIMData(mimLines As Queue(Of String), Optional checkMapIDs As Boolean = True) As List(Of MIMPolygon)
        Dim output As New List(Of MIMPolygon)

        Dim polyid As Integer = 0
        ' Lines before the first MIM header are dequeued and dropped.
        Do While mimLines.Count > 0
            Dim line As String = mimLines.Dequeue
            If line.StartsWith("MIM") Then
                polyid += 1
                ' A header of MIM:12 gives map ID 12 from the second field; with a name, as in
                ' MIM:Name:12, the ID comes from the third.
                Dim tmp As String() = line.Split(":")
                Dim polyMapID As MapID
                'Parse mapid
                If tmp.Length = 2 Then
                    'No name in datafile
                    polyMapID = MapID.FromInt(CInt(tmp(1)))
                Else
                    'Name in datafile
                    polyMapID = MapID.FromInt(CInt(tmp(2)))
                End If
                If checkMapIDs Then
                    If Not GameData.Maps.ContainsKey(polyMapID) Then
                        Throw New Exception("MIM Polygon " & polyid & " references unknown map ID " & polyMapID)
                    End If
                End If
                'Get points
                'Generate new polygon
                Dim mim As New MIMPolygon With {.MapID = polyMapID}
                Dim pointCount As Integer = 0
                ' Points stop at the next MIM header, which is left in the queue for the outer
                ' loop.
                Do While (mimLines.Count > 0) AndAlso Not (mimLines.Peek.StartsWith("MIM"))
                    line = mimLines.Dequeue
                    If line.Trim = "" Then Continue Do

                    tmp = line.Split(":")
                    mim.AddPoint(CInt(tmp(0)), CInt(tmp(1)))
                    pointCount += 1
                Loop

                mim.EnsureCounterclockwise()
                'Add polygon to list
                output.Add(mim)
            End If
        Loop

        Return output
    End Function
End Class
