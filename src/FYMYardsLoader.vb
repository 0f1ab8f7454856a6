Imports FYMFileZip.FYMZip

Public Class FYMYardsLoader

    ''' <summary>
    ''' Load a lines of a file into a queue
    ''' </summary>
    Private Shared Function GetFileLines(filepath As String) As Queue(Of String)
        ' The message only informs the user; the unzip is still attempted on the next line.
        If Not IO.File.Exists(filepath) Then MessageBox.Show("Error 9002: Cannot find file FYMYards.zip ... FYM terminating." & Environment.NewLine & "Check installation of FYM, Or contact System Development Team.", "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)

        Dim rawText As String = ""
        UnZipFiletoString(filepath, rawText)

        ' StringSplitOptions.None keeps blank lines, and a trailing newline leaves an empty last
        ' entry. The exit parser skips these blank entries.
        Dim fileLines As New Queue(Of String)(rawText.Split(New String() {Environment.NewLine}, StringSplitOptions.None))
        Return fileLines
    End Function

    ''' <summary>
    ''' Load the map data from the given FYMYards.zip file
    ''' </summary>
    Public Shared Sub LoadFYMYards(filepath As String)
        'Read the lines into a queue
        Dim fileLines As Queue(Of String) = GetFileLines(filepath)

        'Clear the previous mapIndex -> MapID dataset
        GameData.MapIndexToID.Clear()

        'Strip the comments and header info
        fileLines.Dequeue()  'This is the header that contains version info
        ' The yard count line is optional; when present it comes straight after the version
        ' header.
        If fileLines.Peek.StartsWith("YardCount") Then fileLines.Dequeue()  ' This is the yard count line
        ' Drops everything before the first section marker. Count is checked right after each
        ' Dequeue because Peek on an empty queue throws.
        Do While Not fileLines.Peek.StartsWith("[Yard")
            fileLines.Dequeue()
            If fileLines.Count = 0 Then
                Exit Do
            End If
        Loop

        ' The index is the yard's 0-based position in the file and goes up by one for every
        ' section, whatever its ID.
        Dim mapIndex As Integer = 0
        Do While fileLines.Count > 0
            'Remove the header line containing [YardX]
            fileLines.Dequeue()

            'Get all of the lines until the next [Yard] marker
            Dim mapLines As New Queue(Of String)
            ' A yard's lines run up to the next line starting with "[Yard", or to the end of the
            ' file.
            Do While fileLines.Count > 0 AndAlso Not fileLines.Peek.StartsWith("[Yard")
                mapLines.Enqueue(fileLines.Dequeue())
            Loop

            'Load the map data
            Dim map As MapData = LoadMapData(mapLines, mapIndex)

            'Put the map data into the saved map dictionary
            GameData.Maps(map.ID) = map
            ' The Maps dictionary must not already hold these IDs. ParseMapIDDataLine throws on
            ' any ID already stored, including one stored by an earlier load.
            GameData.MapIndexToID(map.MapIndex) = map.ID
            mapIndex += 1
        Loop

        'Link the parent/child map pairs
        LinkChildMaps()

        'Because yard ID 0 representst no yard and some legacy code references yard 0, just add yard 0 to the dictionary
        'and point it at a default yard.
        GameData.Maps(0) = GameData.UnassignedMap
    End Sub

    ''' <summary>
    ''' The line is a 3-character key, then colon fields: ID, name, an unread third field, state and
    ''' an optional parent. The parent is read only when there are exactly five fields.
    ''' </summary>
    Private Shared Sub ParseMapIDDataLine(map As MapData, mapIDDataLine As String)
        Dim parts() As String = SplitString.SplitColon(mapIDDataLine.Trim.Remove(0, 3))

        'ID
        map.ID = MapID.FromInt(parts(0))

        'Name
        map.Name = parts(1)

        ' This runs before the map is stored, so a second section with the same ID in one file
        ' fails here.
        If GameData.Maps.ContainsKey(map.ID) Then
            Throw New Exception(String.Format("Map ID {0} appears twice: {1} and {2}", map.ID, GameData.Maps(map.ID), map))
        End If

        'State
        Try
            map.StateID = CInt(parts(3))
        Catch ex As Exception
            Throw New Exception("Unable to parse state for map " & map.ID & ": '" & parts(3) & "'", ex)
        End Try

        'Parent (if specified)
        If parts.Length = 5 Then
            Try
                map.ParentID = MapID.FromInt(parts(4))
            Catch ex As Exception
                Throw New Exception("Unable to parse parent map for map " & map.ID & ": '" & parts(4) & "'", ex)
            End Try
        End If

        'Overwrite the map state if the map is an unassigned map
        If map.ID.IsUnassignedMapID Then map.StateID = 59
    End Sub

    ''' <summary>
    ''' Fields are longitude first, then latitude, then classification, then any number of flag
    ''' words. Numbers are read with the invariant culture, so the decimal separator is always '.'.
    ''' </summary>
    Private Shared Sub ParseXYDataLine(map As MapData, XYDataLine As String)
        Dim parts() As String = SplitString.SplitColon(XYDataLine.Trim.Remove(0, 3))

        'Coordinates
        Try
            map.Longitude = Single.Parse(parts(0), Globalization.CultureInfo.InvariantCulture)
            map.Latitude = Single.Parse(parts(1), Globalization.CultureInfo.InvariantCulture)
        Catch ex As Exception
            Throw New Exception("Unable to parse lat/lon for map " & map.ID & ": '" & String.Join(":", parts) & "'", ex)
        End Try

        'Classification
        Try
            map.MapClassification = CType(parts(2), MapClassification)
        Catch ex As Exception
            Throw New Exception("Unable to parse map classificiation for map " & map.ID & ": '" & parts(2) & "'", ex)
        End Try

        'Look for flags for the XY line.
        If parts.Count > 3 Then
            ' Unknown flag words are ignored rather than rejected.
            For i As Integer = 3 To (parts.Count - 1)
                Select Case parts(i)
                    Case "DisableRepairGeneration"
                        map.DisableRepairGeneration = True
                    Case Else
                        'Do nothing; ignore this flag
                End Select
            Next
        End If

    End Sub

    ''' <summary>
    ''' The two masks are required. The IM fields are optional, but when field 2 is present field 3
    ''' must be too, or the lookup fails and the error below is thrown.
    ''' </summary>
    Private Shared Sub ParseULDataLine(map As MapData, ulDataLine As String)
        Dim parts() As String = SplitString.SplitColon(ulDataLine.Trim.Remove(0, 3))

        'Cars unloaded from here go to...
        Try
            map.UnloadMask = CLng(parts(0))

            'Cars loaded here go to...
            map.LoadMask = CLng(parts(1))
        Catch ex As Exception
            Throw New Exception("Unable to parse load/unload data for map " & map.ID & ": '" & String.Join(":", parts) & "'", ex)
        End Try

        If parts.Length > 2 Then
            'Which railroad(s) owns the cars coming here
            Try
                ' An unrecognised railroad falls back to None instead of failing. Enum.TryParse
                ' accepts either a member name or a number.
                If Not [Enum].TryParse(parts(2), map.PrimaryIMRRID) Then map.PrimaryIMRRID = IMRailroads.None

                'And how this map should match
                map.IMLoadData = CInt(parts(3))

            Catch ex As Exception
                Throw New Exception("Unable to parse IM association data for map " & map.ID & ": '" & String.Join(":", parts) & "'", ex)
            End Try

            If parts.Length > 4 Then
                Try
                    map.IMMatchData = CInt(parts(4))
                Catch ex As Exception
                    Throw New Exception("Unable to parse IM match data for map " & map.ID & ": '" & String.Join(":", parts) & "'", ex)
                End Try
            End If
        End If
    End Sub

    Private Shared Sub ParseSidingDataLines(map As MapData, lines As Queue(Of String))
        ' Siding lines must follow the UL line one after another. Peek throws if the yard ends
        ' here, so a line must always follow the sidings.
        Do While lines.Peek.StartsWith("Siding=")
            ParseSidingDataLine(map, lines.Dequeue)
        Loop
    End Sub

    Private Shared Sub ParseSidingDataLine(map As MapData, sidingDataLine As String)
        ' The catch always rethrows, so siding is set whenever Add is reached.
        Dim siding As SidingData
        Try
            siding = SidingDataFactory.FromFYMYardsString(sidingDataLine)
        Catch ex As Exception
            Throw New Exception("Unable to parse siding data for map " & map.ID & ": '" & sidingDataLine & "'", ex)
        End Try

        map.SidingData.Add(siding)
    End Sub

    Private Shared Sub ParsePDDataLine(map As MapData, pdDataLine As String)
        Try
            map.LastUpdatedDayID = ConvertDate.ConvertDateToInteger(pdDataLine.Trim.Remove(0, 3))
        Catch ex As Exception
            Throw New Exception("Unable to parse map update date for map " & map.ID, ex)
        End Try
    End Sub

    ''' <summary>
    ''' Consumes every remaining line of the yard section.
    ''' </summary>
    Private Shared Sub ParseExitDataLines(map As MapData, lines As Queue(Of String))
        'The currently-active exit ID
        Dim currentExitID As Integer = -1

        ' currentExitID stays -1 until the first exit selector. A connection listed before any
        ' selector is added under exit -1.
        Do While lines.Count > 0
            'Exit definitions follow the yard data, e.g.
            '      2
            '      1001:2:R
            'A number below 1000 selects the current exit; a line starting with a map ID adds a connection
            'from the current exit to that map's exit, with optional flags F (ferry), R (reversal) and V (vID).
            Dim exitDefinition As String = lines.Dequeue

            If exitDefinition.StartsWith("EC=") Then
                'EC= lines are skipped
            ElseIf String.IsNullOrWhiteSpace(exitDefinition) Then
                'Skip empty lines--useful for artifacts that result when splitting on newlines or for the end of the YardX exits definitions...
            Else
                'Split the exit data into its parts
                Dim dataParts() As String = exitDefinition.Split(New Char() {":"c})

                Dim toOrFromExit As Integer
                Try
                    toOrFromExit = CInt(dataParts(0))
                Catch ex As Exception
                    Throw New Exception("Unable to parse exit data for map " & map.ID & ": got '" & exitDefinition & "'", ex)
                End Try

                'Check if we have a to or from Definition
                If toOrFromExit < 1000 Then
                    ' A selector may carry one extra field, for example "2:x"; three or more
                    ' fields throw.
                    If dataParts.Length > 2 Then
                        Throw New Exception("Got more than two entries exit definition for map " & map.ID & " when defining exit " & toOrFromExit)
                    End If

                    currentExitID = toOrFromExit
                Else
                    'Must be a connection
                    If dataParts.Length < 2 Or dataParts.Length > 3 Then
                        Throw New Exception("Expected 2 entries for exit definition for map " & map.ID & " when adding connection for exit " & currentExitID)
                    End If

                    ' Values of 1000 or more are map IDs. For example, "1001:2:R" adds a
                    ' connection from the current exit to exit 2 of map 1001, with a reversal.
                    Dim toMapID As MapID = MapID.FromInt(toOrFromExit)
                    Dim toExitID As Integer

                    Try
                        toExitID = CInt(dataParts(1))
                    Catch ex As Exception
                        Throw New Exception("Unable to parse exit data for map " & map.ID & ": got '" & exitDefinition & "'", ex)
                    End Try

                    Dim isFerryCrossing, reversalInvolved, vidExit As Boolean
                    isFerryCrossing = False
                    reversalInvolved = False
                    vidExit = False

                    'Check if we have extra data, Ferry is flaged by 'F',
                    'Reversals are flaged by an 'R' and vID exits by a 'V'
                    If dataParts.Length = 3 Then
                        'Additional data available ... set our flags as necessary
                        Dim exitTypes As String = dataParts(2)
                        ' The match is case-sensitive and order-free; "RF" and "FR" both set ferry
                        ' and reversal, and any other letters are ignored.
                        isFerryCrossing = exitTypes.Contains("F")
                        reversalInvolved = exitTypes.Contains("R")
                        vidExit = exitTypes.Contains("V")
                    End If
                    map.AddConnection(currentExitID, toMapID, toExitID, isFerryCrossing, reversalInvolved, vidExit)

                End If
            End If

        Loop
    End Sub

    ''' <summary>
    ''' Line order is fixed: ID, XY, UL, zero or more sidings, PD, then exits. Dequeue throws if a
    ''' section ends early.
    ''' </summary>
    Public Shared Function LoadMapData(lines As Queue(Of String), mapIndex As Integer) As MapData
        Dim map As New MapData
        map.MapIndex = mapIndex

        ParseMapIDDataLine(map, lines.Dequeue)
        ParseXYDataLine(map, lines.Dequeue)
        ParseULDataLine(map, lines.Dequeue)
        ParseSidingDataLines(map, lines)
        ParsePDDataLine(map, lines.Dequeue)
        ParseExitDataLines(map, lines)

        ' An assigned yard with no connections and both masks zero is marked unused.
        If map.Connections.Count = 0 And map.UnloadMask = 0 And map.LoadMask = 0 And map.ID.IsAssigned Then map.IsUnused = True

        Return map
    End Function

    ''' <summary>
    ''' Runs only after every yard is stored, so ParentMap can find its parent. Every assigned map
    ''' that is not a Parent is added to its ParentMap's children.
    ''' </summary>
    Private Shared Sub LinkChildMaps()
        For Each map As MapData In GameData.AssignedMaps
            If map.IsParentOrChild = ParentChildState.Parent Then
                Continue For
            End If

            map.ParentMap.AddChildID(map.ID)
        Next
    End Sub
End Class
