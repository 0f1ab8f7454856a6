Imports SelsaNix

''' <summary>
''' Jobs 2 to 4: new map, edit map, save and close, through Form1's menus and the map window.
''' </summary>
Public Class MapFileTests

    ' Sections 1-2-3 in a row; 1 and 3 are exits 5 and 6, 3 is also a load siding with a label.
    Private Shared ReadOnly ThreeSections As String() = {
        "L1=100:100:200:100:5:1:1:2:1:2:0:0~",
        "L2=200:100:300:100:0:1:2:3:2:0:0:0~",
        "L3=300:100:400:100:6:2:3:3:3:64:16:1~Goods"}

    ''' <summary>
    ''' Answers for the NewMap dialog and the message box that follows are registered before the
    ''' menu click that opens them; the dialog handler fills in the number and name and presses OK.
    ''' </summary>
    Private Shared Sub NewMap(ByVal yard As Integer, ByVal name As String)
        Dim main = MainWindow
        UI.Run(Sub()
                   ' SelsaNix.NewMap is written in full because this helper is also called NewMap.
                   UI.WhenShown(Of SelsaNix.NewMap)(Sub(dialog)
                                                        dialog.YardNumberUpDown.Value = yard
                                                        dialog.YardNameTextBox.Text = name
                                                        dialog.OKButton.PerformClick()
                                                    End Sub)
                   UI.AnswerMessageBox()
                   main.NewYRDFileToolStripMenuItem.PerformClick()
               End Sub)
    End Sub

    <Fact>
    Public Sub NewMapWritesTheProjectFiles()
        ' The old file is deleted first so the project is created anew.
        File.Delete(YardFile(501))
        NewMap(501, "Test Yard")
        Assert.StartsWith("Project 501 created", UI.LastMessage)
        Dim header = File.ReadAllLines(YardFile(501))
        ' The new file must hold exactly three lines: header, map name, and an FVer line of the
        ' form number/number/four digits, with no [Lines] section yet.
        Assert.Equal({"FYM Map Editor V1.0", "Map=Test Yard"}, header.Take(2))
        Assert.Matches("^FVer=\d+/\d+/\d{4}$", header(2))
        Assert.Equal(3, header.Length)
        ' The history file gets Map and User lines, each ended by LF alone.
        Assert.Equal("Map=Test Yard" & vbLf & "User=Player" & vbLf, File.ReadAllText(YardFile(501, "his")))
    End Sub

    <Fact>
    Public Sub NewMapRefusesAnExistingProjectAndCancelMakesNone()
        WriteProject(502, ThreeSections)
        NewMap(502, "Again")
        Assert.Equal("Project 502 already exists", UI.LastMessage)
        ' Project 502 still holds "Map=Yard 502", so the refused creation left the file as it was.
        Assert.Contains("Map=Yard 502", File.ReadAllLines(YardFile(502)))
        File.Delete(YardFile(503))
        UI.Run(Sub()
                   UI.WhenShown(Of SelsaNix.NewMap)(Sub(dialog)
                                                        dialog.YardNumberUpDown.Value = 503
                                                        dialog.CancelButton.PerformClick()
                                                    End Sub)
                   MainWindow.NewYRDFileToolStripMenuItem.PerformClick()
               End Sub)
        ' After Cancel, Form1.yardNumber must hold 9999, not the 503 typed into the dialog, and no
        ' file may be made.
        Assert.Equal(9999, Form1.yardNumber)
        Assert.False(File.Exists(YardFile(503)))
    End Sub

    <Fact>
    Public Sub EditMapLoadsTheSectionsAndCutsTheImageIntoTiles()
        WriteProject(504, ThreeSections)
        Dim original = File.ReadAllText(YardFile(504))
        OpenMap(504)
        Try
            Assert.Equal(504, Form1.iyardref)
            ' Section 3's exit 6 goes into intExit, exit 5 points back to section 1 through
            ' iexitindex, and section 3's mask 16 goes into ulMask.
            Assert.Equal(6, MapMake.intExit(3))
            Assert.Equal(1, Form1.iexitindex(5))
            Assert.Equal(16L, MapMake.ulMask(3))
            ' The load keeps the file as it was in backup A; the image of 1500 x 600 needs 2 x 2 tiles.
            Assert.Equal(original, File.ReadAllText(Path.Combine(DataPaths.ConstructionBackupDirPath, "504A.yrd")))
            ' The tiles are numbered 0 to 3 in their file names, and each must be 1024 pixels
            ' square.
            For tile As Integer = 0 To 3
                Using tileImage = Drawing.Image.FromFile(Path.Combine(DataPaths.ConstructionTexturesDirPath, "504-NB" & tile & ".jpg"))
                    Assert.Equal(New Size(1024, 1024), tileImage.Size)
                End Using
            Next
            Using tile = New Bitmap(Path.Combine(DataPaths.ConstructionTexturesDirPath, "504-NB0.jpg"))
                ' Olive's green channel is 128; the range of 100 to 160 allows for JPEG
                ' compression shifting it.
                Assert.InRange(tile.GetPixel(10, 10).G, 100, 160)
            End Using
        Finally
            UI.Run(Sub() Map.Close())
        End Try
        ' Opened again, the tiles are taken as they are.
        Dim tileTime = File.GetLastWriteTimeUtc(Path.Combine(DataPaths.ConstructionTexturesDirPath, "504-NB3.jpg"))
        ' Sleeping over a second means a rewrite would show a later write time even where
        ' timestamps are coarse, so an equal time shows the tile was reused.
        Threading.Thread.Sleep(1100)
        OpenMap(504)
        UI.Run(Sub() Map.Close())
        Assert.Equal(tileTime, File.GetLastWriteTimeUtc(Path.Combine(DataPaths.ConstructionTexturesDirPath, "504-NB3.jpg")))
        ' Opening and closing with no edits must leave the section lines as written.
        Assert.Equal(ThreeSections, SectionLines(504))
    End Sub

    <Fact>
    Public Sub SectionIdsBeyondTheFirstArraysStillLoad()
        ' One id of 30000 serves as section id and every link, so the section arrays must reach
        ' index 30000, and saving must write the line back unchanged.
        Dim line As String = "L30000=100:100:200:100:0:30000:30000:30000:30000:0:0:0~"
        WriteProject(510, {line})
        OpenMap(510)
        Try
            Assert.Equal({100, 100, 200, 100}, Ends(30000))
            Press(Keys.Control Or Keys.S)
            Assert.Equal({line}, SectionLines(510))
        Finally
            UI.Run(Sub() Map.Close())
        End Try
    End Sub

    <Fact>
    Public Sub SaveWritesTheSectionLinesAndRotatesTheBackups()
        WriteProject(505, ThreeSections)
        OpenMap(505)
        Try
            ' Select section 3 and extend it straight from its free end (R-Lin).
            ClickAt(350, 100)
            Assert.Equal(3, MapMake.SelectedTrackID)
            UI.Run(Sub() MainWindow.RLinButton.PerformClick())
            Frame()
            UI.Run(Sub() MainWindow.SaveButton.PerformClick())
            Frame()
            ' The extension becomes section 4 from (400,100) to (500,100), as long as section 3
            ' and with its 64:16:1 values and label; section 3's line changes only where it now
            ' names 4, and section 4 names 3.
            Assert.Equal(ThreeSections.Take(2).Concat({"L3=300:100:400:100:6:2:3:4:3:64:16:1~Goods", "L4=400:100:500:100:0:3:4:4:4:64:16:1~Goods"}), SectionLines(505))
            ' The first save moves the file as loaded, still "Map=Yard 505", into backup B, after
            ' backup A made on load.
            Assert.Contains("Map=Yard 505", File.ReadAllLines(Path.Combine(DataPaths.ConstructionBackupDirPath, "505B.yrd")))
            Press(Keys.Control Or Keys.S)
            ' The second save puts the first save's output into C; past its first five lines, C
            ' must equal the section lines now in the .yrd.
            Assert.Equal(SectionLines(505), File.ReadAllLines(Path.Combine(DataPaths.ConstructionBackupDirPath, "505C.yrd")).Skip(5))
        Finally
            UI.Run(Sub() Map.Close())
        End Try
        ' Closing the map saved it once more, into backup D.
        Assert.True(File.Exists(Path.Combine(DataPaths.ConstructionBackupDirPath, "505D.yrd")))
    End Sub

    <Fact>
    Public Sub DeletingASectionFreesItsExitAndKeepsTheOthers()
        WriteProject(506, {"L1=100:100:200:100:5:1:1:2:1:2:0:0~",
                           "L2=200:100:300:100:7:1:2:3:2:0:0:0~",
                           "L3=300:100:400:100:6:2:3:3:3:0:0:0~"})
        OpenMap(506)
        Try
            ' The click selects section 2, the one with exit 7, and deleting it must clear
            ' iexitindex(7).
            ClickAt(250, 100)
            Press(Keys.Delete)
            Assert.Equal(0, Form1.iexitindex(7))
            UI.Run(Sub() MainWindow.SaveButton.PerformClick())
            Frame()
        Finally
            UI.Run(Sub() Map.Close())
        End Try
        ' Sections 1 and 3 keep exits 5 and 6, and links that named 2 now name the section itself:
        ' "1:1:2:1" becomes "1:1:1:1" and "2:3:3:3" becomes "3:3:3:3".
        Assert.Equal({"L1=100:100:200:100:5:1:1:1:1:2:0:0~", "L3=300:100:400:100:6:3:3:3:3:0:0:0~"}, SectionLines(506))
    End Sub

    <Fact>
    Public Sub OpeningAnotherYardClosesAndSavesTheFirst()
        WriteProject(507, ThreeSections)
        WriteProject(508, {"L1=100:100:200:100:0:1:1:1:1:0:0:0~"})
        Dim first = OpenMap(507)
        Dim second = OpenMap(508)
        Try
            ' Opening 508 must dispose 507's window, leave one map child, and set intMapLoaded to
            ' 508.
            Assert.True(first.IsDisposed)
            Assert.Equal(1, UI.Run(Function() MainWindow.MdiChildren.OfType(Of MapMake).Count))
            Assert.Equal(508, Form1.intMapLoaded)
        Finally
            UI.Run(Sub() second.Close())
        End Try
        ' Each yard was saved into its own file.
        Assert.True(File.Exists(Path.Combine(DataPaths.ConstructionBackupDirPath, "507B.yrd")))
        Assert.Equal(ThreeSections, SectionLines(507))
        Assert.Equal({"L1=100:100:200:100:0:1:1:1:1:0:0:0~"}, SectionLines(508))
        ' A yard opened after its window was closed opens anew.
        OpenMap(507)
        UI.Run(Sub() Map.Close())
        ' Closing the map window sets intMapLoaded back to 0.
        Assert.Equal(0, Form1.intMapLoaded)
    End Sub

    ''' <summary>
    ''' In a process of its own (Quit ends the process): opens yard N, extends section 1 and quits.
    ''' </summary>
    Public Shared Sub QuitWithTheMapOpen(ByVal yard As Integer)
        ' The parent test reads back the saved file: the click selects section 1, R-Lin extends
        ' it, and Quit must save before the process ends.
        OpenMap(yard)
        ClickAt(150, 100)
        UI.Run(Sub() MainWindow.RLinButton.PerformClick())
        Frame()
        UI.Run(Sub() MainWindow.QuitToolStripMenuItem.PerformClick())
    End Sub

    <Fact>
    Public Sub QuitSavesTheOpenMap()
        WriteProject(509, {"L1=100:100:200:100:0:1:1:1:1:0:0:0~"})
        ' This reruns the same host executable with the test assembly, -O, the user data folder
        ' after -FP- so the child uses the same project files, and the switch that names yard 509.
        Dim start As New ProcessStartInfo(Process.GetCurrentProcess().MainModule.FileName,
                                          $"""{GetType(TestHost).Assembly.Location}"" -O ""-FP-{DataPaths.UserDataDirPath}"" -quit-with-map-open:509") With {.UseShellExecute = False}
        Using quitting = Process.Start(start)
            ' The child has 60 seconds to quit, and must end with exit code 0.
            Assert.True(quitting.WaitForExit(60000))
            Assert.Equal(0, quitting.ExitCode)
        End Using
        ' Section 1's third link now names 2, and a new section 2 from (200,100) to (300,100)
        ' links back to 1, so the extension made before Quit was saved.
        Assert.Equal({"L1=100:100:200:100:0:1:1:2:1:0:0:0~", "L2=200:100:300:100:0:1:2:2:2:0:0:0~"}, SectionLines(509))
    End Sub

End Class
