Imports SelsaNix

''' <summary>
''' Job 7: the map checks, with their results in Form1's Output boxes and dialogs.
''' </summary>
Public Class MapCheckTests
    Inherits MapWindowTest

    ' 1 is a dead end; 2 is a switch (A to 1, C to 3, D to 4) with legs of 100, 30 and 28 px;
    ' 3 is exit 5; 2 unloads and 4 loads boxcars; 5 is a short section on its own.
    Private Shared ReadOnly Yard As String() = {
        "L1=100:100:200:100:0:1:1:2:1:0:0:0~",
        "L2=200:100:300:100:0:1:2:3:4:4:16:0~",
        "L3=300:100:330:100:5:2:3:3:3:0:0:0~",
        "L4=300:100:320:120:0:2:4:4:4:64:16:0~",
        "L5=500:300:505:300:0:5:5:5:5:0:0:0~"}

    Public Sub New()
        WriteProject(621, Yard)
        OpenMap(621)
    End Sub

    Private Shared Function Output() As String()
        Return UI.Run(Function() {MainWindow.OutputTextBox1.Text, MainWindow.OutputTextBox2.Text, MainWindow.OutputTextBox3.Text})
    End Function

    <Fact>
    Public Sub DeadEndsSwitchesAndShortTracksAreCounted()
        Click(Function(f) f.DTButton)
        Assert.Equal({"Dead End", "5", "2"}, Output())
        Assert.Equal({1, 5}, {1, 2, 3, 4, 5}.Where(Function(id) Field(Of Integer())("iproblem")(id) = 1))
        Click(Function(f) f.SCKButton)
        Assert.Equal({"Leg Length", "1", "1"}, Output())
        Click(Function(f) f.SOPButton)
        Assert.Equal("Switch Op.", Output()(0))
        Click(Function(f) f.CTButton)
        Assert.Equal({"Short Track", "5", "1"}, Output())
        Press(Keys.Tab)
        Assert.Equal({"", "", ""}, Output())
    End Sub

    <Fact>
    Public Sub CarCheckListsTheSidingsPerCarType()
        Click(Function(f) f.CCKButton)
        Dim check = UI.Run(Function() Application.OpenForms.OfType(Of carcheckform).Single)
        Try
            Assert.Equal({"Boxcar: 1"}, UI.Run(Function() check.LoadListBox.Items.Cast(Of String).ToArray))
            Assert.Equal({"Boxcar: 1"}, UI.Run(Function() check.UnloadListBox.Items.Cast(Of String).ToArray))
            Assert.False(MainWindow.CarTypesButton.Enabled)
        Finally
            UI.Run(Sub() check.ExitButton.PerformClick())
        End Try
        Assert.True(MainWindow.CarTypesButton.Enabled)
        ' The window's close box ends the check as Exit does: no highlight, the button back on.
        Click(Function(f) f.CCKButton)
        check = UI.Run(Function() Application.OpenForms.OfType(Of carcheckform).Single)
        UI.Run(Sub()
                   check.HighlightCarTypeCheckBox.Checked = True
                   check.LoadListBox.SelectedIndex = 0
               End Sub)
        Assert.True(MapMake.highlightCarType)
        UI.Run(Sub() check.Close())
        Assert.False(MapMake.highlightCarType)
        Assert.True(MainWindow.CarTypesButton.Enabled)
    End Sub

    Private Shared Sub Find(ByVal carTypeRow As Integer)
        Dim answered As Boolean = False
        UI.Run(Sub()
                   UI.WhenShown(Of ulcheckform)(Sub(dialog)
                                                    dialog.CarTypeListBox.SelectedIndex = carTypeRow
                                                    dialog.OKButton.PerformClick()
                                                    answered = True
                                                End Sub)
                   MainWindow.FindButton.PerformClick()
               End Sub)
        ' The frame that reads the Find flag shows the dialog.
        For wait As Integer = 1 To 250
            If answered Then Exit For
            Frame()
        Next
        Assert.True(answered)
        Frame()
    End Sub

    <Fact>
    Public Sub FindFlagsTheSidingsThatTakeTheCarType()
        ' Row 1 is the first parent car type, Boxcar.
        Find(1)
        Assert.Equal("Boxcar", MapMake.icarvalue.Name)
        Assert.Equal({2, 4}, {1, 2, 3, 4, 5}.Where(Function(id) Field(Of Integer())("iproblem")(id) = 1))
        ' Extending a section while the sidings are flagged goes on drawing.
        ClickAt(502, 300)
        Press(Keys.Control Or Keys.C)
        ClickAt(600, 400)
        Assert.Equal({505, 300, 600, 400}, Ends(6))
        ' No car type finds the load and unload sections with no car mask.
        UI.Run(Sub() MapMake.ulMask(4) = 0)
        Find(0)
        Assert.Null(MapMake.icarvalue)
        Assert.Equal({4}, {1, 2, 3, 4, 5}.Where(Function(id) Field(Of Integer())("iproblem")(id) = 1))
    End Sub

End Class
