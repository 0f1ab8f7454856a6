' Runs the main MDI window of a yard map editor and holds the shared state that its child windows
' read. On load it fixes the number culture, checks a fixed expiry cutoff and reads command-line
' switches. It then builds the data paths and logger, reads the header, car-type and options
' files, and connects chat and FTP unless started offline. Almost every button, checkbox and combo
' handler only sets a Public Shared flag or value, then sets fformmapdesign.isInFocus; the flags
' are left set for other code to act on, and most are never cleared here. Key, preview-key,
' mouse-down and wheel handlers are attached to every child control, so keystrokes reach the map
' window while isInFocus is True and reach the clicked control once a mouse-down has cleared it.
' Most track commands first require a yard to be open (iyardref not 0) and a track to be selected
' (MapMake.SelectedTrackID above 0).
Imports ElroBex
Imports System.Threading
Imports System.IO
Imports System.Net
Imports System.Globalization
Imports FluentFTP
Imports FYMChat

Namespace Global.SelsaNix

''' <summary>
''' Nearly all state is Shared, so every instance of this form, and any other class, sees the same
''' flags and the same map window reference.
''' </summary>
Public Class Form1
    'Defining the Form as Globally available
    Public Shared MainWindowForm As New Form1
    'Defining a global variable for the Yard
    Public Shared yardNumber As Integer = 9999
    'Declaring global track control and feedback variables
    Public Shared bolhidetrack As Boolean = False
    ''' <summary>
    ''' Each of these mirrors one track-attribute checkbox through its CheckedChanged handler;
    ''' bolhidetrack follows HideAllCheckBox and bolhidetrk follows HideCheckBox, two separate
    ''' flags.
    ''' </summary>
    Public Shared bolmainline As Boolean = False
    Public Shared bolloader As Boolean = False
    Public Shared bolunload As Boolean = False
    Public Shared bolwash As Boolean = False
    Public Shared bolfuel As Boolean = False
    Public Shared bolinspect As Boolean = False
    Public Shared bolrepair As Boolean = False
    Public Shared bolhump As Boolean = False
    Public Shared bolhidetrk As Boolean = False
    Public Shared bolcross As Boolean = False
    Public Shared bolretard As Boolean = False
    Public Shared boltable As Boolean = False
    ''' <summary>
    ''' The four TrackA to TrackD buttons set these to True; nothing in this class sets them back to
    ''' False.
    ''' </summary>
    Public Shared bolAline As Boolean = False
    Public Shared bolBline As Boolean = False
    Public Shared bolCline As Boolean = False
    Public Shared bolDline As Boolean = False
    ''' <summary>
    ''' Replaced by InitializeClient whenever the current client is not connected; it stays Nothing
    ''' after a connection timeout or in offline mode, and the chat handlers check for that.
    ''' </summary>
    Public Shared chatClient As FYMChat.ChatClient
    ''' <summary>
    ''' Set True only after the ChatClient constructor returns without a timeout, and False when it
    ''' times out.
    ''' </summary>
    Public Shared isChatConnected As Boolean
    Public Shared cChatcolor As System.Drawing.Color
    ''' <summary>
    ''' Request flags raised by toolbox buttons for the map window to act on.
    ''' </summary>
    Public Shared boldelete As Boolean = False
    Public Shared bolsave As Boolean = False
    Public Shared bolset As Boolean = False
    ''' <summary>
    ''' When True, ExitCheckBox_CheckedChanged zeroes iexiterror after choosing a case, so a
    ''' duplicate or zero exit number produces no error code, although bolexit still stays False.
    ''' </summary>
    Public Shared boldisableerror As Boolean = False
    Public Shared bolremoveexit As Boolean = False
    Public Shared bolsidenumber As Boolean = False
    Public Shared boldispchat As Boolean = False
    Public Shared bolresetchat As Boolean = False
    Public Shared bolnewmessage As Boolean = False
    Public Shared itimeout As Integer = 20000 '//time to show chat before it fades
    Public Shared bolcopy As Boolean = False
    Public Shared bolcopyto As Boolean = False
    Public Shared bolresetvals As Boolean = False
    ''' <summary>
    ''' Starts at 30, the same value that index 3 of i_sl gives when Form1_Load selects index 3 in
    ''' SwitchLengthComboBox.
    ''' </summary>
    Public Shared iswtlth As Integer = 30
    Public Shared bolxop As Boolean = False
    Public Shared bolLinear As Boolean = False
    Public Shared bolcurve As Boolean = False
    Public Shared bolswap As Boolean = False
    Public Shared boln1bt As Boolean = False
    Public Shared boln2bt As Boolean = False
    Public Shared boln3bt As Boolean = False
    Public Shared boln4bt As Boolean = False
    Public Shared bolnodopaint As Boolean = False
    ''' <summary>
    ''' Set by the check buttons, each of which needs only an open yard and no selected track.
    ''' </summary>
    Public Shared FlagCheckDeadEndTracks As Boolean = False
    Public Shared FlagCheckSwitchLengths As Boolean = False
    Public Shared FlagCheckSwitchOperation As Boolean = False
    Public Shared FlagCheckSectionLength As Boolean = False
    Public Shared FlagDisplaySwitches As Boolean = False
    ''' <summary>
    ''' Toggled by VFYMButton together with FlagDisplaySwitches; after every click the two hold
    ''' opposite values.
    ''' </summary>
    Public Shared bolmapdesign As Boolean = True
    Public Shared strtexttype() As String
    ''' <summary>
    ''' Nine scale factors listed in RLinComboBox in this order; index 4 holds 1, which Form1_Load
    ''' selects, so ifact starts at 1.
    ''' </summary>
    Public Shared icombofact As Single() = {0.2, 0.25, 0.33, 0.5, 1, 2, 3, 4, 5}
    Public Shared bolcopyfwd As Boolean = False
    Public Shared bolcopyrear As Boolean = False
    ''' <summary>
    ''' Six switch lengths shown in SwitchLengthComboBox; the selected index maps straight to
    ''' iswtlth, e.g. index 5 gives 40.
    ''' </summary>
    Public Shared i_sl As Integer() = {15, 20, 25, 30, 35, 40}
    Public Shared keyb As Microsoft.DirectX.DirectInput.Device
    ''' <summary>
    ''' Both arrays hold indices 0 to 99, one per entry of ExitNumberComboBox and
    ''' SidingNumberComboBox; iexitindex(n) = 1 marks exit number n as already given to a track.
    ''' </summary>
    Public Shared iexitindex() As Integer
    Public Shared isideindex() As Integer
    Public Shared inewexit As Integer
    Public Shared bolexit As Boolean
    Public Shared strmaptext As String
    Public Shared itextfont As Integer
    Public Shared iexiterror As Integer
    Public Shared isidenum As Integer
    Public Shared bolholdoff As Boolean = False
    Public Shared ilastclick As Integer = 0
    ''' <summary>
    ''' Six wait steps listed in GrowShrinkComboBox; Form1_Load selects index 3, so rtimewt starts
    ''' at 0.5.
    ''' </summary>
    Public Shared rtimewait As Single() = {0.1, 0.25, 0.33, 0.5, 0.75, 1.0}
    Public Shared strusername As String
    Public Shared bolmapopen As Boolean = False
    Public Shared playerChatColor As Integer
    Public Shared boloffline As Boolean = False
    Public Shared bolcarcheck As Boolean = False
    Public Shared FlagFindSidingsForCar As Boolean = False
    Public Shared sTextMessage As String()
    ''' <summary>
    ''' Local path that the last help file download was written to.
    ''' </summary>
    Public Shared strfiledownto As String = Nothing
    ''' <summary>
    ''' Five slots, indices 0 to 4, allotted by Form1_Load together with sTextMessage.
    ''' </summary>
    Public Shared cOnMapColour As Color()
    Public Shared inummess As Integer
    Public Shared chatClientWindow As ChatWindow
    Public Shared bolfymview As Boolean = True
    Public Shared bolmim As Boolean = False
    Private Const strchatserver As String = "yardserver.example"
    Private Const strchatpassword As String = "<CHAT_PASSWORD>"
    Public Shared ftpServerAddress As String = "ftp://yardserver.example"
    Public Shared ftpServerCreds As New NetworkCredential("<FTP_USER>", "<FTP_PASSWORD>")
    ''' <summary>
    ''' Created with the type but does not connect until Form1_Load calls AutoConnect, and that call
    ''' is skipped in offline mode.
    ''' </summary>
    Public Shared ftpClient As New FtpClient(ftpServerAddress, ftpServerCreds)
    ''' <summary>
    ''' Replaced in Form1_Load by the shared ElroBex.GameData logger once the log directory exists.
    ''' </summary>
    Public Shared Logger As New ElroBex.FYMLogger(Nothing, "FYMLog")


    ''' <summary>
    ''' Yard number taken from the numeric part of the opened .yrd file name; 0 means no yard is
    ''' open, and most handlers return at once in that case.
    ''' </summary>
    Public Shared iyardref As Integer

    ''' <summary>
    ''' Declared without a type, so it is an Object compared by late binding; it starts as Nothing,
    ''' which compares as 0, and afterwards holds the number of the yard whose map window is open.
    ''' </summary>
    Public Shared intMapLoaded
    Public Shared bolbutton1 As Boolean
    Public Shared nocars As Integer
    Public Shared intcarconstants As Integer()
    Public Shared strcarconstants As String()
    Public Shared WithEvents fformmapdesign As MapMake
    Dim WithEvents NewMapDialog As NewMap
    Private WithEvents fformcars As CarForm
    ''' <summary>
    ''' True unless "-O" was passed, and after startup it reflects whether the FTP client actually
    ''' connected.
    ''' </summary>
    Dim bolinternet As Boolean
    Public Shared yardName As String
    ''' <summary>
    ''' strheader holds the lines of FYMHeader.ini after its first line; inthead is the index of the
    ''' last stored line.
    ''' </summary>
    Dim strheader As String()
    Dim inthead As Integer
    Public Shared bolstart As Boolean
    Public Shared bolfinish As Boolean
    Public Shared bolleft As Boolean
    Public Shared bolright As Boolean
    Public Shared bolaclick As Boolean
    ''' <summary>
    ''' Pending copy direction, 1 to 8 clockwise from up, set by the eight direction buttons;
    ''' DisableTrackCopyButtons resets it to 0.
    ''' </summary>
    Public Shared iclick As Integer
    ''' <summary>
    ''' Copy direction chosen when copy mode starts: 0 from the backward button, 1 from StartCopy.
    ''' </summary>
    Public Shared idirc As Integer
    Public Shared ilastslope As Integer
    Public Shared bollhs As Boolean
    Public Shared bolrhs As Boolean
    Public Shared bollhx As Boolean
    Public Shared bolrhx As Boolean
    Public Shared ihisref As Integer
    Public Shared versionMajor As Integer
    Public Shared versionMinor As Integer
    Public Shared versionHotfix As Integer
    Public Shared versionString As String
    Public Shared datestring As DateTime
    Public Shared ikeep As Integer
    Public Shared ifact As Single
    ''' <summary>
    ''' True while the map window is minimized through MinimizeButton; while it is True the Edit YRD
    ''' menu item stays disabled.
    ''' </summary>
    Dim bolimhere As Boolean = False
    Public Shared bolgrow As Boolean
    Public Shared bolsmall As Boolean
    Public Shared rtimewt As Single
    Public Shared ibodge As Integer
    Public Shared bolelectric As Boolean
    Public Shared boltlead As Boolean
    Public Shared gameDataPaths As ElroBex.GameDataPaths

    ''' <summary>
    ''' One mapspec window shared by the Map Spec and Hotkeys menu items, reused while it is not
    ''' disposed.
    ''' </summary>
    Private WithEvents f11 As mapspec
    ''' <summary>
    ''' Filled from today's date in Form1_Load and later written into the FVer line of new project
    ''' files.
    ''' </summary>
    Private iday As Integer
    Private imonth As Integer
    Private iyear As Integer
    ''' <summary>
    ''' Set from the "-W" command-line switch.
    ''' </summary>
    Public Shared ioffset As Integer
    Public Shared imimnum As Integer
    ''' <summary>
    ''' Set from the "-OFF:" command-line switch; stays 0 when the switch is absent.
    ''' </summary>
    Public Shared lineoffset As Integer


    ''' <summary>
    ''' Closes the open map window first so its closing code runs; End then stops the process at
    ''' once, without the normal closing events of the other windows.
    ''' </summary>
    Private Sub QuitToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles QuitToolStripMenuItem.Click
        If intMapLoaded > 0 Then
            fformmapdesign.Close()
        End If
        End
    End Sub

    ''' <summary>
    ''' Packs a date into one integer with the year times 10000 on top, month times 100 in the
    ''' middle and the day in the last two digits; day 7 and month 11 add 7 + 1100 = 1107 beneath
    ''' the year part. Integers built this way compare in date order, and a year below 2000 is taken
    ''' as two-digit and gets 2000 added.
    ''' </summary>
    Private Sub AnyDateToInteger(ByVal iday As Integer, ByVal imth As Integer, ByVal iyear As Integer, ByRef i As Integer)
        If iyear < 2000 Then
            iyear += 2000
        End If
        i = iday + (imth * 100) + (iyear * 10000)
    End Sub

    ''' <summary>
    ''' Walks the control tree recursively, so controls nested inside panels or group boxes get the
    ''' same focus and key routing as top-level ones.
    ''' </summary>
    Private Sub AddClickKeypressHandler(ByVal control As Control)
        AddHandler control.MouseDown, AddressOf SpecialClickHandler
        AddHandler control.KeyDown, AddressOf SpecialKeyHandler
        AddHandler control.PreviewKeyDown, AddressOf SpecialKeyPreviewHandler
        ' Exact type match, so only plain ComboBox controls get the wheel handler that blocks
        ' scrolling while the map has focus.
        If control.GetType.Equals(GetType(ComboBox)) Then
            AddHandler control.MouseWheel, AddressOf SpecialScrollHandler
        End If
        For Each subcontrol As Control In control.Controls
            AddClickKeypressHandler(subcontrol)
        Next
    End Sub

    ''' <summary>
    ''' Order matters here: gameDataPaths must exist before logging and file reads, ReadOptions must
    ''' fill strusername and playerChatColor before the chat client is built, and SetTextTypes must
    ''' run before popcombobox reads strtexttype.
    ''' </summary>
    Private Sub Form1_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.Load

        Dim cls As New System.Globalization.CultureInfo(System.Globalization.CultureInfo.CurrentCulture.Name, True)
        ' A culture that uses a comma for decimals or a dot for grouping is swapped for en-GB, so
        ' decimal values such as 0.25 in the combo lists format and parse with a dot.
        If cls.NumberFormat.NumberDecimalSeparator = "," Or cls.NumberFormat.NumberGroupSeparator = "." Then
            System.Threading.Thread.CurrentThread.CurrentCulture = New System.Globalization.CultureInfo("en-GB", False)
        End If

        ' KeyPreview lets the form see keys before the focused control does, which
        ' SpecialKeyHandler depends on.
        Me.KeyPreview = True
        For Each subcontrol As Control In Me.Controls
            AddClickKeypressHandler(subcontrol)
        Next
        Me.KeyPreview = True
        versionMajor = My.Application.Info.Version.Major
        versionMinor = My.Application.Info.Version.Minor
        ' The assembly's Build number serves as the hotfix part of the displayed version string.
        versionHotfix = My.Application.Info.Version.Build
        versionString = String.Format("V{0}.{1}.{2}", versionMajor, versionMinor, versionHotfix)
        iday = System.DateTime.Now.Day
        imonth = System.DateTime.Now.Month
        iyear = System.DateTime.Now.Year
        If iyear < 2000 Then
            iyear += 2000
        End If
        Dim idate As Integer
        AnyDateToInteger(iday, imonth, iyear, idate)
        ' Today's packed date is compared with a fixed cutoff; once past it, the program shows
        ' error 9000 and ends before any files are read.
        If idate > 20990430 Then
            MessageBox.Show("Error 9000: " & versionString & " has expired", "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
            End
        End If
        ' Element 0 is the executable path, so the switch loop below starts at index 1; when a
        ' switch repeats, the later one wins.
        Dim strArguments() As String = Environment.GetCommandLineArgs

        Dim iNumArgs As Integer = strArguments.Length
        Dim strdatapath As String
        strdatapath = ElroBex.GameDataPaths.GetDataPath(Application.StartupPath)
        gameDataPaths = New ElroBex.GameDataPaths(New DirectoryInfo(strdatapath), New DirectoryInfo(Application.StartupPath))

        bolinternet = True
        lineoffset = 0
        If iNumArgs > 1 Then
            For i As Integer = 1 To iNumArgs - 1
                ' Exact match only: "-O" turns off both chat and FTP, while "-OFF:" falls through
                ' to its own test.
                If strArguments(i) = "-O" Then
                    boloffline = True
                    bolinternet = False
                End If
                If strArguments(i).StartsWith("-FP-") Then
                    ' "-FP-" followed by a folder replaces the data path worked out above; the
                    ' startup folder stays the same.
                    gameDataPaths = New ElroBex.GameDataPaths(New DirectoryInfo(strArguments(i).Remove(0, 4)), New DirectoryInfo(Application.StartupPath))
                End If
                If strArguments(i).StartsWith("-W") Then
                    ' The first three characters are dropped, so "-W:5" gives 5; the remainder
                    ' must convert with CInt or loading fails.
                    ioffset = CInt(strArguments(i).Remove(0, 3))
                End If
                If strArguments(i).StartsWith("-OFF:") Then
                    ' "-OFF:12" gives 12 after its five-character prefix is removed.
                    lineoffset = CInt(strArguments(i).Remove(0, 5))
                End If
            Next
        End If
        ' The subdirectories must exist before the logger is pointed at the log directory.
        gameDataPaths.CreateSubdirectories()
        ElroBex.GameData.InitLogger(gameDataPaths.LogDirPath)
        Logger = ElroBex.GameData.Logger
        Me.Text = "FYM Map Design - " & versionString
        ' Indices 0 to 99, matching the 100 entries that popcombobox adds to the exit and siding
        ' combos.
        ReDim iexitindex(99)
        ReDim isideindex(99)
        Dim strheaderfile As String = gameDataPaths.GetINIFilepath("FYMHeader.ini")
        Dim strchatfile As String = gameDataPaths.GetINIFilepath("FYMChat31.ini")
        If System.IO.File.Exists(strheaderfile) Then
            ' vbNormal clears the file's attributes, such as read-only, before the files are used.
            FileSystem.SetAttr(strheaderfile, vbNormal)
        End If
        If System.IO.File.Exists(strchatfile) Then
            FileSystem.SetAttr(strchatfile, vbNormal)
        End If
        ' ReadSetUpFile ends the program if FYMHeader.ini is missing, and it also loads the car
        ' and loco tables.
        ReadSetUpFile()
        ReadOptions()

        If bolinternet Then
            ' The chat connection is tried before FTP; only a TimeoutException is caught here and
            ' in InitializeClient, so other connection errors are not handled in this method.
            Call InitializeClient()
            If isChatConnected Then
                Call OpenChat(Me, Nothing)
                chatClient.showGameplayMessages = False

            End If
            Try
                ftpClient.AutoConnect()
                ' From here on bolinternet means "FTP connected"; chat can be connected while FTP
                ' is not.
                bolinternet = ftpClient.IsConnected

            Catch ex As TimeoutException
                bolinternet = False

            End Try
        End If
        'code to populate R-Lin factor combo box
        For i As Integer = 0 To 8
            RLinComboBox.Items.Add(icombofact(i))
        Next
        ' Setting the index raises SelectedIndexChanged, which sets ifact to icombofact(4), that
        ' is 1.
        RLinComboBox.SelectedIndex = 4

        ChatTextBox.AcceptsReturn = False
        Me.MinimizeBox = True
        ' The eight copy-direction buttons start disabled and red; this class never enables them.
        Call DisableTrackCopyButtons()
        Call SetTextTypes()
        Call popcombobox()
        ' These selections must come after popcombobox has filled the lists; through their change
        ' handlers they set iswtlth to 30 and rtimewt to 0.5.
        SwitchLengthComboBox.SelectedIndex = 3
        GrowShrinkComboBox.SelectedIndex = 3
        MIMCheckBox.Enabled = True
        ' Five message slots and five colours, indices 0 to 4, alongside the five output labels
        ' cleared below.
        ReDim sTextMessage(4)
        ReDim cOnMapColour(4)
        OutputLabel1.Text = Nothing
        OutputLabel2.Text = Nothing
        OutputLabel3.Text = Nothing
        OutputLabel4.Text = Nothing
        OutputLabel5.Text = Nothing

        Me.Width = 1280
        Me.Height = 900
    End Sub


    ''' <summary>
    ''' Keeps a client that is still connected; otherwise it unhooks the old client's reconnect
    ''' event, detaches any live chat window, builds a new client and reattaches that window, so the
    ''' open window keeps working across reconnects.
    ''' </summary>
    Protected Sub InitializeClient()
        Dim reattachChatWindow As Boolean = False
        If Not IsNothing(chatClient) Then
            If chatClient.IsConnected Then
                Return
            End If
            ' Removed before the old client is dropped, so a late event from it does not show a
            ' second disconnect message.
            RemoveHandler chatClient.UnableToReconnect, AddressOf NotifyChatServerDisconnected
            If Not IsNothing(chatClientWindow) AndAlso Not chatClientWindow.IsDisposed Then
                chatClientWindow.DetachFromClient()
            End If
            reattachChatWindow = True
            chatClient = Nothing
        End If
        ' Passing the stored ARGB value through OLE form keeps red, green and blue but drops
        ' alpha, so a half-transparent red such as &H80FF0000 becomes opaque red.
        Dim chatcolor As Integer = ColorTranslator.ToOle(Color.FromArgb(playerChatColor))
        cChatcolor = ColorTranslator.FromOle(chatcolor)
        Try
            chatClient = New ChatClient(strusername, cChatcolor, strchatserver, strchatpassword)
            isChatConnected = True
            AddHandler chatClient.UnableToReconnect, AddressOf NotifyChatServerDisconnected
            If reattachChatWindow Then
                If Not IsNothing(chatClientWindow) AndAlso Not chatClientWindow.IsDisposed Then
                    chatClientWindow.AttachToClient(chatClient)
                End If
            End If
        Catch err As TimeoutException
            ' On timeout the client is left as Nothing, so chat commands do nothing until a later
            ' call succeeds.
            MessageBox.Show("Chat could not connect to host", "Error Connecting", MessageBoxButtons.OK, MessageBoxIcon.Error)
            chatClient = Nothing
            isChatConnected = False
        End Try
    End Sub

    ''' <summary>
    ''' Does nothing without a client; otherwise it brings a live window to the front, or creates a
    ''' new MDI child window and writes the header system message into it. The message is written
    ''' only when a window is newly created.
    ''' </summary>
    Private Sub OpenChat(ByVal sender As System.Object, ByVal e As System.EventArgs)
        If chatClient IsNot Nothing Then
            If chatClientWindow IsNot Nothing Then
                If chatClientWindow.IsDisposed = False Then
                    chatClientWindow.WindowState = FormWindowState.Normal
                    chatClientWindow.BringToFront()
                Else
                    chatClientWindow = New ChatWindow(chatClient)
                    chatClientWindow.MdiParent = Me
                    chatClientWindow.Show()
                    Call systemMessage()
                End If
            Else
                chatClientWindow = New ChatWindow(chatClient)
                chatClientWindow.MdiParent = Me
                chatClientWindow.Show()
                Call systemMessage()
            End If
        End If
    End Sub


    ''' <summary>
    ''' Only informs the user; it does not change chatClient or isChatConnected.
    ''' </summary>
    Private Sub NotifyChatServerDisconnected(ByVal sender As Object, ByVal e As System.EventArgs)
        MessageBox.Show("Chat lost connection to server, and could not immediately reconnect. Will continue attempting to reconnect.", "Chat connection lost", MessageBoxButtons.OK, MessageBoxIcon.Error)
    End Sub


    ''' <summary>
    ''' One loop fills three combos from three six-element arrays, so each array needs at least six
    ''' entries. The exit and siding combos list 0 to 99, so their SelectedIndex equals the number
    ''' shown, which the exit and siding handlers use directly.
    ''' </summary>
    Private Sub popcombobox()
        For i As Integer = 0 To 5
            TrackLabelTypeComboBox.Items.Add(strtexttype(i))
            SwitchLengthComboBox.Items.Add(i_sl(i))
            GrowShrinkComboBox.Items.Add(rtimewait(i))
        Next i
        TrackLabelTypeComboBox.SelectedIndex = 0
        For i As Integer = 0 To 99
            SidingNumberComboBox.Items.Add(i)
            ExitNumberComboBox.Items.Add(i)
        Next
        ExitNumberComboBox.SelectedIndex = 0

    End Sub

    ''' <summary>
    ''' The array index is the label type code: SetTrackLabelButton stores
    ''' TrackLabelTypeComboBox.SelectedIndex as itextfont, so 0 is Building and 5 is Railroad, and
    ''' reordering these changes the codes.
    ''' </summary>
    Private Sub SetTextTypes()
        ReDim strtexttype(5)
        For i As Integer = 0 To 5

            strtexttype(0) = "Building"
            strtexttype(1) = "Track"
            strtexttype(2) = "Street"
            strtexttype(3) = "Area"
            strtexttype(4) = "City"
            strtexttype(5) = "Railroad"
        Next i
    End Sub

    ''' <summary>
    ''' Whole days from the given date to now; TimeSpan.Days truncates, so 36 hours gives 1, a
    ''' future date gives a negative count and an invalid date makes the DateTime constructor throw.
    ''' </summary>
    Private Sub CalcDateDifference(ByVal iy As Integer, ByVal im As Integer, ByVal id As Integer, ByRef diffindays As Integer)
        Dim exstartdate As DateTime = New DateTime(iy, im, id)
        Dim nowdate As DateTime = DateTime.Now
        Dim diffdate As New TimeSpan(nowdate.Ticks - exstartdate.Ticks)
        diffindays = diffdate.Days
    End Sub

    ''' <summary>
    ''' Unzips FYMOptions.zip into one string and reads only the user name and chat colour. Two
    ''' layouts are accepted, and any later field left unset keeps its previous value.
    ''' </summary>
    Private Sub ReadOptions()
        ' open file and read blocks
        Dim fname As String = gameDataPaths.GetINIFilepath("FYMOptions.zip")
        Dim fileContent As String = Nothing
        FYMFileZip.FYMZip.UnZipFiletoString(fname, fileContent)
        ' Splitting on the carriage return of each CRLF leaves a leading line feed on every line
        ' after the first, which is why each value below is trimmed before use.
        Dim lines As New List(Of String)(fileContent.Split(CChar(vbCrLf)))

        If lines(0) = "2.5" Or lines(0) = "2,5" Then
            '' old format, fixed order
            strusername = lines(1).Trim
            playerChatColor = CInt(lines(11).Trim)
        Else
            ' new format
            Dim verstring As String = lines(0).Split(New Char() {CChar(vbTab)})(1)
            Dim majorversion As Integer = CInt(verstring.Split(CChar("."))(0))
            If majorversion >= 3 Then
                ' Lines with fewer than two tab-separated columns are skipped; unknown keys are
                ' ignored, and a key that occurs again overwrites the earlier value.
                For Each line As String In lines
                    Dim cols As String() = line.Split(New Char() {CChar(vbTab)})
                    If cols.Length < 2 Then
                        Continue For
                    End If
                    Dim keyName As String = cols(0).Trim
                    Dim value As String = cols(1).Trim
                    If keyName = "Username" Then
                        strusername = value

                    ElseIf keyName = "PlayerChatColor" Then
                        ' The colour is stored as an integer ARGB value; text that does not
                        ' convert makes CInt throw.
                        playerChatColor = CInt(value)
                    End If
                Next
            Else
                Throw New ArgumentException(String.Format("Unknown options file version descriptor: {0}", lines(0)))
            End If
        End If
    End Sub

    ''' <summary>
    ''' Writes a fixed banner, then every header line except the Version=, Message= and Beta=
    ''' entries. Each "=" becomes a space and "~" starts a new row, so "News=first~second" shows as
    ''' "News first" and "second".
    ''' </summary>
    Private Sub systemMessage()
        chatClientWindow.AddRawTextToHistory("                                    WELCOME TO FREIGHT YARD MANAGER", Color.Gold)
        chatClientWindow.AddRawTextToHistory("                                    (c) Alex Morgan and the FYM Management Group", Color.LightBlue)
        chatClientWindow.AddRawTextToHistory("###################          SYSTEM MESSAGE          ###################", Color.SkyBlue)
        ' Starts at index 1, so strheader(0), the second line of the file, is not shown.
        For i As Integer = 1 To inthead
            If (Not strheader(i).StartsWith("Version=")) And (Not strheader(i).StartsWith("Message=")) And (Not strheader(i).StartsWith("Beta=")) Then
                ' Rewrites the stored header line itself, so the array no longer holds the
                ' original "key=value" text afterwards.
                strheader(i) = strheader(i).Replace("=", " ")

                Dim iRows = strheader(i).Split(New Char() {"~"c})
                For Each Line In iRows
                    chatClientWindow.AddRawTextToHistory(Line, Color.AliceBlue)
                Next
            End If
        Next i
        chatClientWindow.AddRawTextToHistory("###################          SYSTEM MESSAGE          ###################" + Environment.NewLine, Color.SkyBlue)
        chatClientWindow.NotifyHeaderSet()
    End Sub


    ''' <summary>
    ''' Reads FYMHeader.ini into strheader, ending the program with error 9002 if it is missing,
    ''' then loads the car types. The file's first line is read into strholder and not stored.
    ''' </summary>
    Private Sub ReadSetUpFile()
        Dim strheaderpath As String = gameDataPaths.GetINIFilepath("FYMHeader.ini")
        If Not System.IO.File.Exists(strheaderpath) Then
            MessageBox.Show("Error 9002: Cannot find file FYMHeader.ini ... SelsaNix terminating." & Environment.NewLine & "Check installation of FYM, Or contact System Development Team.", "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
            End
        End If
        Dim fsheader As New FileStream(strheaderpath, FileMode.Open, FileAccess.Read)
        Dim strreader As New StreamReader(fsheader)
        Dim strholder As String
        ' The array starts with 51 slots and grows 50 at a time; the final ReDim Preserve trims it
        ' to inthead + 1 entries.
        Dim iLen As Integer = 50
        ReDim strheader(iLen)

        strholder = strreader.ReadLine
        Do While strreader.Peek > -1
            strheader(inthead) = strreader.ReadLine
            If strholder <> Nothing Then
                inthead += 1
                If inthead > iLen Then
                    iLen += 50
                    ReDim Preserve strheader(iLen)
                End If
            End If
        Loop
        inthead -= 1
        ReDim Preserve strheader(inthead)
        ' Closing the reader also closes the FileStream it wraps.
        strreader.Close()
        ReadCarTypes()

    End Sub


    Private Sub ReadCarTypes()
        Dim locosDataFileName = gameDataPaths.GetINIFilepath("FYMLocoCars6.ini")

        Dim carColorStrings As New Dictionary(Of Integer, String)
        Dim locoColorDataList As New List(Of ElroBex.LocoColorData)

        ' Fills the shared ElroBex.GameData car, loco and owner tables. The car colour map and
        ' loco colour list are local and are dropped on return.
        ElroBex.ConfigFileReaders.ReadLocoCars6(
            locosDataFileName, ElroBex.GameData.CarTypes, carColorStrings,
            ElroBex.GameData.LocoTypes, locoColorDataList, ElroBex.GameData.CarOwnerLookup)
    End Sub
 
    ''' <summary>
    ''' Opens a .yrd file as the yard whose number is the file name before its first dot, e.g.
    ''' "123.yrd" gives iyardref 123. A .jpg of the same name must sit beside it. A different yard
    ''' closes the open map window and creates a new one; the same yard reloads the existing window.
    ''' </summary>
    Private Sub EditYRDToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles EditYRDToolStripMenuItem.Click
        OpenFileDialog1.InitialDirectory = gameDataPaths.ConstructionDirPath
        OpenFileDialog1.Filter = "Yard Files [*.yrd]|*.yrd"
        If OpenFileDialog1.ShowDialog() = Windows.Forms.DialogResult.OK Then
            ' The exit and siding records are cleared before the image check, so they are empty
            ' even when the open is abandoned.
            ReDim iexitindex(99)
            ReDim isideindex(99)
            Dim newfilename As String
            Dim imagefilename As String
            Dim ibkslash As Integer
            ibkslash = OpenFileDialog1.FileName.ToString.LastIndexOf(IO.Path.DirectorySeparatorChar)
            newfilename = OpenFileDialog1.FileName.Remove(0, ibkslash + 1)
            Dim ifirstpos As Integer = newfilename.IndexOf(".")
            iyardref = newfilename.Substring(0, ifirstpos)
            imagefilename = IO.Path.ChangeExtension(OpenFileDialog1.FileName, "jpg")
            ' The image must share the path and base name, with only the extension changed to jpg.
            If Not System.IO.File.Exists(imagefilename) Then
                MsgBox("Cannot find image file")
                Return
            End If
            bolmapopen = True

            If intMapLoaded <> iyardref Then
                If intMapLoaded > 0 Then
                    ' The open map saves as it closes, so it must still go by its own number.
                    Dim inewyard As Integer = iyardref
                    iyardref = intMapLoaded
                    Form1.fformmapdesign.Close()
                    iyardref = inewyard
                    intMapLoaded = 0
                End If
                ' This local variable hides the Shared field of the same name; the window reaches
                ' the field only through MainWindowForm.fformmapdesign on the next line.
                Dim fformmapdesign = New MapMake
                fformmapdesign.MdiParent = Me
                fformmapdesign.WindowState = FormWindowState.Maximized
                MainWindowForm.fformmapdesign = fformmapdesign
                MainWindowForm.fformmapdesign.Show()
            Else
                If Not IsNothing(fformmapdesign) Then
                    If fformmapdesign.IsDisposed = False Then
                        fformmapdesign.WindowState = FormWindowState.Maximized
                        ' Rerunning the load handler makes the existing window reload the same
                        ' yard instead of opening a second one.
                        fformmapdesign.MapMake_Load(sender, e)
                    Else
                        Dim fformmapdesign = New MapMake
                        fformmapdesign.MdiParent = Me
                        fformmapdesign.WindowState = FormWindowState.Maximized
                        MainWindowForm.fformmapdesign = fformmapdesign
                        MainWindowForm.fformmapdesign.Show()
                    End If
                Else
                    Dim fformmapdesign = New MapMake
                    fformmapdesign.MdiParent = Me
                    fformmapdesign.WindowState = FormWindowState.Maximized
                    MainWindowForm.fformmapdesign = fformmapdesign
                    MainWindowForm.fformmapdesign.Show()
                End If
            End If
            ' Records the open yard, so opening the same number again takes the reload path.
            intMapLoaded = iyardref
        End If
    End Sub

    ''' <summary>
    ''' The NewMap dialog is expected to set yardNumber and yardName; a yardNumber still at 9999
    ''' means no project was chosen. Creates the .yrd file with three header lines and the .his file
    ''' from a resource template, and refuses when the .yrd already exists.
    ''' </summary>
    Private Sub NewYRDFileToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles NewYRDFileToolStripMenuItem.Click
        NewMapDialog = New NewMap
        NewMapDialog.ShowDialog(Me)
        If yardNumber = 9999 Then
            Exit Sub
        End If
        Dim yrdfilepath As String = gameDataPaths.GetConstructionDataFilepath(yardNumber, "yrd")
        Dim hisfilepath As String = gameDataPaths.GetConstructionDataFilepath(yardNumber, "his")
        If File.Exists(yrdfilepath) Then
            MsgBox("Project " & CStr(yardNumber) & " already exists")
            yardNumber = 9999
            Exit Sub
        End If

        Dim yrdheaders = New List(Of String)
        yrdheaders.Add(String.Format("FYM Map Editor V{0}.{1}", versionMajor, versionMinor))
        yrdheaders.Add(String.Format("Map={0}", yardName))
        ' Written as month/day/year without zero padding.
        yrdheaders.Add(String.Format("FVer={0}/{1}/{2}", imonth, iday, iyear))

        File.WriteAllLines(yrdfilepath, yrdheaders)

        ' The resource template takes the yard name as argument 0 and the user name as argument 1;
        ' WriteAllText replaces any .his file already there, since only the .yrd was checked.
        Dim hisfileContent As String = String.Format(My.Resources.EmptyHisFile, yardName, strusername)
        File.WriteAllText(hisfilepath, hisfileContent)
        MsgBox("Project " & CStr(yardNumber) & " created - please ensure image file is in" & Environment.NewLine & "Construction Folder before attempting to lay tracks")
    End Sub

    ''' <summary>
    ''' Each track-attribute checkbox copies its state into its flag, then sets isInFocus so the
    ''' next keystrokes go back to the map window.
    ''' </summary>
    Private Sub HideAllCheckBox_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles HideAllCheckBox.CheckedChanged
        If HideAllCheckBox.Checked = True Then
            bolhidetrack = True

        Else
            bolhidetrack = False

        End If
        ' SpecialClickHandler clears isInFocus on mouse-down, before this handler runs, so setting
        ' it here hands focus back to the map after the click.
        fformmapdesign.isInFocus = True
    End Sub

    Public Sub MainlineCheckBox_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MainlineCheckBox.CheckedChanged

        If MainlineCheckBox.Checked = True Then
            bolmainline = True

        Else
            bolmainline = False

        End If
        fformmapdesign.isInFocus = True
    End Sub

    Public Sub HideCheckBox_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles HideCheckBox.CheckedChanged
        If HideCheckBox.Checked = True Then
            bolhidetrk = True

        Else
            bolhidetrk = False

        End If
        fformmapdesign.isInFocus = True
    End Sub

    Public Sub Crossing_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles XingCheckBox.CheckedChanged
        If XingCheckBox.Checked = True Then
            bolcross = True

        Else
            bolcross = False

        End If
        fformmapdesign.isInFocus = True
    End Sub

    Public Sub HumpCheckBox_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles HumpCheckBox.CheckedChanged
        If HumpCheckBox.Checked = True Then
            bolhump = True

        Else
            bolhump = False

        End If
        fformmapdesign.isInFocus = True
    End Sub

    Public Sub RetardCheckBox_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles RetardCheckBox.CheckedChanged
        If RetardCheckBox.Checked = True Then
            bolretard = True

        Else
            bolretard = False

        End If
        fformmapdesign.isInFocus = True
    End Sub

    Public Sub TurntableCheckBox_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles TurntableCheckBox.CheckedChanged
        If TurntableCheckBox.Checked = True Then
            boltable = True

        Else
            boltable = False

        End If
        fformmapdesign.isInFocus = True
    End Sub


    Public Sub FuelCheckBox_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles FuelCheckBox.CheckedChanged

        If FuelCheckBox.Checked = True Then
            bolfuel = True

        Else
            bolfuel = False

        End If
        fformmapdesign.isInFocus = True
    End Sub

    Public Sub WashCheckBox_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles WashCheckBox.CheckedChanged
        If WashCheckBox.Checked = True Then
            bolwash = True

        Else
            bolwash = False

        End If
        fformmapdesign.isInFocus = True
    End Sub

    Public Sub RepairCheckBox_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles RepairCheckBox.CheckedChanged
        If RepairCheckBox.Checked = True Then
            bolrepair = True

        Else
            bolrepair = False

        End If
        fformmapdesign.isInFocus = True
    End Sub

    ''' <summary>
    ''' Load and unload siding flags are not reset by ClearTrackSettingsButton.
    ''' </summary>
    Public Sub LoadSidingCheckBox_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles LoadSidingCheckBox.CheckedChanged
        If LoadSidingCheckBox.Checked = True Then
            bolloader = True

        Else
            bolloader = False

        End If
        fformmapdesign.isInFocus = True
    End Sub

    Public Sub UnloadSidingCheckBox_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles UnloadSidingCheckBox.CheckedChanged
        If UnloadSidingCheckBox.Checked = True Then
            bolunload = True

        Else
            bolunload = False

        End If
        fformmapdesign.isInFocus = True
    End Sub

    ''' <summary>
    ''' Only raises bolAline; there is no yard or selection check here.
    ''' </summary>
    Private Sub TrackAButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles TrackAButton.Click

        bolAline = True
        fformmapdesign.isInFocus = True
    End Sub

    Private Sub TrackBButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles TrackBButton.Click

        bolBline = True
        fformmapdesign.isInFocus = True
    End Sub

    Private Sub TrackCButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles TrackCButton.Click

        bolCline = True
        fformmapdesign.isInFocus = True
    End Sub

    Private Sub TrackDButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles TrackDButton.Click
        bolDline = True
        fformmapdesign.isInFocus = True
    End Sub

    ''' <summary>
    ''' Ignored when no yard is open or no track is selected; the same two checks guard most track
    ''' commands below.
    ''' </summary>
    Private Sub TrackDeleteButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles TrackDeleteButton.Click
        If iyardref = 0 Then
            Exit Sub
        End If
        If MapMake.SelectedTrackID <= 0 Then
            Exit Sub
        End If
        boldelete = True
        fformmapdesign.isInFocus = True
    End Sub

    ''' <summary>
    ''' Unlike most commands, saving has no yard or selection check.
    ''' </summary>
    Private Sub SaveButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles SaveButton.Click
        bolsave = True
        fformmapdesign.isInFocus = True
    End Sub

    ''' <summary>
    ''' Captures the label text and type index at click time; later edits in the text box are not
    ''' seen until the button is clicked again.
    ''' </summary>
    Private Sub SetTrackLabelButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles SetTrackLabelButton.Click
        bolset = True
        strmaptext = TrackLabelTextBox.Text
        itextfont = TrackLabelTypeComboBox.SelectedIndex
        fformmapdesign.isInFocus = True
    End Sub

    ''' <summary>
    ''' Unchecking frees the exit number held by the selected track and raises bolremoveexit.
    ''' Checking asks for the number chosen in ExitNumberComboBox. A free number above 0 is reserved
    ''' and sets bolexit. A number already taken gives iexiterror 1, and 0 gives iexiterror 2.
    ''' Setting Checked in code also runs this handler.
    ''' </summary>
    Public Sub ExitCheckBox_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ExitCheckBox.CheckedChanged
        If iyardref = 0 Then
            Exit Sub
        End If
        If MapMake.SelectedTrackID <= 0 Then
            Exit Sub
        End If
        If ExitCheckBox.Checked = False Then
            If MapMake.intExit(MapMake.SelectedTrackID) > 0 Then
                iexitindex(MapMake.intExit(MapMake.SelectedTrackID)) = 0
                bolremoveexit = True
            End If
        Else
            iexiterror = 0
            inewexit = ExitNumberComboBox.SelectedIndex
            ' Example: choosing 5 while iexitindex(5) is 0 reserves it; asking for 5 again before
            ' it is freed falls to the next branch and gives error 1.
            If iexitindex(inewexit) = 0 And inewexit > 0 Then
                bolexit = True
                iexitindex(inewexit) = 1

            ElseIf iexitindex(inewexit) = 1 Then
                bolexit = False
                iexiterror = 1
            ElseIf inewexit = 0 Then
                bolexit = False
                iexiterror = 2
            End If
            If boldisableerror = True Then
                iexiterror = 0
            End If
        End If
        fformmapdesign.isInFocus = True
    End Sub


    ''' <summary>
    ''' The selected index is the siding number, 0 to 99. This handler does not set isInFocus, so
    ''' keys keep going to the controls rather than the map.
    ''' </summary>
    Public Sub SidingNumberComboBox_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles SidingNumberComboBox.SelectedIndexChanged
        If iyardref = 0 Then
            Exit Sub
        End If
        If MapMake.SelectedTrackID <= 0 Then
            Exit Sub
        End If
        isidenum = SidingNumberComboBox.SelectedIndex
        bolsidenumber = True
    End Sub

    ''' <summary>
    ''' Modal, so focus returns to the map window only after CarForm closes.
    ''' </summary>
    Private Sub CarTypesButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles CarTypesButton.Click
        If iyardref = 0 Then
            Exit Sub
        End If
        If MapMake.SelectedTrackID <= 0 Then
            Exit Sub
        End If
        fformcars = New CarForm()
        fformcars.ShowDialog(Me)
        fformmapdesign.isInFocus = True
    End Sub

    ''' <summary>
    ''' Toggles backward copy mode. Turning it off clears the copy flags, disables the direction
    ''' buttons and turns label2 red. Turning it on resets the copy counters to the same start
    ''' values as StartCopy, except that idirc and ikeep are 0 instead of 1 and ibodge is also
    ''' reset.
    ''' </summary>
    Private Sub CopyTrackBackwardButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles CopyTrackBackwardButton.Click
        If iyardref = 0 Then
            Exit Sub
        End If
        If MapMake.SelectedTrackID <= 0 Then
            Exit Sub
        End If
        If bolcopy = True Then
            bolcopy = False
            bolresetvals = True
            MapMake.bolaltpressed = False
            bolcopyto = False
            Call DisableTrackCopyButtons()
            label2.BackColor = Color.IndianRed
        Else
            bolcopy = True
            MapMake.icopyto = 0
            idirc = 0
            label2.BackColor = Color.Green
            ilastslope = 1000000
            ilastclick = 0
            ikeep = 0
            MapMake.iprevcopy = 0
            ibodge = 0
        End If
        bolcopyto = False
        fformmapdesign.isInFocus = True
    End Sub

    Private Sub CopyTrackForwardButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles CopyTrackForwardButton.Click
        If iyardref = 0 Then
            Exit Sub
        End If
        ' This check accepts a SelectedTrackID of 0, unlike the "<= 0" checks elsewhere. With no
        ' valid selection, or when already copying, the click ends copy mode; EndCopy does nothing
        ' if copying was not on.
        If MapMake.SelectedTrackID > -1 AndAlso bolcopy = False Then
            Call StartCopy()
        Else
            Call EndCopy()
        End If
        bolcopyto = False
        fformmapdesign.isInFocus = True
    End Sub


    ''' <summary>
    ''' Starts forward copy mode, idirc 1, and shows it by turning label2 green; it does not enable
    ''' the direction buttons.
    ''' </summary>
    Public Sub StartCopy()
        bolcopy = True
        MapMake.icopyto = 0
        idirc = 1
        label2.BackColor = Color.Green
        ilastslope = 1000000
        ilastclick = 0
        ikeep = 1
        MapMake.iprevcopy = 0
    End Sub

    ''' <summary>
    ''' Returns early when not copying, so repeated calls are harmless; bolresetvals asks for the
    ''' copy values to be reset.
    ''' </summary>
    Public Sub EndCopy()
        If bolcopy = False Then Exit Sub
        bolcopy = False
        bolresetvals = True
        MapMake.bolaltpressed = False
        bolcopyto = False
        Call DisableTrackCopyButtons()
        label2.BackColor = Color.IndianRed
    End Sub


    ''' <summary>
    ''' Besides disabling and reddening all eight direction buttons, this clears any pending
    ''' direction by setting iclick to 0.
    ''' </summary>
    Public Sub DisableTrackCopyButtons()
        CopyTrackUpButton.Enabled = False
        CopyTrackUpRightButton.Enabled = False
        CopyTrackRightButton.Enabled = False
        CopyTrackDownRightButton.Enabled = False
        CopyTrackDownButton.Enabled = False
        CopyTrackDownLeftButton.Enabled = False
        CopyTrackLeftButton.Enabled = False
        CopyTrackUpLeftButton.Enabled = False
        CopyTrackUpButton.ForeColor = Color.IndianRed
        CopyTrackUpRightButton.ForeColor = Color.IndianRed
        CopyTrackRightButton.ForeColor = Color.IndianRed
        CopyTrackDownRightButton.ForeColor = Color.IndianRed
        CopyTrackDownButton.ForeColor = Color.IndianRed
        CopyTrackDownLeftButton.ForeColor = Color.IndianRed
        CopyTrackLeftButton.ForeColor = Color.IndianRed
        CopyTrackUpLeftButton.ForeColor = Color.IndianRed
        iclick = 0

    End Sub

    ''' <summary>
    ''' The C-D button raises bollhs and the A-B button below raises bolrhs.
    ''' </summary>
    Private Sub SwapCDLegsButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles SwapCDLegsButton.Click
        If iyardref = 0 Then
            Exit Sub
        End If
        If MapMake.SelectedTrackID <= 0 Then
            Exit Sub
        End If
        bollhs = True
        fformmapdesign.isInFocus = True
    End Sub

    Private Sub SwapABLegsButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles SwapABLegsButton.Click
        If iyardref = 0 Then
            Exit Sub
        End If
        If MapMake.SelectedTrackID <= 0 Then
            Exit Sub
        End If
        bolrhs = True
        fformmapdesign.isInFocus = True
    End Sub

    Private Sub XOPButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles XOPButton.Click
        If iyardref = 0 Then
            Exit Sub
        End If
        If MapMake.SelectedTrackID <= 0 Then
            Exit Sub
        End If
        bolxop = True
        fformmapdesign.isInFocus = True
    End Sub

    ''' <summary>
    ''' The eight direction buttons set iclick to 1 for up and count clockwise to 8 for up-left;
    ''' bolaclick marks a direction as waiting. They have no yard check because they are usable only
    ''' when enabled.
    ''' </summary>
    Public Sub CopyTrackUpButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles CopyTrackUpButton.Click
        'copy track up button clicked
        bolaclick = True
        iclick = 1
    End Sub

    Public Sub CopyTrackUpRightButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles CopyTrackUpRightButton.Click
        'copy track up right
        bolaclick = True
        iclick = 2
    End Sub

    Public Sub CopyTrackRightButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles CopyTrackRightButton.Click
        'copy track right
        bolaclick = True
        iclick = 3
    End Sub

    Public Sub CopyTrackDownRightButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles CopyTrackDownRightButton.Click
        'copy track down right
        bolaclick = True
        iclick = 4
    End Sub

    Public Sub CopyTrackDownButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles CopyTrackDownButton.Click
        'copy track down
        bolaclick = True
        iclick = 5
    End Sub

    Public Shared Sub CopyTrackDownLeftButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles CopyTrackDownLeftButton.Click
        'copy track down left
        bolaclick = True
        iclick = 6
    End Sub

    Public Sub CopyTrackLeftButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles CopyTrackLeftButton.Click
        'copy track left
        bolaclick = True
        iclick = 7
    End Sub

    Public Sub CopyTrackUpLeftButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles CopyTrackUpLeftButton.Click
        'copy track up left
        bolaclick = True
        iclick = 8
    End Sub

    ''' <summary>
    ''' The straightening scale used is ifact, the value last picked in RLinComboBox.
    ''' </summary>
    Private Sub RLinButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles RLinButton.Click
        If iyardref = 0 Then
            Exit Sub
        End If
        If MapMake.SelectedTrackID <= 0 Then
            Exit Sub

        End If
        bolLinear = True
        fformmapdesign.isInFocus = True
    End Sub

    ''' <summary>
    ''' Acts only on a maximized map window. The Edit YRD menu stays disabled until MaximizeButton
    ''' restores the window.
    ''' </summary>
    Private Sub MinimizeButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MinimizeButton.Click
        If iyardref = 0 Then
            Exit Sub
        End If
        If fformmapdesign.WindowState = FormWindowState.Maximized Then
            fformmapdesign.WindowState = FormWindowState.Minimized
            OutputTextBox1.Text = "Map Minimized"
            bolimhere = True
            EditYRDToolStripMenuItem.Enabled = False
        End If
    End Sub

    Private Sub MaximizeButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MaximizeButton.Click
        If iyardref = 0 Then
            Exit Sub
        End If
        If fformmapdesign.WindowState = FormWindowState.Minimized Then
            fformmapdesign.WindowState = FormWindowState.Maximized
            OutputTextBox1.Text = Nothing
            bolimhere = False
            EditYRDToolStripMenuItem.Enabled = True
        End If
    End Sub

    Public Sub SwapButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles SwapButton.Click
        If iyardref = 0 Then
            Exit Sub
        End If
        If MapMake.SelectedTrackID <= 0 Then
            Exit Sub
        End If
        bolswap = True
        fformmapdesign.isInFocus = True
    End Sub

    ''' <summary>
    ''' isInFocus is set before SendKeys so that the arrow key sent afterwards is routed by
    ''' SpecialKeyHandler to the map window's key handler.
    ''' </summary>
    Private Sub MoveUpButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MoveUpButton.Click
        If iyardref = 0 Then
            Exit Sub
        End If
        If MapMake.SelectedTrackID <= 0 Then
            Exit Sub
        End If
        fformmapdesign.isInFocus = True
        System.Windows.Forms.SendKeys.Send("{UP}")
    End Sub

    Private Sub MoveRightButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MoveRightButton.Click
        If iyardref = 0 Then
            Exit Sub
        End If
        If MapMake.SelectedTrackID <= 0 Then
            Exit Sub
        End If
        fformmapdesign.isInFocus = True
        System.Windows.Forms.SendKeys.Send("{RIGHT}")
    End Sub

    Private Sub MoveDownButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MoveDownButton.Click
        If iyardref = 0 Then
            Exit Sub
        End If
        If MapMake.SelectedTrackID <= 0 Then
            Exit Sub
        End If
        fformmapdesign.isInFocus = True
        System.Windows.Forms.SendKeys.Send("{DOWN}")
    End Sub

    Private Sub MoveLeftButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MoveLeftButton.Click
        If iyardref = 0 Then
            Exit Sub
        End If
        If MapMake.SelectedTrackID <= 0 Then
            Exit Sub
        End If
        fformmapdesign.isInFocus = True
        System.Windows.Forms.SendKeys.Send("{LEFT}")
    End Sub

    ''' <summary>
    ''' Check buttons need an open yard but no selected track.
    ''' </summary>
    Private Sub DTButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles DTButton.Click
        If iyardref = 0 Then
            Exit Sub
        End If
        FlagCheckDeadEndTracks = True
    End Sub

    Private Sub SCKButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles SCKButton.Click
        If iyardref = 0 Then
            Exit Sub
        End If
        FlagCheckSwitchLengths = True
    End Sub

    Private Sub SOPButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles SOPButton.Click
        If iyardref = 0 Then
            Exit Sub
        End If
        FlagCheckSwitchOperation = True
    End Sub

    Private Sub CTButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles CTButton.Click
        If iyardref = 0 Then
            Exit Sub
        End If
        FlagCheckSectionLength = True
    End Sub

    Public Sub RLinComboBox_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles RLinComboBox.SelectedIndexChanged
        ' Maps the selected index to its scale factor, e.g. index 2 gives 0.33.
        ifact = icombofact(RLinComboBox.SelectedIndex)
    End Sub

    ''' <summary>
    ''' Unchecking a box raises its CheckedChanged handler, so the matching flags are cleared too.
    ''' HideAllCheckBox, the load and unload siding boxes, TTLeadCheckBox and MIMCheckBox are not
    ''' touched.
    ''' </summary>
    Public Sub ClearTrackButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ClearTrackSettingsButton.Click
        If (MainlineCheckBox.Checked = True) Then
            MainlineCheckBox.Checked = False
        End If
        If (HumpCheckBox.Checked = True) Then
            HumpCheckBox.Checked = False
        End If
        If (FuelCheckBox.Checked = True) Then
            FuelCheckBox.Checked = False
        End If
        If (RepairCheckBox.Checked = True) Then
            RepairCheckBox.Checked = False
        End If
        If (WashCheckBox.Checked = True) Then
            WashCheckBox.Checked = False
        End If
        If (TurntableCheckBox.Checked = True) Then
            TurntableCheckBox.Checked = False
        End If
        If (RetardCheckBox.Checked = True) Then
            RetardCheckBox.Checked = False
        End If
        If (XingCheckBox.Checked = True) Then
            XingCheckBox.Checked = False
        End If
        If (HideCheckBox.Checked = True) Then
            HideCheckBox.Checked = False
        End If
        fformmapdesign.isInFocus = True
    End Sub

    ''' <summary>
    ''' One-shot copy request, separate from the copy mode toggled by the CopyTrack buttons.
    ''' </summary>
    Private Sub CopyForwardButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles CopyForwardButton.Click
        If iyardref = 0 Then
            Exit Sub
        End If
        If MapMake.SelectedTrackID <= 0 Then
            Exit Sub
        End If

        bolcopyfwd = True
        fformmapdesign.isInFocus = True
    End Sub

    Public Sub CopyBackwardButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles CopyBackwardButton.Click
        If iyardref = 0 Then
            Exit Sub
        End If
        If MapMake.SelectedTrackID <= 0 Then
            Exit Sub
        End If
        bolcopyrear = True
        fformmapdesign.isInFocus = True
    End Sub


    Public Sub SwitchLengthComboBox_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles SwitchLengthComboBox.SelectedIndexChanged
        iswtlth = i_sl(SwitchLengthComboBox.SelectedIndex)
    End Sub

    ''' <summary>
    ''' Each click toggles the flag, so a second click cancels it; shrink and grow are separate
    ''' flags and can both be True.
    ''' </summary>
    Private Sub ShrinkButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ShrinkButton.Click
        If iyardref = 0 Then
            Exit Sub
        End If
        If MapMake.SelectedTrackID <= 0 Then
            Exit Sub
        End If
        If bolsmall = True Then
            bolsmall = False
        Else
            bolsmall = True
        End If
    End Sub

    Private Sub GrowButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles GrowButton.Click
        If iyardref = 0 Then
            Exit Sub
        End If
        If MapMake.SelectedTrackID <= 0 Then
            Exit Sub
        End If
        If bolgrow = True Then
            bolgrow = False
        Else
            bolgrow = True
        End If
    End Sub

    Public Sub GrowShrinkComboBox_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles GrowShrinkComboBox.SelectedIndexChanged
        ' Maps the selected index to a wait step, e.g. index 0 gives 0.1.
        rtimewt = rtimewait(GrowShrinkComboBox.SelectedIndex)
    End Sub

    ''' <summary>
    ''' Switches between the design view and the switch display; FlagDisplaySwitches is always set
    ''' to the opposite of bolmapdesign.
    ''' </summary>
    Private Sub VFYMButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles VFYMButton.Click
        If iyardref = 0 Then
            Exit Sub
        End If
        If bolmapdesign = True Then
            bolmapdesign = False

            FlagDisplaySwitches = True

        Else
            bolmapdesign = True

            FlagDisplaySwitches = False
        End If
        fformmapdesign.isInFocus = True
    End Sub

    Private Sub ChatToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ChatToolStripMenuItem.Click
        ' Does nothing when there is no chat client, as in offline mode or after a connection
        ' timeout.
        OpenChat(sender, e)
    End Sub

    ''' <summary>
    ''' MIMCheckBox drives bolelectric, and focus is not handed back to the map.
    ''' </summary>
    Public Sub MimCheckBox_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MIMCheckBox.CheckedChanged
        If MIMCheckBox.Checked = True Then
            bolelectric = True
        Else
            bolelectric = False
        End If
    End Sub

    Public Sub TTLeadCheckBox_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles TTLeadCheckBox.CheckedChanged
        If TTLeadCheckBox.Checked = True Then
            boltlead = True
        Else
            boltlead = False
        End If
        fformmapdesign.isInFocus = True
    End Sub

    ''' <summary>
    ''' Only raises the request flag; the check itself runs elsewhere.
    ''' </summary>
    Private Sub CCKButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles CCKButton.Click
        If iyardref = 0 Then
            Exit Sub
        End If
        bolcarcheck = True
    End Sub

    Private Sub FindButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles FindButton.Click
        If iyardref = 0 Then
            Exit Sub
        End If
        FlagFindSidingsForCar = True
    End Sub

    ''' <summary>
    ''' When FTP is connected, downloads the current MapSpec.rtf over the local copy before opening
    ''' the shared mapspec window; an open window is only restored and brought to the front. The
    ''' title "Hotkeys" that the hotkeys item sets is not reset here.
    ''' </summary>
    Private Sub MapSpecToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MapSpecToolStripMenuItem.Click
        Dim mapSpecFilename As String = "/ConfigFiles/MapSpec.rtf"
        strfiledownto = gameDataPaths.GetINIFilepath("MapSpec.rtf")
        If ftpClient.IsConnected Then
            ' Finally puts the arrow cursor back even when the download throws something other
            ' than a timeout.
            Me.Cursor = Cursors.WaitCursor
            Try
                Try
                    ' The server copy replaces an existing local file. A timeout is ignored, and
                    ' the window then opens on whatever local copy exists.
                    ftpClient.DownloadFile(strfiledownto, mapSpecFilename, FtpLocalExists.Overwrite, FtpVerify.Retry, Nothing)
                Catch ioerr As TimeoutException

                End Try
            Finally
                Me.Cursor = Cursors.Arrow
            End Try
        End If

        If Not f11 Is Nothing Then
            If f11.IsDisposed = False Then
                f11.WindowState = FormWindowState.Normal
                f11.BringToFront()
            Else
                f11 = New mapspec
                f11.Show()

            End If
        Else
            f11 = New mapspec
            f11.Show()
        End If
    End Sub

    ''' <summary>
    ''' Same flow as the Map Spec item, but downloads SelsaNixHotkeys.rtf and then retitles the
    ''' shared window "Hotkeys".
    ''' </summary>
    Private Sub HotkeysToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles HotkeysToolStripMenuItem.Click
        Me.Cursor = Cursors.WaitCursor  'change cursor to hourglass

        Dim selsaNixHotkeysFilename As String = "/ConfigFiles/SelsaNixHotkeys.rtf"
        strfiledownto = gameDataPaths.GetINIFilepath("SelsaNixHotkeys.rtf")
        If ftpClient.IsConnected Then
            Me.Cursor = Cursors.WaitCursor
            Try
                Try
                    ftpClient.DownloadFile(strfiledownto, selsaNixHotkeysFilename, FtpLocalExists.Overwrite, FtpVerify.Retry, Nothing)
                Catch ioerr As TimeoutException
                End Try
            Finally
                Me.Cursor = Cursors.Arrow
            End Try
        End If

        If Not f11 Is Nothing Then
            If f11.IsDisposed = False Then
                f11.WindowState = FormWindowState.Normal
                f11.BringToFront()
            Else
                f11 = New mapspec
                f11.Show()

            End If
        Else
            f11 = New mapspec
            f11.Show()
        End If
        f11.Text = "Hotkeys"
    End Sub


    Private Sub AboutToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles AboutToolStripMenuItem.Click

    End Sub

    ''' <summary>
    ''' Stores the selected index as imimnum and raises bolmim once a yard is open and a track is
    ''' selected.
    ''' </summary>
    Sub MIMComboBox_SelectedIndexChanged(sender As System.Object, e As System.EventArgs) Handles MIMComboBox.SelectedIndexChanged
        If iyardref = 0 Then
            Exit Sub
        End If
        If MapMake.SelectedTrackID <= 0 Then
            Exit Sub
        End If
        imimnum = MIMComboBox.SelectedIndex
        bolmim = True
    End Sub

    ''' <summary>
    ''' Mouse-down on any control takes focus away from the map, so typing goes to that control.
    ''' Mouse-down fires before Click, so buttons that set isInFocus in their Click handler end with
    ''' the map in focus.
    ''' </summary>
    Public Sub SpecialClickHandler(ByVal sender As Object, ByVal e As MouseEventArgs)
        fformmapdesign.isInFocus = False

    End Sub

    ''' <summary>
    ''' While the map has focus, marking the wheel event handled stops a combo box under the pointer
    ''' from changing its selection. The control passes a HandledMouseEventArgs for wheel events,
    ''' which the cast relies on.
    ''' </summary>
    Public Sub SpecialScrollHandler(ByVal sender As Object, ByVal e As MouseEventArgs)
        If fformmapdesign.isInFocus Then
            Dim eh As HandledMouseEventArgs = DirectCast(e, HandledMouseEventArgs)
            eh.Handled = True
        End If
    End Sub

    Public Sub SpecialKeyPreviewHandler(ByVal sender As Object, ByVal e As System.Windows.Forms.PreviewKeyDownEventArgs) Handles Me.PreviewKeyDown
        ' Enter on the R-Lin or copy-direction buttons is left as a normal key, so it presses the
        ' focused button instead of going to the map.
        If e.KeyCode = Keys.Enter Then
            If RLinButton.Focused Or CopyTrackDownButton.Focused Or CopyTrackDownLeftButton.Focused Or CopyTrackLeftButton.Focused Or _
             CopyTrackUpLeftButton.Focused Or CopyTrackUpButton.Focused Or CopyTrackUpRightButton.Focused Or CopyTrackRightButton.Focused Or _
             CopyTrackDownRightButton.Focused Then
                Return
            End If
        End If

        ' Marking every key as an input key while the map has focus keeps arrows and Tab from
        ' being used for dialog navigation, so they reach KeyDown; Tab is always treated this way
        ' so it never moves focus between controls.
        If fformmapdesign.isInFocus Then
            e.IsInputKey = True
        ElseIf e.KeyCode = Keys.Tab Then
            e.IsInputKey = True
        End If
    End Sub


    ''' <summary>
    ''' Registered on the form and on every child control. Keys go to the map only while it has
    ''' focus, and they are suppressed so the focused control does not act on them as well. Before
    ''' any map has opened there is no map to take them.
    ''' </summary>
    Public Sub SpecialKeyHandler(ByVal sender As Object, ByVal e As KeyEventArgs) Handles Me.KeyDown

        ' Tab goes to the map even when isInFocus is False.
        If (fformmapdesign.isInFocus OrElse e.KeyCode = Keys.Tab) AndAlso fformmapdesign IsNot Nothing Then
            fformmapdesign.MapDraw_KeyDown(sender, e)
            e.SuppressKeyPress = True
            e.Handled = True
        End If
    End Sub

    Public Sub ChatTextBoxKeyHandler(ByVal sender As Object, ByVal e As KeyEventArgs) Handles ChatTextBox.KeyDown
        ' Enter sends only non-empty text and only when a client exists, then clears the box;
        ' otherwise the key is not marked handled.
        If e.KeyCode = Keys.Enter Then
            If ChatTextBox.Text.Length > 0 And Not IsNothing(chatClient) Then
                chatClient.SendChatMessage(ChatTextBox.Text)
                ChatTextBox.Clear()
                e.Handled = True
            End If
        End If
    End Sub


End Class
End Namespace
