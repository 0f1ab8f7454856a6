Imports System.Text

Public Class V1TrainFileFormatter
    Implements ITrainFileFormatter

    ''' <summary>
    ''' The "[TrainNumber=...]" first line makes GetFileVersion treat the result as version 1.0.0.
    ''' The exit is always 1.
    ''' </summary>
    Public Sub WriteWagFileHeaderForTrain(trn As Train, trainID As String, fileLines As List(Of String)) Implements ITrainFileFormatter.WriteWagFileHeaderForTrain
        fileLines.Add("[TrainNumber=" & trainID & "]")
        WriteTrainHeader(trn, 1, fileLines)
    End Sub

    ''' <summary>
    ''' versionHeader must begin with a token that parses as a Version once "V" is removed.
    ''' Containing "Beta" marks it as beta for IsFileVersionNewer.
    ''' </summary>
    Public Sub WriteTrainFileHeader(trn As Train, exitNumber As Integer, versionHeader As String, fileLines As List(Of String)) Implements ITrainFileFormatter.WriteTrainFileHeader
        fileLines.Add(versionHeader)
        WriteTrainHeader(trn, exitNumber, fileLines)
    End Sub

    Public Sub WriteTrainHeader(trn As Train, exitNumber As Integer, fileLines As List(Of String)) Implements ITrainFileFormatter.WriteTrainHeader
        fileLines.Add("TrainName=" & trn.Name)
        fileLines.Add("TrainDesc=" & trn.GetDescriptionAndBlockData())
        fileLines.Add("TrainCreator=" & trn.Creator)
        fileLines.Add("UseExit=" & exitNumber & ":" & trn.TSARID)
        ' The second field is always written as 0, while the loader keeps the current speed as the
        ' target for non-.tr1 files.
        fileLines.Add("Speed=" & trn.Speed & ":0:" & trn.TSARAssignmentDateString & ":" & trn.TSARAssigner)
        fileLines.Add("ThrottleSetting=" & trn.ThrottleSetting)
        fileLines.Add("BrakeSetting=" & trn.BrakeSetting)
        fileLines.Add("")
    End Sub

    Public Sub WriteTrainToString(trn As Train, saveAsTR1 As Boolean, fileLines As List(Of String), Optional selectedVehicle As Vehicle = Nothing, Optional selectedAtFront As Boolean = False) Implements ITrainFileFormatter.WriteTrainToString
        Dim carIndex As Integer = 0
        Dim prevVehicle As Vehicle = Nothing
        For Each v In trn
            carIndex = carIndex + 1
            Dim asterisks = ""
            ' The selected vehicle is marked with "*" when at the front and "**" otherwise. The
            ' header still starts with "[CarID=", so the loader and ReverseCarOrder still detect
            ' it.
            If v Is selectedVehicle Then
                If selectedAtFront Then
                    asterisks = "*"
                Else
                    asterisks = "**"
                End If
            End If
            fileLines.Add("[CarID=" & carIndex & asterisks & "]")
            fileLines.Add("CarID=" & carIndex)
            fileLines.Add("CarName=" & v.Name)

            fileLines.Add(v.GetTypeGroupLine())
            fileLines.Add(v.GetTypeIDLine())
            fileLines.Add("DestinationID=" & SaveTrainFile.GetDestinationIDString(v, saveAsTR1))
            fileLines.Add("Originator=" & v.OriginatingUser)

            Dim miles = "RouteSummary="

            ' Ten groups of three values, 30 colon-separated numbers with no trailing colon, in
            ' the column order LoadTrain reads back.
            For i = 0 To 9
                miles &= v.RouteMiles(0, i) & ":"
                miles &= v.RouteMiles(1, i) & ":"
                miles &= v.RouteMiles(2, i)
                If i <> 9 Then miles &= ":"
            Next
            fileLines.Add(miles)

            fileLines.Add("IsLoaded=" & v.GetStateInteger())

            Dim historyLines = GetHistoryLines(v)
            ' The history string embeds line breaks, so one list entry spans several History=
            ' lines. It is skipped when empty.
            If Not String.IsNullOrEmpty(historyLines) Then fileLines.Add(historyLines)

            If saveAsTR1 Then
                Dim posData = SaveTrainFile.WriteCarPositionData(v, prevVehicle, carIndex)
                fileLines.Add("CoupledCarAt1=" & posData.coupledEnd1)
                fileLines.Add("LineAxle1=" & v.TS1.id)
                ' F6 keeps six decimal places, so positions round-trip closely through the .tr1
                ' X/Y fields.
                fileLines.Add("X1=" & v.X1.ToString("F6"))
                fileLines.Add("Y1=" & v.Y1.ToString("F6"))
                fileLines.Add("F1=" & posData.axle1Dir)
                fileLines.Add("CoupledCarAt2=" & posData.coupledEnd2)
                fileLines.Add("LineAxle2=" & v.TS2.id)
                fileLines.Add("X2=" & v.X2.ToString("F6"))
                fileLines.Add("Y2=" & v.Y2.ToString("F6"))
                fileLines.Add("F2=" & posData.axle2Dir)
            End If

            ' The blank line closes the car block. LoadTrain's .tr1 path and ReverseCarOrder both
            ' rely on it.
            fileLines.Add("")
            prevVehicle = v
        Next
        ' Two blank lines end the train, the same terminator ReverseCarOrder produces.
        fileLines.Add("")
        fileLines.Add("")
    End Sub

    ''' <summary>
    ''' Writes at most the newest entries allowed for the vehicle kind, one History= line each, with
    ''' no line break after the last one.
    ''' </summary>
    Public Function GetHistoryLines(veh As Vehicle) As String
        Dim sb = New StringBuilder(veh.History.Count)
        If veh.History.Count = 0 Then
            Return sb.ToString()
        End If

        Dim maxHistoryItems = VehicleUtilities.MAX_CAR_HISTORY_LINES
        If TypeOf veh Is Locomotive OrElse veh.IsPassenger Then
            maxHistoryItems = VehicleUtilities.MAX_LOCO_HISTORY_LINES
        End If

        ' With 10 entries and a limit of 5, the first index is 5, so entries 4 through 9 are
        ' written. With 1 entry, only entry 0 is written.
        Dim firstHistoryItemIndex = Math.Max(1, veh.History.Count - maxHistoryItems)

        sb.Append("History=")

        Dim historyLine = VehicleHistoryEntryToString(veh.History(firstHistoryItemIndex - 1))
        If (veh.History.Count = 1) Then
            sb.Append(historyLine)
        Else
            sb.AppendLine(historyLine)
        End If

        For i = firstHistoryItemIndex To veh.History.Count - 1
            sb.Append("History")
            sb.Append("=")
            historyLine = VehicleHistoryEntryToString(veh.History(i))
            If i = veh.History.Count - 1 Then
                sb.Append(historyLine)
            Else
                sb.AppendLine(historyLine)
            End If
        Next

        Return sb.ToString()
    End Function

    Private Function VehicleHistoryEntryToString(vhe As VehicleHistoryEntry) As String
        Dim sb = New StringBuilder(3)

        ' Fields are joined with '#' and wrapped in leading and trailing '#'. The entry type is
        ' zero-padded to two digits, so 3 becomes "03".
        Dim vals As String() = {vhe.Map.ID.ToString(), vhe.EntryTypeValue.ToString("D2"), vhe.DateToString(), vhe.Message, vhe.Player, vhe.ExitNumber.ToString()}

        sb.Clear()
        sb.Append("#")
        sb.Append(String.Join("#", vals))
        sb.Append("#")

        Return sb.ToString()
    End Function
End Class
