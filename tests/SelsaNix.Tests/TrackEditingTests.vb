Imports SelsaNix

''' <summary>
''' Job 5: laying and changing track in the map view, by mouse, keys and Form1's buttons.
''' </summary>
Public Class TrackEditingTests
    Inherits MapWindowTest

    ' Sections 1-2-3 in a row, joined C to A.
    Public Shared ReadOnly Row As String() = {
        "L1=100:100:200:100:0:1:1:2:1:0:0:0~",
        "L2=200:100:300:100:0:1:2:3:2:0:0:0~",
        "L3=300:100:400:100:0:2:3:3:3:0:0:0~"}

    ''' <summary>
    ''' Each test passes its own yard number, so every test writes and opens a separate map.
    ''' </summary>
    Public Shared Sub OpenRow(ByVal yard As Integer, ParamArray more As String())
        WriteProject(yard, Row.Concat(more).ToArray)
        OpenMap(yard)
    End Sub

    <Fact>
    Public Sub ClickSelectsAndKeysWalkTheLinks()
        OpenRow(601)
        ' A click on section 2 selects it and shows "2-100" in the first output box.
        ClickAt(250, 100)
        Assert.Equal(2, MapMake.SelectedTrackID)
        Assert.Equal("2-100", MainWindow.OutputTextBox1.Text)
        ' A steps from section 2 to the section joined at its A end, 1; C twice then walks 1 to 2
        ' to 3.
        Press(Keys.A)
        Assert.Equal(1, MapMake.SelectedTrackID)
        Press(Keys.C)
        Press(Keys.C)
        Assert.Equal(3, MapMake.SelectedTrackID)
        ' C of section 3 is free: the selection stays.
        Press(Keys.C)
        Assert.Equal(3, MapMake.SelectedTrackID)
        Press(Keys.Escape)
        Assert.Equal(-1, MapMake.SelectedTrackID)
    End Sub

    <Fact>
    Public Sub LayingFreeSectionsAndExtendingFromAFreeEnd()
        OpenRow(602)
        ' Ctrl-click starts a free section at (500,300) and the next click ends it; the new
        ' section 4 links only to itself at all four ends.
        CtrlClickAt(500, 300)
        ClickAt(600, 300)
        Assert.Equal({500, 300, 600, 300}, Ends(4))
        Assert.Equal({4, 4, 4, 4}, Links(4))
        ' Ctrl+C extends from 4's free end at (600,300): section 5 starts there, its first link is
        ' 4 and 4's third link becomes 5.
        Press(Keys.Control Or Keys.C)
        ClickAt(700, 350)
        Assert.Equal({600, 300, 700, 350}, Ends(5))
        Assert.Equal({4, 5, 5, 5}, Links(5))
        Assert.Equal(5, Links(4)(2))
        ' TrackD extends the same way from section 5, filling 5's fourth link with 6.
        Click(Function(f) f.TrackDButton)
        ClickAt(700, 450)
        Assert.Equal({700, 350, 700, 450}, Ends(6))
        Assert.Equal(6, Links(5)(3))
        ' Ending on an existing section joins the two.
        Press(Keys.Control Or Keys.C)
        ' (120,100) lies on section 1, so section 7 ends at section 1's start (100,100) and the
        ' two link to each other.
        ClickAt(120, 100)
        Assert.Equal({700, 450, 100, 100}, Ends(7))
        Assert.Equal({6, 7, 1, 7}, Links(7))
        Assert.Equal(7, Links(1)(0))
        ' Deleting 7 sets its first link to -1, returns section 1 to its links before 7 was laid,
        ' and selects 6, where 7 began.
        Click(Function(f) f.TrackDeleteButton)
        Assert.Equal(-1, Links(7)(0))
        Assert.Equal({1, 1, 2, 1}, Links(1))
        Assert.Equal(6, MapMake.SelectedTrackID)
    End Sub

    <Fact>
    Public Sub ArrowsMoveTheActiveEndAndTheEndsJoinedToIt()
        OpenRow(603)
        ClickAt(250, 100)
        ' Home makes section 2's first end active; Up moves it 1 px together with section 1's
        ' joined end, and Shift+Up moves it 10 px, 99 to 89.
        Press(Keys.Home)
        Press(Keys.Up)
        ' Section 1's end joined to end 1 of section 2 moves with it.
        Assert.Equal({100, 100, 200, 99}, Ends(1))
        Assert.Equal({200, 99, 300, 100}, Ends(2))
        Press(Keys.Shift Or Keys.Up)
        Assert.Equal({200, 89, 300, 100}, Ends(2))
        ' End switches to the second end, which Down moves together with section 3's start.
        Press(Keys.End)
        Press(Keys.Down)
        Assert.Equal({200, 89, 300, 101}, Ends(2))
        Assert.Equal({300, 101, 400, 100}, Ends(3))
        ' Swap makes the first end active again, so Left moves it and section 1's joined end to x
        ' 199.
        Click(Function(f) f.SwapButton)
        Press(Keys.Left)
        Assert.Equal({199, 89, 300, 101}, Ends(2))
        ' Ctrl+Right shifts every section 1 px right: section 1 goes from x 100..199 to 101..200
        ' and section 3 from 301..400 to 302..401? No: section 3 goes from 300..400 to 301..401.
        Press(Keys.Control Or Keys.Right)
        Assert.Equal({101, 100, 200, 89}, Ends(1))
        Assert.Equal({301, 101, 401, 100}, Ends(3))
        ' The Move buttons press the arrow keys.
        Click(Function(f) f.MoveDownButton)
        Frame()
        Assert.Equal({200, 90, 301, 101}, Ends(2))
    End Sub

    <Fact>
    Public Sub CtrlORotatesAllTrackAboutTheMiddle()
        OpenRow(604)
        ' Rotation maps (x,y) to (xMid + yMid - y, yMid + x - xMid); with xMid = yMid = 500,
        ' (100,100) goes to (900,100) and (200,100) to (900,200).
        Dim xMid = CInt(Field(Of Integer)("intMaxX") / 2)
        Dim yMid = CInt(Field(Of Integer)("intMaxY") / 2)
        Press(Keys.Control Or Keys.O)
        Assert.Equal({xMid - (100 - yMid), 100 - xMid + yMid, xMid - (100 - yMid), 200 - xMid + yMid}, Ends(1))
    End Sub

    <Fact>
    Public Sub GrowAndShrinkMoveTheFreeEndUntilStopped()
        OpenRow(605)
        ' Grow is clicked once to start and once to stop, with about a second of frames between;
        ' the free end at x 400 must end up 4 to 30 px further out and stay at y 100.
        UI.Run(Sub() MainWindow.GrowShrinkComboBox.SelectedIndex = 0)
        ClickAt(350, 100)
        Press(Keys.End)
        Click(Function(f) f.GrowButton)
        Dim until = Now.AddSeconds(1)
        Do While Now < until
            Frame()
        Loop
        Click(Function(f) f.GrowButton)
        Dim grown = Ends(3)(2)
        Assert.InRange(grown, 404, 430)
        Assert.Equal(100, Ends(3)(3))
        ' An extra frame after the stop must leave the end where it was.
        Frame()
        Assert.Equal(grown, Ends(3)(2))
        Click(Function(f) f.ShrinkButton)
        until = Now.AddSeconds(1)
        Do While Now < until
            Frame()
        Loop
        Click(Function(f) f.ShrinkButton)
        ' Shrinking for a similar time takes the end back by at least 4 px, but not below 380.
        Assert.InRange(Ends(3)(2), 380, grown - 4)
    End Sub

    <Fact>
    Public Sub RLinAndXopAddSectionsBeyondTheFreeEnd()
        OpenRow(606)
        ClickAt(350, 100)
        ' With index 3 the section added beyond section 3's free end is 50 px long, and the box
        ' then moves on to index 4.
        UI.Run(Sub() MainWindow.RLinComboBox.SelectedIndex = 3)
        Click(Function(f) f.RLinButton)
        Assert.Equal({400, 100, 450, 100}, Ends(4))
        Assert.Equal(4, MapMake.SelectedTrackID)
        Assert.Equal(4, UI.Run(Function() MainWindow.RLinComboBox.SelectedIndex))
        ' With switch length 0, XOP lays three 15 px sections in a chain, from 450 to 495.
        UI.Run(Sub() MainWindow.SwitchLengthComboBox.SelectedIndex = 0)
        Click(Function(f) f.XOPButton)
        Assert.Equal({450, 100, 465, 100}, Ends(5))
        Assert.Equal({465, 100, 480, 100}, Ends(6))
        Assert.Equal({480, 100, 495, 100}, Ends(7))
        Assert.Equal({6, 7, 7, 7}, Links(7))
        UI.Run(Sub() MainWindow.SwitchLengthComboBox.SelectedIndex = 3)
    End Sub

    <Fact>
    Public Sub SwapLegsChangesOverTheLinkedLegsOfASwitch()
        ' Section 1 links to itself at its first end (A free), to 4 at the second, and to legs 2
        ' and 3 at the third and fourth.
        WriteProject(607, {"L1=100:100:200:100:0:1:4:2:3:0:0:0~",
                           "L2=200:100:300:100:0:1:2:2:2:0:0:0~",
                           "L3=200:100:300:130:0:1:3:3:3:0:0:0~",
                           "L4=0:100:100:100:0:4:4:1:4:0:0:0~"})
        OpenMap(607)
        ClickAt(150, 100)
        Click(Function(f) f.SwapCDLegsButton)
        Assert.Equal({1, 4, 3, 2}, Links(1))
        ' A is free, so there is no A-B pair to swap.
        Click(Function(f) f.SwapABLegsButton)
        Assert.Equal({1, 4, 3, 2}, Links(1))
    End Sub

    <Fact>
    Public Sub CopyTrackLaysAParallelLine()
        OpenRow(608)
        ClickAt(150, 100)
        ' For this horizontal section, Forward enables the Up copy but not the Right one.
        Click(Function(f) f.CopyTrackForwardButton)
        Frame()
        Assert.True(UI.Run(Function() MainWindow.CopyTrackUpButton.Enabled))
        Assert.False(UI.Run(Function() MainWindow.CopyTrackRightButton.Enabled))
        Click(Function(f) f.CopyTrackUpButton)
        ' Up lays a copy 5 px above section 1 and moves the selection on to section 2, so the next
        ' Up copies 2 and joins it to 4.
        Assert.Equal({100, 95, 200, 95}, Ends(4))
        Assert.Equal(2, MapMake.SelectedTrackID)
        Click(Function(f) f.CopyTrackUpButton)
        Assert.Equal({200, 95, 300, 95}, Ends(5))
        Assert.Equal({4, 5, 5, 5}, Links(5))
        Assert.Equal(5, Links(4)(2))
        ' Pressing Forward again turns the Up copy off.
        Click(Function(f) f.CopyTrackForwardButton)
        Assert.False(UI.Run(Function() MainWindow.CopyTrackUpButton.Enabled))
    End Sub

    <Fact>
    Public Sub CleanUpsRemoveShortAndOrphanSections()
        OpenRow(609, "L4=400:100:401:100:0:3:4:4:4:0:0:0~", "L5=500:300:600:300:0:5:5:5:5:0:0:0~")
        ' Ctrl+L removes the 1 px section 4 (x 400 to 401), reports one removal, and section 3's
        ' third link points back to 3 itself.
        Press(Keys.Control Or Keys.L)
        Assert.Equal("1", MainWindow.OutputTextBox3.Text)
        Assert.Equal(-1, Links(4)(0))
        Assert.Equal({2, 3, 3, 3}, Links(3))
        ' Ctrl+Z removes section 5, which is joined to nothing, reports one removal and leaves
        ' section 3's links as they were.
        Press(Keys.Control Or Keys.Z)
        Assert.Equal("1", MainWindow.OutputTextBox2.Text)
        Assert.Equal(-1, Links(5)(0))
        Assert.Equal(2, Links(3)(0))
    End Sub

End Class
