Imports SelsaNix

''' <summary>
''' Job 6: a section's type, label, exit and siding numbers and car types, set from Form1.
''' </summary>
Public Class SectionAttributeTests
    Inherits MapWindowTest

    ''' <summary>
    ''' Sets the box on the UI thread, then calls Frame before returning, since each caller asserts
    ''' on state that the change updates.
    ''' </summary>
    Private Shared Sub Check(ByVal box As Func(Of Form1, CheckBox), ByVal value As Boolean)
        UI.Run(Sub() box(MainWindow).Checked = value)
        Frame()
    End Sub

    <Fact>
    Public Sub TypeCheckBoxesSetTheTypeBitsAndClrClearsThem()
        ' In the row, section 1 spans x 100..200 and section 2 x 200..300 at y 100, so clicks at
        ' 150 and 250 pick sections 1 and 2.
        TrackEditingTests.OpenRow(611)
        ClickAt(250, 100)
        Check(Function(f) f.MainlineCheckBox, True)
        Check(Function(f) f.LoadSidingCheckBox, True)
        Check(Function(f) f.FuelCheckBox, True)
        ' The three ticked boxes together put 194 into section 2's entry of itrack.
        Assert.Equal(2 + 64 + 128, Field(Of Integer())("itrack")(2))
        ' Selecting another section shows its own bits in the boxes.
        ClickAt(150, 100)
        Assert.False(MainWindow.MainlineCheckBox.Checked)
        ClickAt(250, 100)
        Assert.True(MainWindow.FuelCheckBox.Checked)
        ' Clr leaves 64 of the 194 set.
        Click(Function(f) f.ClearTrackSettingsButton)
        Assert.Equal(64, Field(Of Integer())("itrack")(2))
    End Sub

    <Fact>
    Public Sub SettingsCopyForwardAndBackAlongTheLine()
        TrackEditingTests.OpenRow(612)
        ClickAt(150, 100)
        Check(Function(f) f.UnloadSidingCheckBox, True)
        ' Ctrl+F moves the selection on from section 1 to 2 and gives section 2 the Unload bit, 4.
        Press(Keys.Control Or Keys.F)
        Assert.Equal(2, MapMake.SelectedTrackID)
        Assert.Equal(4, Field(Of Integer())("itrack")(2))
        Click(Function(f) f.CopyForwardButton)
        Assert.Equal(3, MapMake.SelectedTrackID)
        Assert.Equal(4, Field(Of Integer())("itrack")(3))
        Check(Function(f) f.UnloadSidingCheckBox, False)
        Check(Function(f) f.HumpCheckBox, True)
        ' Section 3 is switched from 4 to Hump alone (32); stepping back with CopyBackward and
        ' Ctrl+R then gives 32 to sections 2 and 1 as well, so each step copies the current
        ' section's bits onto the one it reaches.
        Click(Function(f) f.CopyBackwardButton)
        Assert.Equal(2, MapMake.SelectedTrackID)
        Press(Keys.Control Or Keys.R)
        Assert.Equal(1, MapMake.SelectedTrackID)
        Assert.Equal({32, 32, 32}, {1, 2, 3}.Select(Function(id) Field(Of Integer())("itrack")(id)))
    End Sub

    <Fact>
    Public Sub LabelTextAndTypeAreSetWithSet()
        TrackEditingTests.OpenRow(613)
        ClickAt(250, 100)
        UI.Run(Sub()
                   MainWindow.TrackLabelTextBox.Text = "Freight House"
                   MainWindow.TrackLabelTypeComboBox.SelectedIndex = 2
               End Sub)
        ' Set stores the text and type, and Ctrl+S writes the map: section 2's line ends with
        ' label type 2 and the text after the "~".
        Click(Function(f) f.SetTrackLabelButton)
        Press(Keys.Control Or Keys.S)
        Assert.Equal("L2=200:100:300:100:0:1:2:3:2:0:0:2~Freight House", SectionLines(613)(1))
    End Sub

    <Fact>
    Public Sub ExitNumbersAreTakenOnceAndSidingNumbersAreStoredNegated()
        TrackEditingTests.OpenRow(614)
        ClickAt(150, 100)
        ' Choosing exit 7 and ticking Exit stores 7 for section 1 and points iexitindex(7) back at
        ' section 1.
        UI.Run(Sub() MainWindow.ExitNumberComboBox.SelectedIndex = 7)
        Check(Function(f) f.ExitCheckBox, True)
        Assert.Equal(7, MapMake.intExit(1))
        Assert.Equal(1, Form1.iexitindex(7))
        ' Exit 7 again elsewhere is refused, and so is exit 0.
        ClickAt(350, 100)
        UI.Run(Sub() MainWindow.ExitNumberComboBox.SelectedIndex = 7)
        Check(Function(f) f.ExitCheckBox, True)
        Assert.Equal(0, MapMake.intExit(3))
        ' The refused duplicate leaves section 3 at 0, unticks Exit and sets the Single field
        ' iexerror to 5.
        Assert.Equal(5.0F, Field(Of Single)("iexerror"), 1)
        Assert.False(MainWindow.ExitCheckBox.Checked)
        UI.Run(Sub() MainWindow.ExitNumberComboBox.SelectedIndex = 0)
        Check(Function(f) f.ExitCheckBox, True)
        Assert.Equal(0, MapMake.intExit(3))
        Assert.Equal(5.0F, Field(Of Single)("iexerror2"), 1)
        ' Siding 3 goes into the same intExit slot as -3, which the saved line shows as its fifth
        ' number.
        UI.Run(Sub() MainWindow.SidingNumberComboBox.SelectedIndex = 3)
        Frame()
        Assert.Equal(-3, MapMake.intExit(3))
        ' Unticking Exit gives number 7 back.
        ClickAt(150, 100)
        ' Unticking on section 1 clears both its exit and the index entry for 7, so 7 can be taken
        ' again.
        Check(Function(f) f.ExitCheckBox, False)
        Assert.Equal(0, MapMake.intExit(1))
        Assert.Equal(0, Form1.iexitindex(7))
        Press(Keys.Control Or Keys.S)
        Assert.Equal("L3=300:100:400:100:-3:2:3:3:3:0:0:0~", SectionLines(614)(2))
    End Sub

    <Fact>
    Public Sub CarsSetsTheCarMaskOfTheSection()
        TrackEditingTests.OpenRow(615)
        ClickAt(250, 100)
        UI.Run(Sub()
                   ' The handler is registered before the button opens the dialog; it picks the
                   ' first and third entries and confirms with OK.
                   UI.WhenShown(Of CarForm)(Sub(cars)
                                                cars.CarTypeListBox.SetSelected(0, True)
                                                cars.CarTypeListBox.SetSelected(2, True)
                                                cars.OKButton.PerformClick()
                                            End Sub)
                   MainWindow.CarTypesButton.PerformClick()
               End Sub)
        ' Boxcar (type 4) and Tank car (type 6).
        Assert.Equal(16L + 64L, MapMake.ulMask(2))
        ' CCK is expected enabled once the dialog has set a mask.
        Assert.True(MainWindow.CCKButton.Enabled)
        ' Closed with the window's close box, the dialog leaves the mask and the button as they were.
        UI.Run(Sub()
                   ' Closing without OK must change neither the mask nor CCK.
                   UI.WhenShown(Of CarForm)(Sub(cars) cars.Close())
                   MainWindow.CarTypesButton.PerformClick()
               End Sub)
        Assert.Equal(16L + 64L, MapMake.ulMask(2))
        Assert.True(MainWindow.CCKButton.Enabled)
    End Sub

    <Fact>
    Public Sub InspectAndElectricBitsStayOnTheSectionsThatCarryThem()
        ' The extra section 4 carries 17408 = 1024 + 16384 in its tenth number.
        TrackEditingTests.OpenRow(616, "L4=500:100:600:100:0:4:4:4:4:17408:0:0~")
        ClickAt(550, 100)
        Frame()
        ' Selecting section 4 shows those two bits in itrack, while section 2, without them, shows
        ' 0.
        Assert.Equal(1024 + 16384, Field(Of Integer())("itrack")(4))
        ClickAt(250, 100)
        Frame()
        Assert.Equal(0, Field(Of Integer())("itrack")(2))
    End Sub

End Class
