Imports System.Net
Imports ElroBex

''' <summary>
''' The ElroBex library's own reading, transfer and routing-data rules, which the editor's screens
''' do not reach.
''' </summary>
Public Class LibraryTests

    <Fact>
    Public Sub TrackLinesSkipBlankLinesAndSquareTheirLength()
        ' The queue holds the header, the section marker, one section line and two blank lines,
        ' one of them only spaces; only key 1 may come out, so neither blank line makes a section.
        Dim sections = LoadTrackData.LoadTrack(New Queue(Of String)({"FYM Map Editor V1.0", "[Lines]", "L1=0:0:3:4:0:1:1:1:1:0:0:0~", "   ", ""}), False)
        Assert.Equal({1}, sections.Keys)
        ' Section 1 runs from (0,0) to (3,4), so its squared length is 3*3 + 4*4 = 25, with no
        ' square root taken.
        Assert.Equal(25.0F, sections(1).LengthSquared)
    End Sub

    <Fact>
    Public Sub YardCoordinatesReadTheSameInEveryCulture()
        Dim culture = Threading.Thread.CurrentThread.CurrentCulture
        ' de-DE writes decimals with a comma, so a parse that followed the current culture would
        ' misread "-80.5"; Finally puts the thread's culture back for other tests.
        Threading.Thread.CurrentThread.CurrentCulture = New Globalization.CultureInfo("de-DE")
        Try
            Dim map = FYMYardsLoader.LoadMapData(New Queue(Of String)({"ID=9876:Test Yard:x:5", "XY=-80.5:40.25:1", "UL=0:0", "PD=1/2/2026"}), 0)
            Assert.Equal({-80.5F, 40.25F}, {map.Longitude, map.Latitude})
        Finally
            Threading.Thread.CurrentThread.CurrentCulture = culture
        End Try
    End Sub

    <Fact>
    Public Sub HttpErrorStatusesFailDownloadsAndUploads()
        Dim port As Integer
        ' Binding to port 0 lets the system choose a free port, which is read and then released so
        ' HttpListener can take it.
        Dim probe As New Sockets.TcpListener(IPAddress.Loopback, 0)
        probe.Start()
        port = CType(probe.LocalEndpoint, IPEndPoint).Port
        probe.Stop()
        Using server As New HttpListener()
            server.Prefixes.Add($"http://127.0.0.1:{port}/")
            server.Start()
            Dim serving = Threading.Tasks.Task.Run(Sub()
                                                       ' Every request gets status 404 with a short body,
                                                       ' for as long as the listener is listening; the task
                                                       ' is never awaited.
                                                       Do While server.IsListening
                                                           Dim request = server.GetContext()
                                                           request.Response.StatusCode = 404
                                                           Dim page = Text.Encoding.UTF8.GetBytes("Not Found")
                                                           request.Response.OutputStream.Write(page, 0, page.Length)
                                                           request.Response.Close()
                                                       Loop
                                                   End Sub)
            Dim local = Path.GetTempFileName()
            File.WriteAllText(local, "local copy")
            Dim client As New FYMHttpClient()
            Dim uri As New Uri($"http://127.0.0.1:{port}/file")
            Dim params = {New KeyValuePair(Of String, String)("user", "Player")}
            ' A 404 must raise HttpRequestException from the download, and the next line checks
            ' that the existing local file was not overwritten with the error page.
            Assert.Throws(Of Http.HttpRequestException)(Sub() client.GetDownloadFile(uri, local))
            Assert.Equal("local copy", File.ReadAllText(local))
            ' Upload and plain Post must throw the same way on the 404 status.
            Assert.Throws(Of Http.HttpRequestException)(Sub() client.PostUploadFile(uri, local, params))
            Assert.Throws(Of Http.HttpRequestException)(Sub() client.Post(uri, params))
            File.Delete(local)
        End Using
    End Sub

    <Fact>
    Public Sub BlockDataReachesTheFirstVehicleAloneAndSkipsPadding()
        Dim map As New MapData With {.ID = MapID.FromInt(9877)}
        ' Registering the map in the shared GameData.Maps lets the parser resolve id 9877 to this
        ' object; Finally removes it so no later test sees it.
        GameData.Maps(9877) = map
        Try
            Dim first As New Car(), second As New Car()
            Dim trn As New Train(New List(Of Vehicle) From {first, second})
            ' One leading group naming map 9877 and East is followed by nine repeats of
            ' ":0:0:0::"; only the first vehicle may get block data, and the repeats must give the
            ' second none.
            BlockDataParser.ParseTrainBlocks(trn, "1:0:0:9877:East:" & String.Concat(Enumerable.Repeat(":0:0:0::", 9)))
            Assert.Same(map, first.BlockData.Destination)
            Assert.Null(second.BlockData)
        Finally
            GameData.Maps.Remove(9877)
        End Try
    End Sub

    <Fact>
    Public Sub EqualDestinationsAreFoundAmongAlternativesAndDestinationTypesAreReadAfresh()
        Dim map As New MapData With {.ID = MapID.FromInt(9878)}
        Dim dest As New SpecificSidingDestination With {.Map = map, .SidingNumber = 1}
        dest.AddAlternativeDestination(New SpecificSidingDestination With {.Map = map, .SidingNumber = 2})
        ' Matching goes by value: a new object with the same map and siding 2 counts as an
        ' alternative, while siding 3, never added, does not.
        Assert.True(dest.IsAlternativeDestination(New SpecificSidingDestination With {.Map = map, .SidingNumber = 2}))
        Assert.False(dest.IsAlternativeDestination(New SpecificSidingDestination With {.Map = map, .SidingNumber = 3}))
        ' One converter reads a listed type, then refuses a type that is not listed.
        Dim converter As New JSONCarDestinationConverter()
        ' The converter picks the concrete class from the Type property.
        Assert.IsType(Of HomeShopForRepairDestination)(Newtonsoft.Json.JsonConvert.DeserializeObject(Of CarDestination)("{""Type"":""HomeShopForRepairDestination""}", converter))
        Assert.Throws(Of NotImplementedException)(Function() Newtonsoft.Json.JsonConvert.DeserializeObject(Of CarDestination)("{""Type"":""NoSuchDestination""}", converter))
    End Sub

    <Fact>
    Public Sub SavedVehicleStateRepairsAndHistoryReadBack()
        Dim map As New MapData With {.ID = MapID.FromInt(9879)}
        GameData.Maps(9879) = map
        Try
            ' Loaded (bit 1), not home for repair (bit 2), damaged (bit 4 clear).
            Dim caboose As New Caboose()
            ' Parsing 3 and reading it back must give 3, so no state bit is lost or added on the
            ' way.
            caboose.ParseStateInteger(3)
            Assert.Equal(3, caboose.GetStateInteger())
            ' A pending repair with 120 s to go runs on the game clock and saves what is left.
            Dim timer As New GameTimer()
            ' The entry names the map registered above with 120 s to go; after the timer ticks 20,
            ' the export must show 120 - 20 = 100.
            TimedActivityHelper.ImportFromString("1,9879,120", caboose, timer)
            timer.Tick(20)
            Assert.Equal("1,9879,100", TimedActivityHelper.ExportToString(caboose.OngoingTimedActivities))
            ' A history line whose map id is not a number is dropped.
            Assert.Null(VehicleHistoryEntry.FromString("yard#1#03/05/2026#Repaired#Player"))
        Finally
            GameData.Maps.Remove(9879)
        End Try
    End Sub

    <Fact>
    Public Sub EncryptedDestinationListsSkipBlankLines()
        Dim list = Path.GetTempFileName()
        Dim cipher As Byte()
        Using sha = System.Security.Cryptography.SHA256.Create(), aes = System.Security.Cryptography.Aes.Create()
            ' Key and IV come from one SHA-256 hash of "501key", the list entry's id followed by
            ' the passphrase given to the manager below: the first 16 bytes are the AES-128 key
            ' and the last 16 the IV.
            Dim hash = sha.ComputeHash(Text.Encoding.UTF8.GetBytes("501key"))
            aes.Key = hash.Take(16).ToArray()
            aes.IV = hash.Skip(16).ToArray()
            Dim plain = Text.Encoding.UTF8.GetBytes("502,503")
            cipher = aes.CreateEncryptor().TransformFinalBlock(plain, 0, plain.Length)
        End Using
        ' The blank line after the section header must be skipped; the entry's value is the
        ' ciphertext in Base64.
        File.WriteAllLines(list, {"[Destinations]", "", "501=" & Convert.ToBase64String(cipher), "[End]"})
        Try
            ' Decrypting entry 501 must give "502,503", read back as two integers.
            Assert.Equal({502, 503}, New IMAutorackCarDestinationManager({list}, "key").GetAllowedDestinations(501))
        Finally
            File.Delete(list)
        End Try
    End Sub

End Class
