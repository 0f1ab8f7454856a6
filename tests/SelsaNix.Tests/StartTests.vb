''' <summary>
''' Job 1: the program started offline (-O) loads Form1 from the shipped data.
''' </summary>
Public Class StartTests

    <Fact>
    Public Sub StartsOfflineFromTheShippedData()
        ' Program.MainWindow is the Form1 the program itself started; its controls are read inside
        ' UI.Run on the UI thread.
        Dim main = Program.MainWindow
        UI.Run(Sub()
                   Assert.StartsWith("FYM Map Design - V", main.Text)
                   Assert.True(SelsaNix.Form1.boloffline)
                   Assert.Equal({"Boxcar", "Hopper", "Tank car", "Flatcar"}, ElroBex.GameData.ParentCarTypes.Select(Function(ct) ct.Name))
                   Assert.Equal(100, main.ExitNumberComboBox.Items.Count)
                   Assert.Equal("Building", main.TrackLabelTypeComboBox.Text)
                   Assert.Equal(30, SelsaNix.Form1.iswtlth)
                   Assert.Equal(1.0F, SelsaNix.Form1.ifact)
                   Assert.Equal("Player", SelsaNix.Form1.strusername)
               End Sub)
        ' Start-up creates the construction backup folder and a dated log file that begins with
        ' "Logging started".
        Assert.True(Directory.Exists(DataPaths.ConstructionBackupDirPath))
        Assert.Contains(Directory.GetFiles(DataPaths.LogDirPath, "FYMLog_*.txt"), Function(log) File.ReadAllText(log).Contains("Logging started"))
    End Sub

    <Fact>
    Public Sub KeysBeforeAnyMapIsOpenGoNowhere()
        Dim main = Program.MainWindow
        ' The map window is kept and cleared to stand for no open map, then restored in Finally so
        ' later tests still find it.
        Dim mapWindow = Form1.fformmapdesign
        UI.Run(Sub()
                   Form1.fformmapdesign = Nothing
                   Try
                       ' A check box hands the keyboard to the map, and Tab always goes to it.
                       main.HideAllCheckBox.Checked = Not main.HideAllCheckBox.Checked
                       main.HideAllCheckBox.Checked = Not main.HideAllCheckBox.Checked
                       For Each key In {Keys.A, Keys.Tab}
                           Dim press As New KeyEventArgs(key)
                           ' With no map window, neither A nor Tab is marked handled.
                           main.SpecialKeyHandler(main, press)
                           Assert.False(press.Handled)
                       Next
                   Finally
                       Form1.fformmapdesign = mapWindow
                   End Try
               End Sub)
    End Sub

End Class
