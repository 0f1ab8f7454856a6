''' <summary>
''' Reads and checks saved train files, turning each into a Train with its vehicles, and can
''' optionally place those vehicles on a loaded map. LoadTrain verifies the trailing checksum first,
''' then puts every line in a queue and consumes it strictly in file order: header fields, then one
''' block per car ending in a blank line. Other file readers here also depend on GetFileVersion.
''' SplitAtEquals is the shared way to take a value from a Key=Value line. ReverseCarOrder rebuilds
''' that queue with the car blocks in reverse order, and CheckNameBox strips a name down to letters,
''' digits, spaces and hyphens.
''' </summary>
Public Module LoadTrainFile

    ''' <summary>
    ''' When the written checksum equals this value, verification is skipped entirely.
    ''' </summary>
    Private Const OVERRIDE_CHECKSUM As Long = 811926461

    Public Enum ChecksumState
        OK

        Mismatch
    End Enum

    ''' <summary>
    ''' Files written with the "[TrainNumber=...]" header count as 1.0.0. Otherwise the first
    ''' space-separated token, with "V" removed, is parsed as the version: "V6.3 Beta" gives 6.3,
    ''' and isBeta is true.
    ''' </summary>
    Public Function GetFileVersion(firstLine As String) As TrainFileVersion
        If firstLine.StartsWith("[TrainNumber") Then
            Return New TrainFileVersion With {.version = Version.Parse("1.0.0"), .isBeta = False}
        Else
            Return New TrainFileVersion With {.version = Version.Parse(firstLine.Split(" "c)(0).Replace("V", "")), .isBeta = firstLine.Contains("Beta")}
        End If
    End Function

    ''' <summary>
    ''' Reads only the first line, then compares it the same way as the overload below.
    ''' </summary>
    Public Function IsFileVersionNewer(filepath As String, currentVersion As Version) As Boolean
        Dim firstLine As String
        Using fs = IO.File.OpenRead(filepath)
            Using sr = New IO.StreamReader(fs)
                firstLine = sr.ReadLine()
            End Using
        End Using
        Dim tv = GetFileVersion(firstLine)
        Return IsFileVersionNewer(tv, currentVersion)
    End Function

    ''' <summary>
    ''' A beta file never counts as newer. File 6.3 Beta against current 6.2 gives False.
    ''' </summary>
    Public Function IsFileVersionNewer(fileVersion As TrainFileVersion, currentVersion As Version) As Boolean
        If (fileVersion.version > currentVersion And Not fileVersion.isBeta) Then
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Returns None only on a checksum mismatch. Malformed lines throw instead, because every field
    ''' is read by position from the queue.
    ''' </summary>
    Public Function LoadTrain(filepath As String, loadIntoMap As Boolean, timer As GameTimer, Optional ByRef isTrainOnInvalidTrack As Boolean = False, Optional ByVal trackSections As Dictionary(Of Integer, TrackSection) = Nothing, Optional ByVal mapExits As Dictionary(Of Integer, MapExit) = Nothing) As OptionalResult(Of Train)
        Dim filename = IO.Path.GetFileName(filepath)
        Dim saveAsTR1 As Boolean = filepath.EndsWith(".tr1")

        Dim exitNumber As Integer
        Dim isTrainReversed As Boolean = False
        Dim trn = New Train
        Dim x1, y1, x2, y2, dirX, dirY As Single
        Dim t(10) As String

        Dim bogieName = filepath.IndexOf("Bogie")

        Dim filelines = New List(Of String)(IO.File.ReadAllLines(filepath))
        ' The checksum is checked against the raw lines before any parsing, so a tampered file is
        ' rejected without building vehicles.
        If CheckChecksum(filelines, TrainFilename.FromFilepath(filename), GetFileVersion(filelines(0))) = ChecksumState.Mismatch Then
            Return OptionalResult(Of Train).None("Train file does not match checksum - file is likely corrupted.")
        End If
        Dim trainFileFields = New Queue(Of String)(filelines)

        ' The train number is the four characters after the first character of the file name.
        Dim trainNumber As Integer = filename.Substring(1, 4)

        ' Consumes the version header line; GetFileVersion has already read it.
        Dim line = trainFileFields.Dequeue() '[TrainNumber=XXXX] or [V6.3]

        ' Remove(0, 10) strips "TrainName=". The next line strips "TrainDesc=", matching the keys
        ' V1TrainFileFormatter writes.
        trn.Name = trainFileFields.Dequeue().Remove(0, 10)
        Dim trainDescription = trainFileFields.Dequeue().Remove(0, 10)
        Dim foundTrainCreator = False
        Dim carFields As String()
        ' Lines until TrainCreator are joined onto the description. If no such line exists,
        ' Dequeue throws once the queue is empty.
        While Not foundTrainCreator
            line = trainFileFields.Dequeue()
            If line.StartsWith("TrainCreator") Then
                foundTrainCreator = True
                If line.Contains(":") Then
                    carFields = SplitString.SplitColon(line)
                    trn.Creator = carFields(0).Remove(0, 13)
                Else
                    trn.Creator = line.Remove(0, 13)
                End If
            Else
                'Possibly a multiline description. Include it in the description.
                trainDescription &= line
            End If
        End While
        ' Block data is split out of the description here, but BlockDataParser applies it only
        ' after all vehicles have been added.
        Dim trainBlockString = trn.ParseDescriptionAndBlockData(trainDescription)
        line = SplitAtEquals(trainFileFields.Dequeue())

        If line.Contains(":") Then

            carFields = SplitString.SplitColon(line)
            exitNumber = carFields(0)
            trn.TSARID = carFields(1)

        Else
            exitNumber = line
            trn.TSARID = "DataString"
        End If

        ' A negative exit number marks a reversed train. For example, -4 means exit 4, reversed.
        If exitNumber < 0 Then
            exitNumber = -exitNumber
            isTrainReversed = True
        End If

        line = SplitAtEquals(trainFileFields.Dequeue())

        ' The formatter writes Speed:0:date:assigner. With four fields, the assignment date and
        ' assigner are read as well.
        If line.IndexOf(":") = -1 Then 'tr1 file or tr2 with no assignment date
            trn.Speed = CInt(line)
            trn.TargetSpeed = trn.Speed
        Else
            carFields = SplitString.SplitColon(line)
            trn.Speed = CInt(carFields(0))
            trn.TargetSpeed = CInt(carFields(1))
            If (carFields.Length = 4) Then
                trn.TSARAssignmentDateString = carFields(2)
                trn.TSARAssigner = carFields(3)
            End If
        End If

        ' For anything but .tr1, the target speed read above is replaced by the current speed.
        If Not saveAsTR1 Then trn.TargetSpeed = trn.Speed

        If trn.Speed > 15 Then trn.SpeedModifier = TrainSpeedModifier.MaxSpeed

        ' These two lines are read only to keep the queue aligned. Both values are overwritten
        ' just below: a target speed of 20 gives a throttle of 4 and a brake of 0.
        trn.ThrottleSetting = trainFileFields.Dequeue().Remove(0, 16)
        trn.BrakeSetting = trainFileFields.Dequeue().Remove(0, 13)
        trn.ThrottleSetting = trn.TargetSpeed / 5
        trn.BrakeSetting = 0 'Set to 0 for default

        ' This is the blank line that closes the header.
        trainFileFields.Dequeue() 'Empty line
        ' Reversal happens only when placing on a map. The queue now begins at the first car
        ' block.
        If loadIntoMap AndAlso isTrainReversed Then
            trainFileFields = ReverseCarOrder(trainFileFields)
        End If

        Dim i As Integer = 1
        Dim rnd = New Random()
        Dim vPrev As Vehicle = Nothing
        isTrainOnInvalidTrack = False

        Do While trainFileFields.Count > 0
            Dim skipAddingVehicleToTrain = False
            line = trainFileFields.Dequeue()

            ' Any line that is not a car header ends the train, such as the trailing blank lines
            ' the formatter writes.
            If Not line.StartsWith("[CarID=") Then
                Exit Do
            End If

            trainFileFields.Dequeue() 'CarID=X

            Dim carName = SplitAtEquals(trainFileFields.Dequeue())

            Dim typeGroupLine = SplitAtEquals(trainFileFields.Dequeue())

            ' Indexing a String gives its first character, so the vehicle type is the first
            ' character of the type-group value.
            Dim carType As String = typeGroupLine(0)

            Dim v = VehicleUtilities.CreateVehicle(carType)
            v.ID = Vehicle.nextVehicleID
            v.Name = carName
            v.ParseTypeIDLine(trainFileFields.Dequeue())
            If TypeOf v Is Locomotive Then
                CType(v, Locomotive).ParseTypeGroupLine(SplitString.SplitColon(typeGroupLine))
            End If
            ' The DestinationID fields are kept for ParseDestinationIDLine and the timed-activity
            ' import below. That import reads index 13, so at least 14 fields are needed.
            Dim colonFields = SplitString.SplitColon(SplitAtEquals(trainFileFields.Dequeue()))

            v.OriginatingUser = SplitAtEquals(trainFileFields.Dequeue())
            line = trainFileFields.Dequeue()
            If line.StartsWith("RouteSummary") Then
                carFields = SplitString.SplitColon(SplitAtEquals(line))
                If carFields.Length > 1 Then
                    'Important - headers no longer line up directly with fields since we assign the 30 values
                    '            to a [3,10] multi-dimensional array instead of a 1-dimensional array
                    Dim j As Integer = 0
                    Dim k As Integer = 0
                    ' The 30 values fill a 3x10 array one column at a time. When k = 3, fields 3,
                    ' 4 and 5 go to column 1. This is the same order the formatter writes.
                    While k <= 27   '(30 - 1) - 2
                        v.RouteMiles(0, j) = CInt(carFields(k))
                        v.RouteMiles(1, j) = CInt(carFields(k + 1))
                        v.RouteMiles(2, j) = CInt(carFields(k + 2))
                        j += 1
                        k += 3
                    End While
                End If
            End If

            v.ParseStateInteger(CInt(SplitAtEquals(trainFileFields.Dequeue())))

            ' The previous vehicle is passed in, and the result decides which end of the car gets
            ' which axle when it is placed on the map.
            Dim notDestinationLast = v.ParseDestinationIDLine(colonFields, vPrev, Not saveAsTR1)
            TimedActivityHelper.ImportFromString(colonFields(13), v, timer)

            'Extract history information
            v.History.Clear()
            Dim prevHistoryEntry As VehicleHistoryEntry = Nothing
            ' Two history layouts are accepted: a StartHistory…EndHistory block, or consecutive
            ' History= lines. Entries that parse to Nothing are already dequeued, so skipping them
            ' cannot loop forever.
            If trainFileFields.Peek().StartsWith("StartHistory") Then
                trainFileFields.Dequeue()
                While (Not trainFileFields.Peek().StartsWith("EndHistory"))
                    Dim nextHistoryEntry = VehicleHistoryEntry.FromString(trainFileFields.Dequeue(), prevHistoryEntry)
                    If nextHistoryEntry Is Nothing Then
                        Continue While
                    End If
                    v.History.Add(nextHistoryEntry)
                    prevHistoryEntry = nextHistoryEntry
                End While
                trainFileFields.Dequeue()
            ElseIf trainFileFields.Peek().StartsWith("History") Then
                'Old format
                While trainFileFields.Peek().StartsWith("History")
                    Dim nextHistoryEntry = VehicleHistoryEntry.FromString(trainFileFields.Dequeue(), prevHistoryEntry)
                    If nextHistoryEntry Is Nothing Then
                        Continue While
                    End If
                    v.History.Add(nextHistoryEntry)
                    prevHistoryEntry = nextHistoryEntry
                End While
            End If

            ' On a map load this is the blank line that ends the car. For .tr1 it is normally the
            ' CoupledCarAt1 line, handled below.
            line = trainFileFields.Dequeue()

            If loadIntoMap AndAlso Not saveAsTR1 Then
                'load data from background map
                Dim exit_ = mapExits(exitNumber)

                Dim exitID = exit_.TrackSectionID
                v.TS1 = trackSections(exit_.TrackSectionID)
                v.TS2 = trackSections(exit_.TrackSectionID)

                ' The first car starts at the exit section's end. The direction is the unit vector
                ' from the far end to the near end. For a section from (0,0) to (100,0) with
                ' length 100 and end C connected, dirX is -1.
                If (i = 1) Then
                    Dim farX, farY As Single
                    If trackSections(exit_.TrackSectionID).IsConnectedEndC() Then
                        v.IsAxle1DirForward = True
                        v.IsAxle2DirForward = True
                        x1 = trackSections(exitID).X1
                        y1 = trackSections(exitID).Y1
                        farX = trackSections(exitID).X2
                        farY = trackSections(exitID).Y2
                    Else
                        v.IsAxle1DirForward = False
                        v.IsAxle2DirForward = False
                        x1 = trackSections(exitID).X2
                        y1 = trackSections(exitID).Y2
                        farX = trackSections(exitID).X1
                        farY = trackSections(exitID).Y1
                    End If
                    Dim deltaX = x1 - farX
                    Dim deltaY = y1 - farY
                    dirX = deltaX / v.TS1.Length
                    dirY = deltaY / v.TS1.Length
                ElseIf i > 1 Then
                    If Not IsNothing(vPrev) Then
                        'Continuing already placed train
                        x1 = x2
                        y1 = y2
                        v.IsAxle1DirForward = vPrev.IsAxle1DirForward
                        v.IsAxle2DirForward = vPrev.IsAxle2DirForward
                    End If
                End If

                ' Car length is scaled by FEET_TO_METERS along the fixed direction to find the
                ' car's other end.
                Dim x10 As Single = x1 + dirX * v.Length * FEET_TO_METERS
                Dim y10 As Single = y1 + dirY * v.Length * FEET_TO_METERS
                x2 = x10
                y2 = y10

                If Not notDestinationLast Then
                    v.X1 = x1
                    v.Y1 = y1
                    v.X2 = x10
                    v.Y2 = y10
                Else
                    v.X1 = x10
                    v.Y1 = y10
                    v.X2 = x1
                    v.Y2 = y1
                End If
            ElseIf saveAsTR1 Then
                'legacy file
                If String.IsNullOrWhiteSpace(line) Then line = trainFileFields.Dequeue()

                If line.StartsWith("CoupledCarAt") Then
                    'coupledcarat is really not at all meaningful unless you're loading into a map.
                    line = trainFileFields.Dequeue()
                End If

                ' Remove(0, 10) strips "LineAxle1=". Coordinates and F1/F2 flags strip their
                ' three-character keys.
                Dim lineAxle1 As Integer = line.Remove(0, 10)

                v.X1 = trainFileFields.Dequeue().Remove(0, 3)
                v.Y1 = trainFileFields.Dequeue().Remove(0, 3)
                v.IsAxle1DirForward = CInt(trainFileFields.Dequeue().Remove(0, 3)) = 1

                If trainFileFields.Peek().StartsWith("CoupledCarAt") Then
                    trainFileFields.Dequeue()
                End If
                Dim lineAxle2 As Integer = trainFileFields.Dequeue().Remove(0, 10)

                v.X2 = trainFileFields.Dequeue().Remove(0, 3)
                v.Y2 = trainFileFields.Dequeue().Remove(0, 3)
                v.IsAxle2DirForward = CInt(trainFileFields.Dequeue().Remove(0, 3)) = 1

                trainFileFields.Dequeue() 'Empty line

                'We load tr1 files into the game as well. However, we may or may not have a valid map.
                If loadIntoMap Then
                    'Did the user just load a random tr1 file into a map? Then this track section MUST exist already.
                    If Not trackSections.ContainsKey(lineAxle1) OrElse Not trackSections.ContainsKey(lineAxle2) Then
                        'Invalid TR1 file - missing tracks
                        skipAddingVehicleToTrain = True
                        isTrainOnInvalidTrack = True
                    Else
                        v.TS1 = trackSections(lineAxle1)
                        v.TS2 = trackSections(lineAxle2)
                    End If
                Else
                    'Not loading into a map: we're just verifying that the file is valid.
                    'Set our track sections to new TrackSection objects with the proper integer value.
                    v.TS1 = New TrackSection(lineAxle1)
                    v.TS2 = New TrackSection(lineAxle2)
                End If
            End If
            If skipAddingVehicleToTrain Then Continue Do
            If loadIntoMap Then
                v.UpdateGraphicsData()
            End If


            i = i + 1

            trn.AddVehicleRear(v, notDestinationLast, True)

            'We're doing this as the LAST thing. The Vehicles get a copy of the vehicle before themselves.
            vPrev = v
        Loop

        BlockDataParser.ParseTrainBlocks(trn, trainBlockString)
        trn.HandleUnknownPoolAssignments()

        Return OptionalResult(Of Train).Some(trn)
    End Function

    Public Structure TrainFileVersion
        Public version As Version
        Public isBeta As Boolean
    End Structure

    ''' <summary>
    ''' Returns the second element of SplitString.SplitEquals with a limit of 2. This loader uses it
    ''' for every Key=Value field.
    ''' </summary>
    Public Function SplitAtEquals(line As String) As String
        Return SplitString.SplitEquals(line, 2)(1)
    End Function

    ''' <summary>
    ''' Each car block is copied from its "[CarID=" line up to the first empty line, and the blocks
    ''' are emitted last to first. A block with no empty line after it runs past the end of carData
    ''' and throws.
    ''' </summary>
    Public Function ReverseCarOrder(trainFileLines As Queue(Of String)) As Queue(Of String)
        Dim reversedLines = New List(Of String)(trainFileLines.Count)
        Dim carData = New List(Of String)(trainFileLines.Count)
        Dim newCarLines = New List(Of Integer)
        Dim j = 0
        While trainFileLines.Count > 0
            carData.Add(trainFileLines.Dequeue())
            If carData(j).StartsWith("[CarID=") Then
                newCarLines.Add(j)
            End If
            j = j + 1
        End While

        'Iterate backwards (e.g. 7 6 5 4 3 2 1 0)
        newCarLines.Reverse()

        'Save data from arrays
        For Each carLineIndex As Integer In newCarLines
            Dim i = carLineIndex
            While Not String.IsNullOrEmpty(carData(i))
                reversedLines.Add(carData(i))
                i += 1
            End While
            reversedLines.Add("")
        Next

        'Add two blank spaces to terminate the train. This seems to be required
        reversedLines.Add("")
        reversedLines.Add("")

        'Just like every other load method, return a queue whose first item is what we
        'want the dequeue to return.
        Return New Queue(Of String)(reversedLines)
    End Function

    ''' <summary>
    ''' Keeps only space, hyphen, digits and ASCII letters, then trims spaces. For example, "Coal
    ''' #7! " becomes "Coal 7". The caller's variable is replaced through ByRef.
    ''' </summary>
    Public Sub CheckNameBox(ByRef strtrname As String)
        Dim numstr As Integer = strtrname.Length()
        Dim temp As String = strtrname
        strtrname = ""
        For j = 0 To numstr - 1
            Select Case Asc(temp.Substring(j, 1))
                Case 32, 45, 48 To 57, 65 To 90, 97 To 122
                    strtrname = strtrname & temp.Substring(j, 1)
                Case Else
                    strtrname = strtrname & ""
            End Select
        Next
        strtrname = strtrname.Trim(" "c)
    End Sub

    Private Function CheckChecksum(lines As List(Of String), filename As TrainFilename, fileVersion As TrainFileVersion) As ChecksumState
        ' Trailing blank lines are skipped. A file made only of blank lines drives the index below
        ' zero and throws.
        Dim i As Integer = lines.Count() - 1
        While String.IsNullOrWhiteSpace(lines(i))
            i -= 1
        End While

        If lines(i).StartsWith("Checksum") Then
            Dim writtenChecksum = CLng(SplitAtEquals(lines(i)))

            If writtenChecksum = OVERRIDE_CHECKSUM Then
                'Don't bother. We're in mod dev mode.
                Return ChecksumState.OK
            Else
                ' The hash covers every line before the checksum line, plus the file name.
                Dim fileLines = lines.GetRange(0, i)
                Dim computedChecksum = (New TrainFileChecksum).ComputeChecksum(fileLines, filename)
                Dim match = (writtenChecksum = computedChecksum)

                If Not match Then
                    Return ChecksumState.Mismatch
                End If

                Return ChecksumState.OK
            End If
        Else
            ' Files with no checksum line are accepted only up to version 5.11.21. Older and 1.0.0
            ' files pass, and later ones are rejected.
            If fileVersion.version > New Version(5, 11, 21) Then
                Return ChecksumState.Mismatch
            Else
                'No checksum hash in file.
                Return ChecksumState.OK
            End If
        End If
    End Function

End Module
