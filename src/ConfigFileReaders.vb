' Loads a sectioned text configuration file into car types, locomotive types, locomotive colour
' schemes, car owners and railroads. ReadLocoCars6 walks the file as a queue of lines: a bracketed
' header switches the parse mode, and each mode consumes its own fixed record layout, sometimes
' followed by optional key=value lines that run until a blank line. Railroads go into the shared
' GameData.Railroads, while the other results fill the caller's collections. After the loop it
' adds a placeholder locomotive, builds GameData.RailroadsSorted and links connecting-railroad
' groups, which needs every railroad to be loaded first. The Try* helpers turn any conversion
' failure into an exception that carries the line number, file name, mode and line text, keeping
' the original as the inner exception.
Imports ElroBex.SplitString
Imports System.Drawing


Public Module ConfigFileReaders
#Region "Error-trapped type conversion."

''' <summary>
''' CInt accepts any numeric string and rounds fractions with banker's rounding, so "2.5" yields 2
''' rather than failing; only non-numeric or out-of-range text ends up in the wrapped exception.
''' </summary>
Public Sub TryParseInt(ByVal s As String, ByRef retVal As Integer, configName As String, lineNumber As Integer, mode As String)
    Try
        retVal = CInt(s)
    Catch ex As Exception
        Dim msg As String = String.Format("The following exception occurred while reading line {0} of {1}, trying to read in mode '{2}'; line text '{3}'",
                                          lineNumber, configName, mode, s) & vbCrLf
        Throw New Exception(msg, ex)
    End Try
End Sub

''' <summary>
''' Takes the field at index after splitting on delimiter, so "Name=Boxcar" with '=' and index 1
''' gives "Boxcar"; a value that itself contains the delimiter is cut short ("A=B=C" gives "B"), and
''' a missing field raises an index error that is wrapped here.
''' </summary>
Public Sub TrySplitStrSelect(ByVal s As String,
                             ByRef retVal As String,
                             delimiter As Char,
                             index As Integer,
                             configName As String,
                             lineNumber As Integer,
                             mode As String)
    Try
        retVal = s.Split(delimiter)(index)
    Catch ex As Exception
        Dim msg As String = String.Format("The following exception occurred while reading line {0} of {1}, trying to read in mode '{2}'; line text '{3}'",
                                          lineNumber, configName, mode, s) & vbCrLf
        Throw New Exception(msg, ex)
    End Try
End Sub

''' <summary>
''' Same split-and-select as TrySplitStrSelect, then CInt on the chosen field; a split failure and a
''' parse failure both produce the same wrapped message.
''' </summary>
Public Sub TrySplitStrParseInt(ByVal s As String,
                               ByRef retVal As Integer,
                               delimiter As Char,
                               index As Integer,
                               configName As String,
                               lineNumber As Integer,
                               mode As String)
    Try
        retVal = CInt(s.Split(delimiter)(index))
    Catch ex As Exception
        Dim msg As String = String.Format("The following exception occurred while reading line {0} of {1}, trying to read in mode '{2}'; line text '{3}'",
                                          lineNumber, configName, mode, s) & vbCrLf
        Throw New Exception(msg, ex)
    End Try
End Sub

''' <summary>
''' CSng parses using the current culture, so the decimal separator the file expects depends on the
''' machine's regional settings.
''' </summary>
Public Sub TrySplitStrParseSingle(ByVal s As String,
                                  ByRef retVal As Single,
                                  delimiter As Char,
                                  index As Integer,
                                  configName As String,
                                  lineNumber As Integer,
                                  mode As String)
    Try
        retVal = CSng(s.Split(delimiter)(index))
    Catch ex As Exception
        Dim msg As String = String.Format("The following exception occurred while reading line {0} of {1}, trying to read in mode '{2}'; line text '{3}'",
                                          lineNumber, configName, mode, s) & vbCrLf
        Throw New Exception(msg, ex)
    End Try
End Sub

''' <summary>
''' The field is read as an integer and handed to ColorTranslator.FromOle, which treats it as an OLE
''' colour with red in the low byte, so 255 gives pure red.
''' </summary>
Public Sub TrySplitStrParseColor(ByVal s As String,
                                 ByRef retVal As Color,
                                 delimiter As Char,
                                 index As Integer,
                                 configName As String,
                                 lineNumber As Integer,
                                 mode As String)
    Try
        retVal = ColorTranslator.FromOle(CInt(s.Split(delimiter)(index)))
    Catch ex As Exception
        Dim msg As String = String.Format("The following exception occurred while reading line {0} of {1}, trying to read in mode '{2}'; line text '{3}'",
                                          lineNumber, configName, mode, s) & vbCrLf
        Throw New Exception(msg, ex)
    End Try
End Sub

#End Region


#Region "Reading SOLVONEXLocoCars.dat"

''' <summary>
''' Counts lines already dequeued; because every call comes right after a Dequeue, this is the
''' 1-based number of the line just read, e.g. 10 lines with 9 left gives 1.
''' </summary>
Private Function GetLineNumber(ByVal lines As Queue(Of String), originalCount As Integer)
    Return originalCount - lines.Count
End Function

''' <summary>
''' None is the state before the first recognised header; data lines met in that state are ignored.
''' </summary>
Private Enum ParseMode
    None
    CarTypes
    EngineTypes
    EngineColors
    CarMarks
    Railroads
End Enum

''' <summary>
''' Reads the whole file into memory and fills the ByRef collections, which must already exist
''' because they are written by index. It either returns True or throws: malformed fields, duplicate
''' IDs, an unknown mark type, a missing parent car type or a record cut off by end of file all
''' raise exceptions.
''' </summary>
Public Function ReadLocoCars6(ByVal filename As String,
                              ByRef carTypes As Dictionary(Of Integer, CarType),
                              ByRef strCarColor As Dictionary(Of Integer, String),
                              ByRef locoTypes As Dictionary(Of Integer, LocoType),
                              ByRef locoColors As List(Of LocoColorData),
                              ByRef carOwnerLookup As CarOwnerLookup) As Boolean
    Dim linesQueue As New Queue(Of String)(System.IO.File.ReadAllLines(filename))
    Dim originalCount As Integer = linesQueue.Count
    Dim mode As ParseMode = ParseMode.None
    Dim newMode As ParseMode
    Dim tempLine As String

    While linesQueue.Count > 0
        ' Only lines taken here are trimmed and checked for blanks or comments; lines dequeued
        ' inside a record are used as they are.
        tempLine = linesQueue.Dequeue.Trim
        If isBlankOrCommentLine(tempLine) Then Continue While

        newMode = SelectLocoCarsMode(tempLine, mode)

        ' A header line is consumed only when it changes the mode; a repeat of the current
        ' section's header is not caught here and reaches the Select below as a data line.
        If newMode <> mode Then
            mode = newMode
            Continue While
        End If

        Select Case mode
            Case ParseMode.None

            ' A car type is eight mandatory lines in fixed order (type ID, parent ID, type group,
            ' name, length, default colour, empty weight, load weight); only the text after '=' is
            ' used, so the keys themselves are never checked.
            Case ParseMode.CarTypes
                Dim ct As New CarType
                Dim tempTypeId As Integer
                TrySplitStrParseInt(tempLine, tempTypeId, "="c, 1, "SOLVONEXLocoCars", GetLineNumber(linesQueue, originalCount), mode)
                ct.TypeID = CarTypeID.FromInt(tempTypeId)
                tempLine = linesQueue.Dequeue
                TrySplitStrParseInt(tempLine, tempTypeId, "="c, 1, "SOLVONEXLocoCars", GetLineNumber(linesQueue, originalCount), mode)
                ct.ParentTypeID = CarTypeID.FromInt(tempTypeId)
                ' Set Bitmask
                ct.BitMask = CLng(2 ^ CInt(ct.ParentTypeID))

                ' A type that names itself as parent is a root type; any other parent makes it a
                ' child.
                If ct.TypeID <> ct.ParentTypeID Then
                    ct.IsChildCarType = True
                Else
                    ct.IsChildCarType = False
                End If

                tempLine = linesQueue.Dequeue
                TrySplitStrParseInt(tempLine, ct.TypeGroup, "="c, 1, "SOLVONEXLocoCars", GetLineNumber(linesQueue, originalCount), mode)

                tempLine = linesQueue.Dequeue
                ct.Name = SplitEquals(tempLine)(1)

                tempLine = linesQueue.Dequeue
                TrySplitStrParseInt(tempLine, ct.Length, "="c, 1, "SOLVONEXLocoCars", GetLineNumber(linesQueue, originalCount), mode)

                tempLine = linesQueue.Dequeue
                TrySplitStrSelect(tempLine, ct.DefaultColorStr, "="c, 1, "SOLVONEXLocoCars", GetLineNumber(linesQueue, originalCount), mode)
                ' The colour is kept as raw text in strCarColor as well as converted to a Color,
                ' and that dictionary entry is written before the duplicate check below runs.
                ct.DefaultColor = ColorTranslator.FromOle(CInt(ct.DefaultColorStr))
                strCarColor(CInt(ct.TypeID)) = ct.DefaultColorStr

                tempLine = linesQueue.Dequeue
                TrySplitStrParseInt(tempLine, ct.EmptyWeight, "="c, 1, "SOLVONEXLocoCars", GetLineNumber(linesQueue, originalCount), mode)
                tempLine = linesQueue.Dequeue
                TrySplitStrParseInt(tempLine, ct.LoadWeight, "="c, 1, "SOLVONEXLocoCars", GetLineNumber(linesQueue, originalCount), mode)

                ' Behaviours
                Do While linesQueue.Count > 0 AndAlso Not String.IsNullOrWhiteSpace(linesQueue.Peek.Trim())
                    ' Optional lines run until the next line is blank or the file ends, so a car
                    ' type block must be followed by a blank line; otherwise a following header
                    ' reaches ParseCarTypeOptionalLine, matches no key and is dropped, and the
                    ' mode does not change.
                    tempLine = linesQueue.Dequeue()
                    ParseCarTypeOptionalLine(tempLine, ct)
                Loop

                ' A child replaces any behaviours it parsed with its parent's, and the parent must
                ' already be defined earlier in the file or the dictionary lookup throws.
                If ct.IsChildCarType Then
                    ct.CarBehaviours = carTypes(CInt(ct.ParentTypeID)).CarBehaviours
                End If

                If carTypes.ContainsKey(CInt(ct.TypeID)) Then
                    Dim msg As String = String.Format("Car type {0} defined twice - {1} and {2}",
                                                      ct.TypeID,
                                                      carTypes(CInt(ct.TypeID)).Name,
                                                      ct.Name)
                    Throw New Exception(msg)
                End If

                ' Children reuse the parent's router objects; a root type builds its routers from
                ' the routing behaviours set by its optional lines.
                If ct.IsChildCarType Then
                    ct.RailroadCarRouter = carTypes(CInt(ct.ParentTypeID)).RailroadCarRouter
                    ct.PrivateOwnerCarRouter = carTypes(CInt(ct.ParentTypeID)).PrivateOwnerCarRouter
                Else
                    ct.RailroadCarRouter = CarRouterHelpers.GetCarRouter(ct, ct.RailroadRoutingBehaviour)
                    ct.PrivateOwnerCarRouter = CarRouterHelpers.GetCarRouter(ct, ct.PrivateRoutingBehaviour)
                End If
                carTypes(CInt(ct.TypeID)) = ct

            ' One comma-separated line per locomotive: column 0 is the ID with its first two
            ' characters removed (e.g. "ab17" gives 17), then name, HP, weight and length in
            ' columns 1 to 4, and tractive effort in column 6.
            Case ParseMode.EngineTypes
                Dim loco As New LocoType
                Dim tempId As String = ""
                TrySplitStrSelect(tempLine, tempId, ","c, 0, "SOLVONEXLocoCars", GetLineNumber(linesQueue, originalCount), mode)
                TryParseInt(tempId.Remove(0, 2), loco.TypeID, "SOLVONEXLocoCars", GetLineNumber(linesQueue, originalCount), mode)
                TrySplitStrSelect(tempLine, loco.Name, ","c, 1, "SOLVONEXLocoCars", GetLineNumber(linesQueue, originalCount), mode)
                TrySplitStrParseInt(tempLine, loco.HP, ","c, 2, "SOLVONEXLocoCars", GetLineNumber(linesQueue, originalCount), mode)
                TrySplitStrParseInt(tempLine, loco.Weight, ","c, 3, "SOLVONEXLocoCars", GetLineNumber(linesQueue, originalCount), mode)
                TrySplitStrParseInt(tempLine, loco.Length, ","c, 4, "SOLVONEXLocoCars", GetLineNumber(linesQueue, originalCount), mode)
                ' Column 5 is never read. Column 6 is tractive effort.
                TrySplitStrParseInt(tempLine, loco.TE, ","c, 6, "SOLVONEXLocoCars", GetLineNumber(linesQueue, originalCount), mode)
                If locoTypes.ContainsKey(loco.TypeID) Then
                    Dim msg As String = String.Format("Loco type {0} defined twice - {1} and {2}",
                                                      loco.TypeID,
                                                      locoTypes(loco.TypeID).Name,
                                                      loco.Name)
                    Throw New Exception(msg)
                Else
                    locoTypes(loco.TypeID) = loco
                End If

            ' Railroad records are an ID line, a mark line and a full-name line, followed by
            ' optional lines up to a blank line; these fields use plain Split and CInt, so errors
            ' here are raised without the line-number context.
            Case ParseMode.Railroads
                Dim rr As New Railroad
                rr.ID = CInt(tempLine.Split("="c)(1))
                tempLine = linesQueue.Dequeue()
                rr.Mark = New ReportingMark(tempLine.Split("="c)(1))
                tempLine = linesQueue.Dequeue()
                rr.FullName = tempLine.Split("="c)(1)
                Do While linesQueue.Count > 0 AndAlso Not String.IsNullOrWhiteSpace(linesQueue.Peek.Trim())
                    tempLine = linesQueue.Dequeue()
                    ParseRailroadOptionalLine(tempLine, rr)
                Loop
                ' The duplicate check runs only after the whole block, including its optional
                ' lines, has been consumed.
                If GameData.Railroads.ContainsKey(rr.ID) Then
                    Throw New Exception("Duplicate railroad ID: " & rr.ID)
                Else
                    GameData.Railroads(rr.ID) = rr
                End If

            ' A car owner is exactly three lines (name, mark type, marks) with no optional block;
            ' blank lines after it are skipped by the main loop.
            Case ParseMode.CarMarks
                Dim owner As New CarOwner

                ' Name
                owner.Name = tempLine.Split("="c)(1)

                ' MarkType
                tempLine = linesQueue.Dequeue()
                ' Enum.TryParse is case-sensitive here and also accepts numeric text, so "2"
                ' succeeds as long as it parses as a number.
                If Not [Enum].TryParse(Of RoutingType)(tempLine.Split("="c)(1), owner.RoutingType) Then
                    Throw New Exception("Unknown MarkType: " & tempLine)
                End If

                ' Marks
                tempLine = linesQueue.Dequeue()
                ' Marks are colon-separated and the first one becomes the primary mark; it is also
                ' added again by the loop below, so "AB:CD" gives primary AB and the marks AB and
                ' CD.
                Dim ms() As String = tempLine.Split("="c)(1).Split(":"c)

                owner.PrimaryMark = ReportingMark.GetReportingMark(ms(0))
                For Each m As String In ms
                    owner.AddMark(ReportingMark.GetReportingMark(m))
                Next

                carOwnerLookup.RegisterOwner(owner)

            ' The value after '=' is name:flag:colour1:colour2:colour3, e.g. "X=Red:0:255:0:0"
            ' gives name Red, a caboose scheme and Color1 = red.
            Case ParseMode.EngineColors
                Dim colorStr As String = ""
                TrySplitStrSelect(tempLine, colorStr, "="c, 1, "SOLVONEXLocoCars", GetLineNumber(linesQueue, originalCount), mode)
                Dim lcd As LocoColorData = Nothing
                Dim cabooseFlag As Integer = 0
                TrySplitStrSelect(colorStr, lcd.Name, ":"c, 0, "SOLVONEXLocoCars", GetLineNumber(linesQueue, originalCount), mode)
                TrySplitStrParseColor(colorStr, lcd.Color1, ":"c, 2, "SOLVONEXLocoCars", GetLineNumber(linesQueue, originalCount), mode)
                TrySplitStrParseColor(colorStr, lcd.Color2, ":"c, 3, "SOLVONEXLocoCars", GetLineNumber(linesQueue, originalCount), mode)
                TrySplitStrParseColor(colorStr, lcd.Color3, ":"c, 4, "SOLVONEXLocoCars", GetLineNumber(linesQueue, originalCount), mode)
                TrySplitStrParseInt(colorStr, cabooseFlag, ":"c, 1, "SOLVONEXLocoCars", GetLineNumber(linesQueue, originalCount), mode)
                ' Only a flag of exactly 0 marks a caboose; any other integer marks a non-caboose
                ' scheme.
                If cabooseFlag = 0 Then
                    lcd.IsCaboose = True
                Else
                    lcd.IsCaboose = False
                End If
                locoColors.Add(lcd)
        End Select
    End While

    ' --- DUMMY LOCO TYPE DEFINITION ---
    Dim ul As LocoType
    ' The placeholder is stored under ID 0 after the loop and bypasses the duplicate check, so it
    ' replaces any type 0 defined in the file.
    ul.HP = 0
    ul.Length = 50
    ul.Name = "Unknown Locomotive"
    ul.TE = 0
    ul.TypeID = 0
    ul.Weight = 100
    locoTypes(ul.TypeID) = ul
    ' ----------------------------------

    Dim rrs1 = From rr In GameData.Railroads.Values
               Where rr.IsClassOne
               Order By rr.Name
    Dim rrs2 = From rr In GameData.Railroads.Values
               Where Not rr.IsClassOne
               Order By rr.Name
    ' Class-one railroads come first and each group is ordered by name; the queries run only when
    ' ToList enumerates them here.
    GameData.RailroadsSorted = rrs1.Concat(rrs2).ToList()

    ' Linking must wait until every railroad is loaded because a connecting mark may refer to a
    ' railroad defined later in the file.
    LinkConnectingRRs()

    Return True
End Function

''' <summary>
''' Headers must match the trimmed line exactly, including case and brackets; any other line keeps
''' the current mode, which is how data lines pass through.
''' </summary>
Private Function SelectLocoCarsMode(line As String, currentMode As ParseMode) As ParseMode
    Select Case line
        Case "[CarTypes]" : Return ParseMode.CarTypes
        Case "[Engine Models]" : Return ParseMode.EngineTypes
        Case "[CarMarks]" : Return ParseMode.CarMarks
        Case "[EngineColours]" : Return ParseMode.EngineColors
        Case "[Railroads]" : Return ParseMode.Railroads
        Case Else : Return currentMode
    End Select
End Function

#End Region


#Region "Reading optional ReadLocoCars6 settings"

''' <summary>
''' Dispatch is by case-sensitive prefix with the first match winning; a line that matches no key,
''' including a stray comment, is silently ignored.
''' </summary>
Private Sub ParseCarTypeOptionalLine(line As String, ct As CarType)
    If line.StartsWith("Behaviours") Then
        ParseCarBehaviours(line, ct)
    ElseIf line.StartsWith("LoadedAirResistance") Then
        ParseLoadedAirResistance(line, ct)
    ElseIf line.StartsWith("EmptyAirResistance") Then
        ParseEmptyAirResistance(line, ct)
    ElseIf line.StartsWith("LoadedDaviesAdjFactor") Then
        ParseLoadedDaviesAdjFactor(line, ct)
    ElseIf line.StartsWith("EmptyDaviesAdjFactor") Then
        ParseEmptyDaviesAdjFactor(line, ct)
    ElseIf line.StartsWith("AllowedArticulation") Then
        ParseAllowedArticulation(line, ct)
    ElseIf line.StartsWith("WaybillSizeFractions") Then
        ParseWaybillSizeFractions(line, ct)
    ElseIf line.StartsWith("RailroadRoutingBehaviour") Then
        ParseRailroadRoutingBehaviour(line, ct)
    ElseIf line.StartsWith("PrivateRoutingBehaviour") Then
        ParsePrivateRoutingBehaviour(line, ct)
    ElseIf line.StartsWith("MinLoadDistance") Then
        ParseMinLoadDistance(line, ct)
    ElseIf line.StartsWith("MaxLoadDistance") Then
        ParseMaxLoadDistance(line, ct)
    ElseIf line.StartsWith("OriginAreaDistance") Then
        ParseOriginAreaDistance(line, ct)
    ElseIf line.StartsWith("MaxEmptyDistance") Then
        ParseMaxEmptyDistance(line, ct)
    ElseIf line.StartsWith("ProbReturnToOrigin") Then
        ParseProbReturnToOrigin(line, ct)
    ElseIf line.StartsWith("UseReportingMarks") Then
        ParseUseReportingMarks(line, ct)
    ElseIf line.StartsWith("Createable") Then
        ParseCreateable(line, ct)
    End If
End Sub

''' <summary>
''' Colon-separated flag names are OR-ed together and unrecognised names are skipped, so
''' "Behaviours=A:Bad:B" gives A Or B, and an empty value gives None.
''' </summary>
Private Sub ParseCarBehaviours(line As String, ct As CarType)
    Dim tokens() As String = line.Split("="c)(1).Split(":"c)
    Dim behaviours As CarBehaviours = CarBehaviours.None
    For Each t As String In tokens
        Dim tbeh As CarBehaviours
        If [Enum].TryParse(Of CarBehaviours)(t, tbeh) Then
            behaviours = behaviours Or tbeh
        End If
    Next

    ct.CarBehaviours = behaviours
End Sub

''' <summary>
''' This and the other single-number setters convert the text after '=' with culture-sensitive CSng
''' or CDbl and throw on bad text without line context.
''' </summary>
Private Sub ParseLoadedAirResistance(line As String, ct As CarType)
    ct.LoadedAirResistance = CSng(line.Split("="c)(1))
End Sub

Private Sub ParseEmptyAirResistance(line As String, ct As CarType)
    ct.EmptyAirResistance = CSng(line.Split("="c)(1))
End Sub

Private Sub ParseLoadedDaviesAdjFactor(line As String, ct As CarType)
    ct.LoadedDaviesAdjFactor = CSng(line.Split("="c)(1))
End Sub

Private Sub ParseEmptyDaviesAdjFactor(line As String, ct As CarType)
    ct.EmptyDaviesAdjFactor = CSng(line.Split("="c)(1))
End Sub

''' <summary>
''' Semicolon-separated integers, e.g. "2;3" gives {2, 3}; an empty token such as a trailing ';'
''' makes CInt throw.
''' </summary>
Private Sub ParseAllowedArticulation(line As String, ct As CarType)
    Dim tokens() As String = line.Split("="c)(1).Split(";"c)
    Dim articulations As New List(Of Integer)
    For Each t In tokens
        articulations.Add(CInt(t))
    Next
    ct.AllowedArticulation = articulations.ToArray
End Sub

Private Sub ParseWaybillSizeFractions(line As String, ct As CarType)
    Dim tokens() As String = line.Split("="c)(1).Split(","c)

    Dim cur As Double = 0
    Dim wsfDict As New WeightedItemCollection(Of Integer)

    Dim size As Integer = 1

    For Each t In tokens
        ' These numbers are not the actual percentage desired in the output
        ' They are a cumulative sequence of fractions, each which *adds* to the
        ' previous as a possible range.
        Dim tempPercent = CDbl(t)
        ' Equal consecutive values are allowed and add a size with zero weight; only a decrease is
        ' rejected.
        If tempPercent < cur Then
            Throw New Exception(String.Format( _
                "Non-monotonic waybill size fractions for cartype {0}: {1} {2}", _
                ct, cur, tempPercent))
        End If

        ' The weight is the step from the previous cumulative value: "0.5,0.8,1.0" gives size 1 =
        ' 0.5, size 2 = 0.3, size 3 = 0.2.
        Dim nextItemPercent = tempPercent - cur

        cur = tempPercent
        wsfDict.Add(size, nextItemPercent)

        size += 1
    Next

    ct.WaybillSizeFractions = wsfDict
End Sub

''' <summary>
''' An unrecognised behaviour name leaves the current setting unchanged without raising an error;
''' the private-owner parser below works the same way.
''' </summary>
Private Sub ParseRailroadRoutingBehaviour(line As String, ct As CarType)
    Dim behaviour As RoutingBehaviour
    If [Enum].TryParse(Of RoutingBehaviour)(line.Split("="c)(1), behaviour) Then
        ct.RailroadRoutingBehaviour = behaviour
    End If
End Sub

Private Sub ParsePrivateRoutingBehaviour(line As String, ct As CarType)
    Dim behaviour As RoutingBehaviour
    If [Enum].TryParse(Of RoutingBehaviour)(line.Split("="c)(1), behaviour) Then
        ct.PrivateRoutingBehaviour = behaviour
    End If
End Sub

Private Sub ParseMinLoadDistance(line As String, ct As CarType)
    ct.MinLoadDistance = CDbl(line.Split("="c)(1))
End Sub

Private Sub ParseMaxLoadDistance(line As String, ct As CarType)
    ct.MaxLoadDistance = CDbl(line.Split("="c)(1))
End Sub

Private Sub ParseOriginAreaDistance(line As String, ct As CarType)
    ct.OriginAreaDistance = CDbl(line.Split("="c)(1))
End Sub

Private Sub ParseMaxEmptyDistance(line As String, ct As CarType)
    ct.MaxEmptyDistance = CDbl(line.Split("="c)(1))
End Sub

Private Sub ParseProbReturnToOrigin(line As String, ct As CarType)
    ct.ProbReturnToOrigin = CDbl(line.Split("="c)(1))
End Sub

Private Sub ParseUseReportingMarks(line As String, ct As CarType)
    Dim s As String = line.Split("="c)(1)
    ' Only "yes" in any case gives True; every other value, including "true", gives False.
    ct.UseMarksForRouting = (s.ToLower = "yes")
End Sub

Private Sub ParseCreateable(line As String, ct As CarType)
    Dim s As String = line.Split("="c)(1)
    ' Anything other than "false" in any case gives True, so "no" or "0" still marks the type as
    ' createable.
    ct.IsCreateable = (s.ToLower <> "false")
End Sub

Private Sub ParseRailroadOptionalLine(line As String, rr As Railroad)
    If line.StartsWith("Tags") Then
        ParseRailroadTags(line, rr)
    ElseIf line.StartsWith("ConnectingRRs") Then
        ParseConnectingRRs(line, rr)
    ElseIf line.StartsWith("ShortlineGroup") Then
        ParseShortlineGroup(line, rr)
    End If
End Sub

''' <summary>
''' Tags are combined like car behaviours: colon-separated names OR-ed together, with unknown names
''' dropped.
''' </summary>
Private Sub ParseRailroadTags(line As String, rr As Railroad)
    Dim tokens() As String = line.Split("="c)(1).Split(":"c)
    Dim tags As RailroadTags = RailroadTags.None
    For Each t As String In tokens
        Dim tag As RailroadTags
        If [Enum].TryParse(Of RailroadTags)(t, tag) Then
            tags = tags Or tag
        End If
    Next

    rr.Tags = tags
End Sub

Private Sub ParseConnectingRRs(line As String, rr As Railroad)
    ' Clearing first makes a repeated ConnectingRRs line replace the earlier list rather than add
    ' to it.
    rr.ConnectingRRStrings.Clear()
    rr.ConnectingRRStrings.AddRange(line.Split("="c)(1).Split(":"c))
End Sub

Private Sub ParseShortlineGroup(line As String, rr As Railroad)
    rr.ShortlineGroup = line.Split("="c)(1)
End Sub

''' <summary>
''' The first pass makes one routing group per distinct mark named in any ConnectingRRs list and
''' seeds it with the railroad whose own mark matches; the second pass adds each listing railroad to
''' the group of every mark it lists. For example, if R2 lists "AA" and R1's mark is AA, group AA
''' holds R1 and R2, and both record it.
''' </summary>
Private Sub LinkConnectingRRs()
    Dim primaryMarks As New HashSet(Of String)
    For Each rr In GameData.Railroads.Values
        For Each s In rr.ConnectingRRStrings
            ' The HashSet ensures a mark listed by several railroads still produces a single
            ' group.
            primaryMarks.Add(s)
        Next
    Next

    ' Create a routing group to represent each primary mark
    ' Base railroad: the Railroad object whose primary mark matches
    ' the connecting RR reporting mark
    Dim primarymarkToRRG As New Dictionary(Of String, RailroadRoutingGroup)
    For Each s In primaryMarks
        Dim rrg As New RailroadRoutingGroup With {
            .Name = s
        }
        primarymarkToRRG(s) = rrg

        For Each rr In GameData.Railroads.Values
            ' Only the first matching railroad in dictionary order is taken as the group's base
            ' railroad.
            If rr.Mark.Mark = s Then
                rrg.Add(rr)
                rr.ConnectingRRRoutingGroups.Add(rrg)
                Exit For
            End If
        Next
        ' A listed mark that no loaded railroad carries stops loading with an exception.
        If rrg.Count = 0 Then
            Throw New Exception("Could not find primary RR for connecting RR group: " & s)
        End If
    Next

    For Each rr In GameData.Railroads.Values
        For Each s In rr.ConnectingRRStrings
            ' This lookup always finds a group, because the first pass created one for every
            ' string in every list.
            Dim rrg = primarymarkToRRG(s)
            rrg.Add(rr)
            rr.ConnectingRRRoutingGroups.Add(rrg)
        Next
    Next
End Sub

#End Region

End Module
