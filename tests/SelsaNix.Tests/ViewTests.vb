Imports SelsaNix

''' <summary>
''' Job 8: panning and what the map view shows; and G, the turntable animation.
''' </summary>
Public Class ViewTests
    Inherits MapWindowTest

    ''' <summary>The first line the last frame drew: x1, y1, x2, y2, colour.</summary>
    Private Shared Function FirstLineDrawn() As Single()
        ' Vertices 0 and 1 are taken as the two ends of the first line, and the colour comes from
        ' vertex 0 alone.
        Dim lines = Field(Of Microsoft.DirectX.Direct3D.CustomVertex.TransformedColored())("m_data")
        Return {lines(0).X, lines(0).Y, lines(1).X, lines(1).Y, lines(0).Color}
    End Function

    <Fact>
    Public Sub RightDragPansTheView()
        WriteProject(631, TrackEditingTests.Row, 3000, 2000)
        OpenMap(631)
        UI.Run(Sub()
                   ' The drag moves 100 left and 50 up, from (500, 300) to (400, 250), and the
                   ' checks below expect the view offsets to become exactly 100 and 50.
                   MouseEvent("OnMouseDown", MouseButtons.Right, 500, 300)
                   MouseEvent("OnMouseMove", MouseButtons.Right, 400, 250)
                   MouseEvent("OnMouseUp", MouseButtons.Right, 400, 250)
               End Sub)
        Frame()
        Assert.Equal(100.0F, Field(Of Single)("lefthook"))
        Assert.Equal(50.0F, Field(Of Single)("tophook"))
        ' With the view moved by (100, 50), the first line is expected at screen y 50 from x 0 to
        ' 100, and a click at (150, 50) is expected to hit track 2.
        Assert.Equal({0, 50, 100, 50}, FirstLineDrawn().Take(4))
        ClickAt(150, 50)
        Assert.Equal(2, MapMake.SelectedTrackID)
    End Sub

    <Fact>
    Public Sub HideAllAndVFymChangeWhatIsDrawn()
        TrackEditingTests.OpenRow(632)
        Frame()
        Assert.Equal(100.0F, FirstLineDrawn()(0))
        UI.Run(Sub() MainWindow.HideAllCheckBox.Checked = True)
        Frame()
        Assert.Equal(0.0F, FirstLineDrawn()(0))
        ' After Hide all moved the first line's start from x 100 to 0, Ctrl+H is expected to bring
        ' back x 100 while the box stays checked.
        Press(Keys.Control Or Keys.H)
        Assert.Equal(100.0F, FirstLineDrawn()(0))
        UI.Run(Sub() MainWindow.HideAllCheckBox.Checked = False)
        ' V-FYM leaves map design mode and works out the switches to draw.
        WriteProject(633, {"L1=100:100:200:100:0:1:4:2:3:0:0:0~", "L2=200:100:300:100:0:1:2:2:2:0:0:0~",
                           "L3=200:100:300:130:0:1:3:3:3:0:0:0~", "L4=0:100:100:100:0:4:4:1:4:0:0:0~"})
        OpenMap(633)
        Click(Function(f) f.VFYMButton)
        Assert.False(Form1.bolmapdesign)
        ' In project 633, L1 ends at 200:100, where L2 and L3 both start, so that is the only
        ' point three lines share. L4 meets L1 at 100:100 with just two lines, and one switch is
        ' expected.
        Assert.Equal(1, Field(Of Integer)("iswtcnt"))
        Click(Function(f) f.VFYMButton)
        Assert.True(Form1.bolmapdesign)
    End Sub

    <Fact>
    Public Sub MimBoxesOfTheMapAreListedAndDrawn()
        TrackEditingTests.OpenRow(634)
        Assert.False(MainWindow.MIMCheckBox.Enabled)
        ' The map is closed before its yard file is edited, then reopened so the new block is
        ' read.
        UI.Run(Sub() Map.Close())
        Dim lines = File.ReadAllLines(YardFile(634)).ToList
        ' The block goes after the file's third line: the id 1010, then four corners of a 300 by
        ' 150 box.
        lines.InsertRange(3, {"MIM:1010", "100:50", "400:50", "400:200", "100:200"})
        File.WriteAllLines(YardFile(634), lines)
        OpenMap(634)
        Assert.True(MainWindow.MIMCheckBox.Enabled)
        Assert.Equal({"1010"}, UI.Run(Function() MainWindow.MIMComboBox.Items.Cast(Of Object).Select(Function(id) id.ToString).ToArray))
        UI.Run(Sub() MainWindow.MIMCheckBox.Checked = True)
        Frame()
        ' Saving writes the MIM block back as it was read.
        Press(Keys.Control Or Keys.S)
        ' Eight lines are the three originals plus the five inserted ones.
        Assert.Equal(lines.Take(8), File.ReadAllLines(YardFile(634)).Take(8))
    End Sub

    <Fact>
    Public Sub MinimiseAndMaximiseTheMap()
        TrackEditingTests.OpenRow(635)
        UI.Run(Sub() MainWindow.MinimizeButton.PerformClick())
        Assert.Equal(FormWindowState.Minimized, Map.WindowState)
        ' Minimising is expected to report in the output box and disable yard editing until the
        ' map is maximised again.
        Assert.Equal("Map Minimized", MainWindow.OutputTextBox1.Text)
        Assert.False(MainWindow.EditYRDToolStripMenuItem.Enabled)
        UI.Run(Sub() MainWindow.MaximizeButton.PerformClick())
        Assert.Equal(FormWindowState.Maximized, Map.WindowState)
        Assert.True(MainWindow.EditYRDToolStripMenuItem.Enabled)
        Assert.False(Form1.bolnodopaint)
    End Sub

    <Fact>
    Public Sub GTurnsATurntableAboutItsMiddle()
        TrackEditingTests.OpenRow(636)
        ClickAt(250, 100)
        UI.Run(Sub() MainWindow.TurntableCheckBox.Checked = True)
        Frame()
        Press(Keys.G)
        ' The pause gives the turn time to advance before the next frame, so the end has moved but
        ' should stay on its circle.
        Threading.Thread.Sleep(300)
        Frame()
        Dim x1 = Field(Of Double)("ittx1")
        Dim y1 = Field(Of Double)("itty1")
        ' The end stays on the circle of radius 50 about (250, 100), turned a little way round.
        Assert.Equal(50.0, Math.Sqrt((x1 - 250) ^ 2 + (y1 - 100) ^ 2), 3)
        Assert.InRange(Field(Of Double)("ttangle"), 0.001, 0.5)
        Assert.True(Field(Of Boolean)("bolturntableactive"))
        ' A second G is expected to stop the turntable.
        Press(Keys.G)
        Assert.False(Field(Of Boolean)("bolturntableactive"))
    End Sub

End Class
