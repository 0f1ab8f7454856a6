''' <summary>
''' Writes the V2 train-file text into a list of lines owned by the caller. Every writer here only
''' appends, so header and vehicle blocks come out in the order they are called.
''' </summary>
Public Class V2TrainFileFormatter
    Implements ITrainFileFormatter
    'NOTE: This class is deliberately similar to V1TrainFileFormatter but I felt it was
    ' clearer to make two separate classes rather than put conditionals into a single class

    Public Property OutputHistory As Boolean = True

    Public Sub WriteWagFileHeaderForTrain(trn As Train, trainID As String, fileLines As List(Of String)) Implements ITrainFileFormatter.WriteWagFileHeaderForTrain
        fileLines.Add("[TrainNumber=" & trainID & "]")
        ' Writes only the "[TrainNumber=...]" line itself, then the shared train header.
        WriteTrainHeader(trn, 1, fileLines) 'A WAG file only ever has a single entry/exit in it, so use #1
    End Sub

    Public Sub WriteTrainFileHeader(trn As Train, exitNumber As Integer, versionHeader As String, fileLines As List(Of String)) Implements ITrainFileFormatter.WriteTrainFileHeader
        fileLines.Add(versionHeader)
        WriteTrainHeader(trn, exitNumber, fileLines)
    End Sub

    Public Sub WriteTrainHeader(trn As Train, exitNumber As Integer, fileLines As List(Of String)) Implements ITrainFileFormatter.WriteTrainHeader
        fileLines.Add("TrainName=" & trn.Name)
        fileLines.Add("TrainDesc=" & trn.GetDescriptionAndBlockData())
        fileLines.Add("TrainCreator=" & trn.Creator)
        ' The exit number and TSARID share one line, separated by a colon.
        fileLines.Add("UseExit=" & exitNumber & ":" & trn.TSARID)
        ' The second field of the Speed line is always written as 0.
        fileLines.Add("Speed=" & trn.Speed & ":0:" & trn.TSARAssignmentDateString & ":" & trn.TSARAssigner)
        fileLines.Add("ThrottleSetting=" & trn.ThrottleSetting)
        fileLines.Add("BrakeSetting=" & trn.BrakeSetting)
        ' The blank line closes the header block, before the first vehicle block.
        fileLines.Add("")
    End Sub

    ''' <summary>
    ''' Writes one block per vehicle, numbered from 1 in train order. The selected vehicle's section
    ''' tag gets "*" when selected at the front and "**" otherwise. If selectedVehicle is Nothing or
    ''' not in the train, no tag is marked.
    ''' </summary>
    Public Sub WriteTrainToString(trn As Train, saveAsTR1 As Boolean, fileLines As List(Of String), Optional selectedVehicle As Vehicle = Nothing, Optional selectedAtFront As Boolean = False) Implements ITrainFileFormatter.WriteTrainToString
        Dim vehIndex As Integer = 0
        Dim prevVeh As Vehicle = Nothing

        'Write out a [CarID=n] line for all vehicles
        For Each veh As Vehicle In trn
            vehIndex += 1
            Dim selectMarker As String = ""
            If (veh = selectedVehicle) Then
                If (selectedAtFront) Then
                    selectMarker = "*"
                Else
                    selectMarker = "**"
                End If
            End If

            fileLines.Add("[CarID=" & vehIndex & selectMarker & "]")
            fileLines.Add("CarID=" & vehIndex)
            fileLines.Add("CarName=" & veh.Name)
            fileLines.Add(veh.GetTypeGroupLine())
            fileLines.Add(veh.GetTypeIDLine())

            'Add destination info
            fileLines.Add("DestinationID=" & SaveTrainFile.GetDestinationIDString(veh, saveAsTR1))

            'Add originator (who created the train/car)
            fileLines.Add("Originator=" & veh.OriginatingUser)

            'Add route summary info
            Dim routeLine As String = "RouteSummary="
            ' Ten groups of three values give 30 colon-separated fields with no trailing colon,
            ' e.g. "a0:b0:c0:a1:b1:c1:...:a9:b9:c9".
            For routeIndex As Integer = 0 To 9
                routeLine &= veh.RouteMiles(0, routeIndex) & ":"
                routeLine &= veh.RouteMiles(1, routeIndex) & ":"
                routeLine &= veh.RouteMiles(2, routeIndex)
                If routeIndex <> 9 Then routeLine &= ":"
            Next routeIndex
            fileLines.Add(routeLine)

            'Add IsLoaded
            fileLines.Add("IsLoaded=" & veh.GetStateInteger())

            'Write out history lines
            If OutputHistory Then
                ' An empty history writes no StartHistory/EndHistory pair at all.
                Dim histLines As String = GetHistoryLines(veh)
                If (Not String.IsNullOrEmpty(histLines)) Then
                    fileLines.Add("StartHistory")
                    fileLines.Add(histLines)
                    fileLines.Add("EndHistory")
                End If
            End If

            'Write out axle position info (if required)
            If (saveAsTR1) Then
                ' prevVeh is Nothing for the first vehicle. This call throws if a coupled
                ' neighbour is not adjacent in train order.
                Dim carPosData As SaveTrainFile.CarPositionData = SaveTrainFile.WriteCarPositionData(veh, prevVeh, vehIndex)
                Dim axle1Dir As String = carPosData.axle1Dir
                Dim axle2Dir As String = carPosData.axle2Dir

                fileLines.Add("LineAxle1=" & veh.TS1.id)
                fileLines.Add("X1=" & veh.X1.ToString("F6"))
                fileLines.Add("Y1=" & veh.Y1.ToString("F6"))
                fileLines.Add("F1=" & axle1Dir)
                fileLines.Add("LineAxle2=" & veh.TS2.id)
                fileLines.Add("X2=" & veh.X2.ToString("F6"))
                fileLines.Add("Y2=" & veh.Y2.ToString("F6"))
                fileLines.Add("F2=" & axle2Dir)
            End If

            fileLines.Add("")
            ' Must be updated after the block is written, so the next vehicle's coupling check
            ' sees its real predecessor.
            prevVeh = veh
        Next veh

        fileLines.Add("")
        fileLines.Add("")
    End Sub

    ''' <summary>
    ''' Normal behaviour - does not check for haste, wreck, etc
    ''' </summary>
    Public Function GetHistoryLines(veh As Vehicle) As String
        ' Keeps only the newest entries. Most vehicles are capped at 100; locomotives and
        ' passenger vehicles at 500.
        Dim sb As New System.Text.StringBuilder(veh.History.Count)
        If veh.History.Count = 0 Then Return sb.ToString()

        ' Worked example: Count 150 with cap 100 gives firstVHEToSave 50. Indexes 49 to 149 are
        ' written, which is 101 entries. With Count at or below the cap, all entries are written.
        Dim maxHistoriesToWrite As Integer = VehicleUtilities.MAX_CAR_HISTORY_LINES
        If TypeOf veh Is Locomotive OrElse veh.IsPassenger Then
            maxHistoriesToWrite = VehicleUtilities.MAX_LOCO_HISTORY_LINES
        End If

        'Decide on number of history entries to write
        Dim firstVHEToSave As Integer = Math.Max(1, veh.History.Count - maxHistoriesToWrite)

        'Write the first history entry out - it's important to get the full date for it.
        Dim vhe As VehicleHistoryEntry = veh.History(firstVHEToSave - 1)
        ' The first entry has no predecessor, so every field is written in full. This gives the
        ' carets that follow a base to refer to.
        Dim line As String = VehicleHistoryEntryToString(vhe)
        ' No line break after the last entry, so the returned string does not end with a newline
        ' when added as a single list element.
        If veh.History.Count = 1 Then
            sb.Append(line)
        Else
            sb.AppendLine(line)
        End If

        'Write all other history entries out, as compactly as possible
        For vheIndex As Integer = firstVHEToSave To veh.History.Count - 1
            Dim prev_vhe As VehicleHistoryEntry = vhe
            vhe = veh.History(vheIndex)

            line = VehicleHistoryEntryToString(vhe, prev_vhe)
            If vheIndex = veh.History.Count - 1 Then
                sb.Append(line)
            Else
                sb.AppendLine(line)
            End If
        Next vheIndex

        Return sb.ToString()
    End Function

    ''' <summary>
    ''' Format for a single VehicleHistoryEntry
    ''' Normal behaviour - does not check for haste, wreck, etc
    ''' </summary>
    Private Function VehicleHistoryEntryToString(vhe As VehicleHistoryEntry, Optional prev_vhe As VehicleHistoryEntry = Nothing) As String

        Dim line As New System.Text.StringBuilder(3)

        ' "^" means "same as the previous entry" for map, date, message and player. Entry type and
        ' exit number are always written in full.
        Dim useCarets As Boolean = (prev_vhe IsNot Nothing)
        'If useCarets is true then we can replace similar things with carets.
        Dim v1, v2, v3, v4, v5 As String 'Use variables so when debugging we can tell what they represent
        If useCarets AndAlso vhe.Map.ID = prev_vhe.Map.ID Then
            v1 = "^"
        Else
            v1 = vhe.Map.ID.ToString() 'as first time just write the Mapid, not leading with a # character
        End If

        If useCarets AndAlso vhe.EntryDate = prev_vhe.EntryDate Then
            v2 = "^"
        Else
            v2 = vhe.DateToString()
        End If

        If useCarets AndAlso vhe.Message = prev_vhe.Message Then
            v3 = "^"
        Else
            v3 = vhe.Message
            ' A message that is literally "^" would read back as a repeat, so it is written as
            ' empty.
            If v3 = "^" Then v3 = "" 'Patch no-caret message issue
        End If

        If useCarets AndAlso vhe.Player = prev_vhe.Player Then
            v4 = "^"
        Else
            v4 = vhe.Player
            ' Same rule as for the message: a literal "^" player is written as empty.
            If v4 = "^" Then v4 = "" 'Patch no-caret player issue
        End If

        v5 = vhe.ExitNumber.ToString()

        ' Field order is map#type#date#message#player#exit, with the type padded to two digits,
        ' e.g. 3 becomes "03".
        Dim vals() As String = {v1, vhe.EntryTypeValue.ToString("D2"), v2, v3, v4, v5}
        line.Clear()
        line.Append(String.Join("#", vals))
        Return line.ToString()
    End Function
End Class
