Imports ElroBex

''' <summary>
''' The rules the map view rests on: siding numbers, MIM and polygon containment, background tiles
''' and the key bindings.
''' </summary>
Public Class RuleTests

    ''' <summary>
    ''' Every section in these tests is built from one map-file line, with False and 0 always passed
    ''' as the other two arguments.
    ''' </summary>
    Private Shared Function Section(ByVal line As String) As TrackSection
        Return New TrackSection(line, False, 0)
    End Function

    <Fact>
    Public Sub SidingsGrowAlongMatchingTrackThenTakeTheNearestSections()
        ' Keying the sections by id lets sidings(id) and sections(6) index by section number
        ' rather than by list position.
        Dim sections = {
            "L1=100:100:200:100:-2:1:1:2:1:64:16:0~",
            "L2=200:100:300:100:0:1:2:2:2:64:16:0~",
            "L3=100:150:200:150:0:3:3:3:3:64:16:0~",
            "L4=100:400:200:400:0:4:4:4:4:64:16:0~",
            "L5=300:100:400:100:0:5:5:5:5:64:32:0~"}.Select(AddressOf Section).ToDictionary(Function(ts) ts.id)
        ' 2 is joined to siding 2, 3 lies 50 px from it, 4 is too far and 5 takes other cars.
        Dim sidings = SidingNumberAssignments.FromTrackSections(sections)
        ' Reading the result for ids 1 to 5 in order lines the expected array up with the section
        ' numbers; a section outside any siding reads 0.
        Assert.Equal({2, 2, 2, 0, 0}, {1, 2, 3, 4, 5}.Select(Function(id) sidings(id)))
        ' A numbered section unlike the first of its siding is reported.
        sections(6) = Section("L6=500:500:600:500:-2:6:6:6:6:4:16:0~")
        ' Section 6 also opens siding 2 but differs from section 1 in its tenth number (4 against
        ' 64), so Item1 of the returned tuple lists just that siding number.
        Assert.Equal({2}, SidingNumberAssignments.AssignSectionsToSidings(sections).Item1)
    End Sub

    <Fact>
    Public Sub PolygonsContainThePointsWithinTheirEdges()
        ' An L shape: the 10 by 10 square with the 6 by 6 corner where x and y both exceed 4 cut
        ' away, listed in the order the polygon reports as counterclockwise.
        Dim ell As New Polygon({New PointF(0, 0), New PointF(10, 0), New PointF(10, 4), New PointF(4, 4), New PointF(4, 10), New PointF(0, 10)})
        ' (2,8) lies in the upright arm and (8,2) in the lower arm; (8,8) is in the cut-away
        ' corner and (-1,2) is left of every edge.
        Assert.True(ell.ContainsPoint(2, 8))
        Assert.True(ell.ContainsPoint(New PointF(8, 2)))
        Assert.False(ell.ContainsPoint(8, 8))
        Assert.False(ell.ContainsPoint(-1, 2))
        Assert.True(ell.IsCounterclockwise)
        ' Reversing the list in place flips the winding that IsCounterclockwise reads from the
        ' current vertex order.
        ell.Coordinates.Reverse()
        Assert.False(ell.IsCounterclockwise)
        ell.EnsureCounterclockwise()
        Assert.True(ell.IsCounterclockwise)
        ' The bounds still span the whole square although one corner is missing; the expected
        ' order is XMin, XMax, YMin, YMax.
        Assert.Equal({0.0F, 10.0F, 0.0F, 10.0F}, {ell.XMin, ell.XMax, ell.YMin, ell.YMax})
    End Sub

    <Fact>
    Public Sub MimPolygonsParseTheirBlocksAndTakeSectionsByTheirFirstEnd()
        ' The leading line before any MIM header is skipped, the id is taken after the last colon
        ' (so "MIM:Hub:1011" gives 1011), and the blank line adds no corner, leaving four for
        ' 1010.
        Dim mims = MIMPolygon.ParseMIMData(New Queue(Of String)({"ignored", "MIM:1010", "100:50", "100:200", "", "400:200", "400:50", "MIM:Hub:1011", "0:0", "10:0", "10:10"}), False)
        Assert.Equal({"1010", "1011"}, mims.Select(Function(m) m.MapID.ToString))
        Assert.Equal(4, mims(0).Coordinates.Count)
        Assert.True(mims(0).IsCounterclockwise)
        ' The same segment is kept or refused by its first end: section 1 starts at (150,100),
        ' inside the box 100..400 by 50..200, while section 2 starts outside at (500,100).
        Assert.True(mims(0).Contains(Section("L1=150:100:500:100:0:1:1:1:1:0:0:0~")))
        Assert.False(mims(0).Contains(Section("L2=500:100:150:100:0:2:2:2:2:0:0:0~")))
        ' Section 3's box, x 10..50, lies wholly left of the polygon's x range 100..400.
        Assert.False(mims(0).IntersectsBoundingBox(Section("L3=10:100:50:120:0:3:3:3:3:0:0:0~")))
        ' The one-argument overload refuses a block whose map ID it does not know.
        Assert.Contains("unknown map ID", Assert.ThrowsAny(Of Exception)(Function() MIMPolygon.ParseMIMData(New Queue(Of String)({"MIM:987654", "0:0"}))).Message)
    End Sub

    <Fact>
    Public Sub BackgroundTilesCoverTheScreenFromTheViewOffset()
        ' Tiles of 1024 px in a 2 by 2 grid, viewed from offset (100,50) on a 1200 by 1100 screen:
        ' tile 1 is drawn at x 923 = 1024 - 100 and its source ends at 277 = 1200 - 923; tile 2 is
        ' drawn at y 973 = 1024 - 50 and ends at 127 = 1100 - 973.
        Dim tiles = New TextureDrawCoordCalculator(1024, 2, 2).CalculateTexturePositions(100, 50, 1200, 1100)
        Assert.Equal({0, 1, 2, 3}, tiles.Select(Function(t) t.TileIndex))
        Assert.Equal({New Point(100, 50), New Point(1023, 1023), New Point(0, 0)}, {tiles(0).SourceStartCoords, tiles(0).SourceEndCoords, tiles(0).OutCoords})
        Assert.Equal({New Point(0, 50), New Point(277, 1023), New Point(923, 0)}, {tiles(1).SourceStartCoords, tiles(1).SourceEndCoords, tiles(1).OutCoords})
        Assert.Equal({New Point(100, 0), New Point(1023, 127), New Point(0, 973)}, {tiles(2).SourceStartCoords, tiles(2).SourceEndCoords, tiles(2).OutCoords})
        ' Beyond the last tile nothing is drawn.
        Assert.Empty(New TextureDrawCoordCalculator(1024, 1, 1).CalculateTexturePositions(1100, 0, 500, 500))
    End Sub

    ''' <summary>
    ''' Records each bound method it runs, covering a public method, a private one that receives the
    ''' modifiers, and one method bound to two keys.
    ''' </summary>
    Private Class KeyTarget
        Public ReadOnly Calls As New List(Of String)
        <KeyBinding(Keys.S Or Keys.Control)>
        Public Sub Save()
            Calls.Add("save")
        End Sub
        <KeyBinding(Keys.Left)>
        Private Sub MoveLeft(ByVal modifiers As Keys)
            Calls.Add("left " & modifiers.ToString)
        End Sub
        <KeyBinding(Keys.A)>
        <KeyBinding(Keys.B)>
        Public Sub Walk()
            Calls.Add("walk")
        End Sub
    End Class

    ''' <summary>
    ''' A bound method with two parameters, which registration is expected to refuse.
    ''' </summary>
    Private Class BadKeyTarget
        <KeyBinding(Keys.X)>
        Public Sub TwoInputs(ByVal a As Keys, ByVal b As Keys)
        End Sub
    End Class

    <Fact>
    Public Sub KeyBindingsMatchExactlyOrPassTheModifiersOn()
        Dim target As New KeyTarget
        Dim router As New KeyboardInputRouter
        router.RegisterAllKeyBindings(target)
        ' Plain S and B with Alt match nothing, as Save and Walk need their exact keys, while both
        ' Left presses reach MoveLeft, which is handed whatever modifiers came with the key.
        For Each key In {Keys.S Or Keys.Control, Keys.S, Keys.Left Or Keys.Shift, Keys.Left, Keys.B, Keys.B Or Keys.Alt}
            router.HandleKeyEvent(New KeyEventArgs(key))
        Next
        Assert.Equal({"save", "left Shift", "left None", "walk"}, target.Calls)
        Assert.ThrowsAny(Of Exception)(Sub() router.RegisterAllKeyBindings(New BadKeyTarget))
    End Sub

End Class
