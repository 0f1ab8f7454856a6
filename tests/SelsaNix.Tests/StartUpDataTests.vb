Imports System.IO.Compression

''' <summary>
''' The rules start-up rests on: reading FYMLocoCars6.ini and FYMOptions.zip.
''' </summary>
Public Class StartUpDataTests

    ''' <summary>
    ''' Writes the ini text to a temp file and keeps only the car types; the loco, colour and owner
    ''' collections are throwaways.
    ''' </summary>
    Private Shared Function ReadCarTypes(ByVal ini As String) As Dictionary(Of Integer, ElroBex.CarType)
        Dim file As String = Path.GetTempFileName()
        IO.File.WriteAllText(file, ini)
        Dim carTypes As New Dictionary(Of Integer, ElroBex.CarType)
        ElroBex.ConfigFileReaders.ReadLocoCars6(file, carTypes, New Dictionary(Of Integer, String), New Dictionary(Of Integer, ElroBex.LocoType),
                                                New List(Of ElroBex.LocoColorData), New ElroBex.CarOwnerLookup)
        Return carTypes
    End Function

    Private Shared Function CarType(ByVal id As Integer, ByVal parentID As Integer, ParamArray optionalLines As String()) As String
        ' One [CarTypes] entry: the eight lines every type here has, any extra lines, then a blank
        ' line ending the entry.
        Return String.Join(vbLf, {$"ID={id}", $"ParentID={parentID}", "Group=1", $"Name=Type {id}", "Length=50", "Color=255", "EmptyWeight=30", "LoadWeight=70"}.Concat(optionalLines)) & vbLf & vbLf
    End Function

    <Fact>
    Public Sub ReadLocoCars6SetsMasksParentsAndWaybillSizes()
        Dim carTypes = ReadCarTypes("[CarTypes]" & vbLf & CarType(5, 5, "Behaviours=FreeRoam", "WaybillSizeFractions=0,50,100") & CarType(51, 5, "Behaviours=Passenger"))
        Dim parent = carTypes(5)
        Dim child = carTypes(51)
        ' The child, type 51 with ParentID 5, takes the same bit mask as its parent.
        Assert.Equal(32L, parent.BitMask)
        Assert.Equal(32L, child.BitMask)
        Assert.False(parent.IsChildCarType)
        Assert.True(child.IsChildCarType)
        ' Color=255 is expected to read as Color.Red.
        Assert.Equal(Color.Red.ToArgb, parent.DefaultColor.ToArgb)
        ' A child always carries its parent's behaviours.
        Assert.Equal(ElroBex.CarBehaviours.FreeRoam, child.CarBehaviours)
        ' The fractions are cumulative: 0,50,100 give sizes 1, 2 and 3 weights 0, 50 - 0 = 50 and
        ' 100 - 50 = 50.
        Assert.Equal({1, 2, 3}, parent.WaybillSizeFractions.Select(Function(e) e.Item))
        Assert.Equal({0.0, 50.0, 50.0}, parent.WaybillSizeFractions.Select(Function(e) e.Weight))
        ' Size 1 has weight 0 and is never drawn.
        Assert.DoesNotContain(1, Enumerable.Range(0, 200).Select(Function(i) parent.GetRandomWaybillSize()))
    End Sub

    <Fact>
    Public Sub ReadLocoCars6RejectsBadFiles()
        ' A repeated ID is refused with a message naming the duplicate.
        Assert.Contains("defined twice", Assert.ThrowsAny(Of Exception)(Function() ReadCarTypes("[CarTypes]" & vbLf & CarType(5, 5) & CarType(5, 5))).Message)
        ' A child must come after its parent.
        Assert.ThrowsAny(Of KeyNotFoundException)(Function() ReadCarTypes("[CarTypes]" & vbLf & CarType(51, 5) & CarType(5, 5)))
        ' Fractions that fall, 50 then 0, are refused.
        Assert.ThrowsAny(Of Exception)(Function() ReadCarTypes("[CarTypes]" & vbLf & CarType(5, 5, "WaybillSizeFractions=50,0")))
    End Sub

    ''' <summary>
    ''' Loads a new Form1 with the given options file in place of the shipped one.
    ''' </summary>
    Private Shared Sub LoadWithOptions(ByVal options As String)
        ' The shipped options zip is kept in memory and deleted, so the zip written next is the
        ' only one Form1 can find.
        Dim main = Program.MainWindow
        Dim optionsFile As String = DataPaths.GetINIFilepath("FYMOptions.zip")
        Dim shipped As Byte() = File.ReadAllBytes(optionsFile)
        File.Delete(optionsFile)
        ' Closing the Using block disposes the writer before the archive, so the entry is flushed
        ' and the zip complete before Form1 reads it.
        Using zip = ZipFile.Open(optionsFile, ZipArchiveMode.Create), writer As New StreamWriter(zip.CreateEntry("FYMOptions.txt").Open())
            writer.Write(options)
        End Using
        Try
            UI.Run(Sub()
                       ' GameData.CarTypes is emptied first, so the new Form1 reads car types into
                       ' an empty table.
                       ElroBex.GameData.CarTypes.Clear()
                       ' The form is shown and disposed at once; the shared fields its load sets,
                       ' such as strusername, are what the tests read.
                       Using other As New SelsaNix.Form1
                           other.Show()
                       End Using
                   End Sub)
        Finally
            File.WriteAllBytes(optionsFile, shipped)
        End Try
    End Sub

    <Fact>
    Public Sub OptionsAreReadInBothLayouts()
        Try
            ' Tab-separated name and value lines, with Version first.
            LoadWithOptions("Version" & vbTab & "3.1" & vbCrLf & "PlayerChatColor" & vbTab & "255" & vbCrLf & "Username" & vbTab & "Alice" & vbCrLf)
            Assert.Equal("Alice", SelsaNix.Form1.strusername)
            Assert.Equal(255, SelsaNix.Form1.playerChatColor)
            ' The old layout has its values at fixed lines: the user name on line 2, the colour on line 12.
            LoadWithOptions(String.Join(vbCrLf, {"2.5", "Bob", "3", "4", "5", "6", "7", "8", "9", "10", "11", "65280"}))
            Assert.Equal("Bob", SelsaNix.Form1.strusername)
            Assert.Equal(65280, SelsaNix.Form1.playerChatColor)
        Finally
            ' A 3.0 file with user name Player is loaded last, as the start-up test expects that
            ' name.
            LoadWithOptions("Version" & vbTab & "3.0" & vbCrLf & "Username" & vbTab & "Player" & vbCrLf)
        End Try
    End Sub

    <Fact>
    Public Sub UnknownOptionsVersionIsAnError()
        ' The loading failure comes wrapped, with the ArgumentException and its message as the
        ' inner exception.
        Dim failure = Assert.ThrowsAny(Of Exception)(Sub() LoadWithOptions("Version" & vbTab & "2.0" & vbCrLf & "Username" & vbTab & "Carol" & vbCrLf))
        Assert.IsType(Of ArgumentException)(failure.InnerException)
        Assert.Contains("Unknown options file version descriptor", failure.InnerException.Message)
    End Sub

End Class
