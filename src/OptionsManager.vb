''' <summary>
''' Holds the user options. A fixed table of definitions gives each option a name, display text,
''' type and default, and the constructor turns these into a name list, a definition lookup and a
''' dictionary of current typed values. Text arriving from the options file or from SetOption passes
''' through ConvertOption, which falls back to the default when the text is not accepted. Typed
''' getters check the declared type before returning. OutputOptions writes the current values in
''' tab-separated form behind a version header, the layout ParseOptions reads.
''' </summary>
Public Class OptionsManager

    Public Const TYPE_STRING As String = "String"
    Public Const TYPE_BOOL As String = "Bool"
    Public Const TYPE_FLOAT As String = "Float"
    Public Const TYPE_INT As String = "Int"
    Public Const BOOL_TRUE As String = "True"
    Public Const BOOL_FALSE As String = "False"

    Public Const OptionsFormatVersion As String = "3.0"

    Private logger As FYMLogger

    ''' <summary>
    ''' Definition order is the order OutputOptions writes; each name must be unique, since the
    ''' constructor adds it as a dictionary key.
    ''' </summary>
    Private options_data_arr As OptionData() = {New OptionData("Username", "Username", TYPE_STRING, "TrainFan", Nothing),
                                                New OptionData("ShowTextOnMouseOver", "Display car information on mouse over (F5)", TYPE_BOOL, BOOL_TRUE, Nothing),
                                                New OptionData("EnableRRSounds", "Enable railroad sound effects (F6)", TYPE_BOOL, BOOL_TRUE, Nothing),
                                                New OptionData("ShowChatOnMap", "Display chat text on map (F7)", TYPE_BOOL, BOOL_TRUE, Nothing),
                                                New OptionData("ShowGameplayMessages", "Display train running messages in chat (F8)", TYPE_BOOL, BOOL_TRUE, Nothing),
                                                New OptionData("EnableIMCranes", "Use intermodal cranes (F11)", TYPE_BOOL, BOOL_TRUE, Nothing),
                                                New OptionData("EnableFlashSelected", "Flash car selected indicator (F12)", TYPE_BOOL, BOOL_TRUE, Nothing),
                                                New OptionData("EnableSound", "Enable sound", TYPE_BOOL, BOOL_TRUE, Nothing),
                                                New OptionData("ReverseSpeed", "Reverse train at", TYPE_FLOAT, "0.5", Nothing),
                                                New OptionData("PlayerChatColor", "My chat colour", TYPE_INT, "-1", Nothing),
                                                New OptionData("EnableVoiceOnSelect", "Enable voice hints on car/track select", TYPE_BOOL, BOOL_FALSE, Nothing),
                                                New OptionData("ShowLoginPopup", "Display popup when players log on", TYPE_BOOL, BOOL_TRUE, Nothing),
                                                New OptionData("MyMapsOpens", "Selecting from 'My Maps' opens map immediately", TYPE_BOOL, BOOL_FALSE, Nothing),
                                                New OptionData("UseChatBG", "Display gray background behind chat in map (Y)", TYPE_BOOL, BOOL_FALSE, Nothing),
                                                New OptionData("ShowCommonLeg", "Show common leg of switches (Q)", TYPE_BOOL, BOOL_FALSE, Nothing),
                                                New OptionData("ShowSidingsAllFilters", "Show siding numbers in all filters", TYPE_BOOL, BOOL_FALSE, Nothing),
                                                New OptionData("NewTrainOpensTrainInfo", "Open train information for newly created trains", TYPE_BOOL, BOOL_TRUE, Nothing),
                                                New OptionData("UseManualUnload", "Only (un)load cars after pressing Ctrl-L (Alt-ScrLk)", TYPE_BOOL, BOOL_FALSE, Nothing),
                                                New OptionData("LoadTimeFactor", "Manual load/unload time delay factor (x30s)", TYPE_FLOAT, "1.0", Nothing),
                                                New OptionData("CarSelectRadius", "Mouse selection radius for cars", TYPE_FLOAT, "5.0", Nothing),
                                                New OptionData("SwitchSelectRadius", "Mouse selection radius for switches", TYPE_FLOAT, "12.0", Nothing),
                                                New OptionData("TrainInfoPausesGame", "Pause while train information window is open", TYPE_BOOL, BOOL_TRUE, Nothing),
                                                New OptionData("MinimizePausesGame", "Pause while FYM is minimized", TYPE_BOOL, BOOL_TRUE, Nothing),
                                                New OptionData("EnterAt60MPH", "Mainline trains enter map at 60mph", TYPE_BOOL, BOOL_FALSE, Nothing),
                                                New OptionData("ShowBlocksDefault", "Show block data for trains by default", TYPE_BOOL, BOOL_TRUE, Nothing),
                                                New OptionData("ShowFuelMilesTravelled", "Show loco miles travelled, not miles remaining", TYPE_BOOL, BOOL_FALSE, Nothing),
                                                New OptionData("LastVersionRun", "", TYPE_STRING, "", Nothing)}

    ''' <summary>
    ''' Keeps names in definition order for output, while options_data and options_settings serve
    ''' lookups by name.
    ''' </summary>
    Private options_names As List(Of String) = New List(Of String)
    Private options_data As Dictionary(Of String, OptionData) = New Dictionary(Of String, OptionData)

    ''' <summary>
    ''' Stored values are boxed String, Boolean, Integer or Double, matching the declared type.
    ''' </summary>
    Private options_settings As Dictionary(Of String, Object) = New Dictionary(Of String, Object)

    Public Sub New(logger As FYMLogger)
        Me.logger = logger
        'Populate options lists
        For Each option_data As OptionData In options_data_arr
            options_names.Add(option_data.name)
            options_data.Add(option_data.name, option_data)
            ' Defaults pass through the same conversion as loaded values, so every option has a
            ' typed value before any file is read.
            options_settings.Add(option_data.name, ConvertOption(option_data.defaultValue, option_data))
        Next
    End Sub

    Public Sub SetOption(optionName As String, optionValue As Object)
        If Not options_names.Contains(optionName) Then
            logger.Log(Me, $"Ignoring unknown option '{optionName}'")
        Else
            logger.Log(Me, $"Setting option '{optionName}' to '{optionValue}'")

            ' Values are first turned into text with CStr; text that fails conversion leaves the
            ' option at its default, not its previous value.
            options_settings(optionName) = ConvertOption(CStr(optionValue), options_data(optionName))
        End If
    End Sub

    Public Function [Option](optionName As String) As Object
        ' An unknown name throws KeyNotFoundException here, unlike SetOption, which only logs it.
        Return options_settings(optionName)
    End Function

    Public Function StringOption(optionName As String) As String
        ' A name missing from options_data throws KeyNotFoundException before the type check; a
        ' type mismatch throws instead of converting.
        If Me.options_data(optionName).optionType = TYPE_STRING Then
            Return options_settings(optionName)
        End If
        Throw New Exception("Option " & optionName & " is not a string-type option.")
    End Function
    Public Function BooleanOption(optionName As String) As Boolean
        If Me.options_data(optionName).optionType = TYPE_BOOL Then
            Return options_settings(optionName)
        End If
        Throw New Exception("Option " & optionName & " is not a bool-type option.")
    End Function
    Public Function IntegerOption(optionName As String) As Integer
        If Me.options_data(optionName).optionType = TYPE_INT Then
            Return options_settings(optionName)
        End If
        Throw New Exception("Option " & optionName & " is not a int-type option.")
    End Function
    Public Function FloatOption(optionName As String) As Single
        If Me.options_data(optionName).optionType = TYPE_FLOAT Then
            ' Float options are stored as Double and narrowed to Single on return.
            Return options_settings(optionName)
        End If
        Throw New Exception("Option " & optionName & " is not a float-type option.")
    End Function

    Public Sub ParseOptions(optionsFileLines As List(Of String))
        Dim splitLine As String()
        Dim key As String
        Dim value As String

        For Each line In optionsFileLines
            ' Each line is key, tab, value; lines without a tab are skipped and fields after the
            ' second are ignored. The Version header written by OutputOptions is not an option
            ' name, so it is logged and skipped.
            splitLine = line.Split(New String() {vbTab}, StringSplitOptions.None)
            If splitLine.Length < 2 Then
                Continue For 'Invalid line
            End If
            key = splitLine(0).Trim
            value = splitLine(1).Trim

            If Not options_names.Contains(key) Then
                logger.Log(Me, $"Ignoring unknown option '{key}'")
                Continue For
            End If

            ' SetOption repeats the name check, so this path never reaches its unknown-option
            ' branch.
            SetOption(key, value)
        Next
    End Sub

    Public Function OutputOptions() As List(Of String)
        Dim output_list As List(Of String) = New List(Of String)

        output_list.Add($"Version{vbTab}{OptionsFormatVersion}")

        For Each option_name As String In options_names
            ' Boolean values print as True or False, matching BOOL_TRUE and BOOL_FALSE, so a
            ' written file reads back to the same values.
            output_list.Add(option_name & vbTab & options_settings(option_name).ToString)
        Next

        Return output_list
    End Function

    Public Function ConvertOption(value As String, option_data As OptionData) As Object
        'Trim the value, and use the default if it's an invalid value
        value = value.Trim

        ' When a definition lists valid settings, any other text is replaced by the default before
        ' conversion.
        If option_data.validSettings.Count > 0 Then
            If Not option_data.validSettings.Contains(value) Then
                value = option_data.defaultValue
            End If
        End If

        'Now convert the value
        Try
            Select Case option_data.optionType
                Case TYPE_STRING
                    Return value
                Case TYPE_BOOL

                    ' Only the exact, case-sensitive text True or False is accepted; yes, for
                    ' example, raises InvalidCastException and falls back to the default.
                    If value = BOOL_TRUE Then
                        Return True
                    ElseIf value = BOOL_FALSE Then
                        Return False
                    Else
                        Throw New InvalidCastException($"Cannot convert '{value}' to Boolean")
                    End If

                Case TYPE_INT
                    ' CInt rounds fractional text, so "2.5" becomes 2. Out-of-range text raises
                    ' OverflowException, which also falls back to the default below.
                    Return CInt(value)
                Case TYPE_FLOAT
                    ' Text that is not a number, such as abc for ReverseSpeed, makes CDbl raise
                    ' InvalidCastException, so the default 0.5 is stored.
                    Return CDbl(value)
                ' Types outside the four constants keep the trimmed text unchanged.
                Case Else
                    Return value
            End Select
        Catch ex As Exception When TypeOf ex Is InvalidCastException OrElse TypeOf ex Is OverflowException
            ' Only cast and overflow failures are caught; the default text is converted again
            ' through the same path.
            Return ConvertOption(option_data.defaultValue, option_data)
        End Try
    End Function

    Public Function GetOptionDisplayText(optionName As String) As String
        ' LastVersionRun has an empty display text.
        Return options_data(optionName).displayText
    End Function

    Public Function GetOptionType(optionName As String) As String
        ' Returns one of the TYPE_ constants for a defined option; an unknown name throws
        ' KeyNotFoundException.
        Return options_data(optionName).optionType
    End Function
End Class
