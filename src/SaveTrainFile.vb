''' <summary>
''' Builds and writes train files: header, vehicle blocks, then a checksum line.
''' </summary>
Public Module SaveTrainFile

    ''' <summary>
    ''' Structure to hold on to the coupled-end positions and axle directions.
    ''' </summary>
    Public Structure CarPositionData
        Dim coupledEnd1 As Integer
        Dim coupledEnd2 As Integer
        Dim axle1Dir As Integer
        Dim axle2Dir As Integer
    End Structure


    ''' <summary>
    ''' Returns a TrainFileFormatter to create the train file for this train, of the required format
    ''' </summary>
    ''' <param name="outputHistory">Whether to output history lines</param>
    Public Function GetTrainFileFormatter(Optional outputHistory As Boolean = True) As ITrainFileFormatter
        ' Fixed to V2, so outputHistory only ever reaches the V2 formatter.
        Dim fileFormat As TrainFileFormat = TrainFileFormat.V2
        Select Case fileFormat
            Case ElroBex.TrainFileFormat.V1
                Return New ElroBex.V1TrainFileFormatter()
            Case ElroBex.TrainFileFormat.V2
                Return New ElroBex.V2TrainFileFormatter() With {.OutputHistory = outputHistory}
            Case Else
                Throw New Exception("Unsupported format: " & CStr(fileFormat))
        End Select
    End Function

    ''' <summary>
    ''' The real SaveAs routine. It writes the data to the file.
    ''' </summary>
    ''' <param name="trn">Train to save</param>
    ''' <param name="outDir">Directory into which the train file will be saved</param>
    ''' <param name="filename">The filename to write, encapsulated in a class which has methods to set base name & extension</param>
    ''' <param name="saveAsTR1">Whether to save in TR1 format (instead of TR2)</param>
    ''' <param name="exitNumber">Exit number to save at</param>
    ''' <param name="versionHeader">Version header string (eg "[TR2.20110815]") to use for the file, or blank to default write the latest version</param>
    ''' <returns>Full path to the train file we wrote</returns>
    Public Function SaveTrainToFile(trn As Train, outDir As String, filename As TrainFilename, saveAsTR1 As Boolean, exitNumber As Integer, versionHeader As String) As String
        ' Capacity is a rough guess of 100 lines per vehicle. The list grows if that is exceeded.
        Dim fileLines As New List(Of String)(100 * trn.NumVehicles)
        Dim formatter As ITrainFileFormatter = GetTrainFileFormatter()
        formatter.WriteTrainFileHeader(trn, exitNumber, versionHeader, fileLines)
        formatter.WriteTrainToString(trn, saveAsTR1, fileLines)

        'Generate and write the checksum
        Dim checksumer As New TrainFileChecksum()
        ' The checksum covers every line written so far. The Checksum line is appended afterwards,
        ' so it is never part of its own hash.
        Dim checksum As Long = checksumer.ComputeChecksum(fileLines, filename)

        'If unique-id not set yet, set it to the last 3 digits of the checksum
        If filename.UniqueID = TRAIN_FILE_UID_STR Then filename.UniqueID = (checksum Mod 1000).ToString("D3")
        fileLines.Add("Checksum=" & CStr(checksum))

        'Write all lines out to file
        Dim filepath As String = IO.Path.Combine(outDir, filename.ToFilename())
        ' An existing file with the same name is overwritten.
        IO.File.WriteAllLines(filepath, fileLines)

        Return filepath
    End Function

    ''' <summary>
    ''' Returns the destination part of a DestinationID line, for the specified vehicle
    ''' </summary>
    Public Function GetDestinationIDString(veh As Vehicle, saveAsTr1 As Boolean) As String
        Dim engineFlag As Integer = 0
        If veh.IsReversedInTrain Then engineFlag = 1

        ' For TR2 saves this clears LastHumpedAs on the live car, not just in the output.
        If Not saveAsTr1 AndAlso TypeOf veh Is Car Then CType(veh, Car).LastHumpedAs = ""
        Dim loadPercent As Integer = 100
        Dim destSidingNo As Integer = veh.Destination.SidingNumber
        ' An unset siding (-1) is written as 0.
        If destSidingNo = -1 Then destSidingNo = 0 'Nicer in save file than ""

        Dim previousSidingNumber As Integer = 0
        Dim isDeadInTow As Integer = 0
        Dim numPassengers As Integer = 0
        Dim loadID As Integer = 0
        ' Non-car vehicles keep these defaults, e.g. load 100% and lastHumpedAs "0".
        Dim lastHumpedAs As String = "0"
        Dim humpJobData As Integer = 0
        If TypeOf veh Is Car Then
            Dim carVeh As Car = CType(veh, Car)
            loadPercent = carVeh.LoadPercentage
            previousSidingNumber = carVeh.PreviousSidingNumber
            numPassengers = carVeh.NumPassengers
            lastHumpedAs = carVeh.LastHumpedAs
            If Not IsNothing(carVeh.CarLoad) Then loadID = carVeh.CarLoad.ID
            ' For TR2 saves this also zeroes HumpJobData on the live car object.
            If Not saveAsTr1 Then carVeh.HumpJobData = 0 'Just in case
            humpJobData = carVeh.HumpJobData
        ElseIf TypeOf veh Is Locomotive Then
            If (CType(veh, Locomotive).IsDeadInTow) Then isDeadInTow = 1
        End If
        ' The field order is the format: 19 colon-separated values. Inserting or reordering a
        ' field shifts every later position. MilesTravelled is rounded to a whole number by "F0".
        Return String.Join(":", _
                                                      veh.Destination.Map.ID, _
                                                      veh.MilesTravelled.ToString("F0"), _
                                                      destSidingNo, _
                                                      engineFlag, _
                                                      loadID, _
                                                      previousSidingNumber, _
                                                      veh.OriginalDestination.Map.ID, _
                                                      veh.PoolAssignment.Destination.Map.ID, _
                                                      veh.OriginalDestination.SidingNumber, _
                                                      veh.LastLoadLocation.Map.ID, _
                                                      veh.LastUnloadLocation.Map.ID, _
                                                      loadPercent, _
                                                      CInt(veh.ArticType), _
                                                      TimedActivityHelper.ExportToString(veh.OngoingTimedActivities), _
                                                      numPassengers, _
                                                      humpJobData, _
                                                      CInt(veh.PoolAssignment.PoolType), _
                                                      isDeadInTow, _
                                                      lastHumpedAs _
                                                      )

    End Function
    ''' <summary>
    ''' Converts each coupled end into a 1-based position in the train. An uncoupled end (own ID)
    ''' becomes its own index, the previous vehicle index-1, and the next vehicle index+1. Anything
    ''' else throws InvalidOperationException.
    ''' </summary>
    Public Function WriteCarPositionData(veh As Vehicle, prevVeh As Vehicle, vehicleIndex As Integer) As SaveTrainFile.CarPositionData
        Dim coupledEnd1 As Integer = veh.ID
        Dim coupledEnd2 As Integer = veh.ID
        If veh.CarCoupledEnd1 IsNot Nothing Then coupledEnd1 = veh.CarCoupledEnd1.ID
        If veh.CarCoupledEnd2 IsNot Nothing Then coupledEnd2 = veh.CarCoupledEnd2.ID

        'This is pretty much guaranteed, unless we've got hacky couplings somewhere
        'where the vehicles are not properly ordered in the train.
        'For reference, the save/restore file load code also checks some conditions),
        'but I think this is useful enough to throw an exception here if it happens

        If coupledEnd1 = veh Then
            coupledEnd1 = vehicleIndex
        ElseIf coupledEnd1 = prevVeh Then
            coupledEnd1 = vehicleIndex - 1
        ElseIf coupledEnd1 = veh.GetNextCoupledVehicle(prevVeh) Then
            coupledEnd1 = vehicleIndex + 1
        Else
            Dim msg As String = String.Format("Attempted to save train with car {0} coupled to car {1}, but these cars are not adjacent in the train", veh.ID, coupledEnd1)
            Throw New InvalidOperationException(msg)
        End If

        If coupledEnd2 = veh Then
            coupledEnd2 = vehicleIndex
        ElseIf coupledEnd2 = prevVeh Then
            coupledEnd2 = vehicleIndex - 1
        ElseIf coupledEnd2 = veh.GetNextCoupledVehicle(prevVeh) Then
            coupledEnd2 = vehicleIndex + 1
        Else
            Dim msg As String = String.Format("Attempted to save train with car {0} coupled to car {1}, but these cars are not adjacent in the train", veh.ID, coupledEnd2)
            Throw New InvalidOperationException(msg)
        End If

        ' Axle direction is written as 1 for forward and 0 otherwise.
        Dim axle1Dir As Integer = 0
        Dim axle2Dir As Integer = 0
        If veh.IsAxle1DirForward Then axle1Dir = 1
        If veh.IsAxle2DirForward Then axle2Dir = 1

        Return New SaveTrainFile.CarPositionData() With {.coupledEnd1 = coupledEnd1, .coupledEnd2 = coupledEnd2, .axle1Dir = axle1Dir, .axle2Dir = axle2Dir}
    End Function

End Module
