' Edits a track map whose sections live in parallel arrays indexed by section ID 1 to iarraycntr.
' Each section has an A/B end (ipx1, ipy1), a C/D end (ipx2, ipy2) and links intA to intD, where a
' self-link means unconnected and an intA of -1 means deleted. Loading runs graphics setup,
' colours, background tiling, the YRD parse, MIM polygons and copy offsets, in that order. Each
' frame polls flags set on the parent Form1, runs timers and draws at most 60 times a second. Keys
' reach the KeyBinding methods through the router, mouse handlers select, lay and scroll, and
' SaveMap rewrites the YRD after a rotating backup.
Imports ElroBex
Imports Microsoft.DirectX
Imports Microsoft.DirectX.Direct3D

Namespace Global.SelsaNix
    ''' <summary>
    ''' Runs inside its base view's frame loop. MapMake_Load ends with StartRun and
    ''' MapMake_FormClosing calls StopRun, while the overridden ErrorInGameLoop, Logger,
    ''' RunGameLoopAndDraw and device-loss hooks are what this class supplies to that base.
    ''' </summary>
    Public Class MapMake

        ''' <summary>
        ''' The parent MDI window as an instance, set in MapMake_Load. Me.Form1 reaches its
        ''' controls, while SelsaNix.Form1 reaches the shared flags that checkbuttons polls each
        ''' frame.
        ''' </summary>
        Private Form1 As Form1

        Private fonts() As Microsoft.DirectX.Direct3D.Font = Nothing 'stores possible fonts
        ''' <summary>
        ''' Rebuilt by drawlines in each drawn frame with two vertices per segment (track sections,
        ''' switch legs, levers and common legs), then drawn as a LineList.
        ''' </summary>
        Protected m_data As CustomVertex.TransformedColored() 'storage for lines for main track
        ''' <summary>
        ''' Filled by drawlines with two yellow point vertices per visible section without bit 4096
        ''' when bolmapdesign is set, and drawn as a PointList; its count p1 is zero otherwise.
        ''' </summary>
        Protected p_data As CustomVertex.TransformedColored() 'storage for lines for detail/map design mode
        Private imagesurface As Surface
        Private texsurface As Surface
        ''' <summary>
        ''' Background tiles in row-major order: index (row - 1) * ixtex + (col - 1). The array has
        ''' ixtex * iytex + 1 slots.
        ''' </summary>
        Private backgroundTextures As Texture() 'array of textures holding jpg background
        Private spriteimage As Sprite
        Private texExitCtrl As Texture
        ''' <summary>
        ''' Non-modal result window that checkcars builds with the per-car counts.
        ''' </summary>
        Private WithEvents fcheckcars As carcheckform
        ''' <summary>
        ''' Modal dialog that FindSidingsForCar shows before it scans the tracks.
        ''' </summary>
        Private WithEvents fulcars As ulcheckform
        ''' <summary>
        ''' Map-space coordinates of the view's top-left corner. Draw code subtracts them to get
        ''' screen coordinates, and MoveView keeps them between zero and the scroll limits.
        ''' </summary>
        Private tophook As Single
        Private lefthook As Single
        ''' <summary>
        ''' Hold the background image size while loadimage tiles it. Afterwards they become the
        ''' scroll limits used by MoveView and the rotation centre used by RotateAllTrack.
        ''' </summary>
        Private intMaxX As Integer
        Private intMaxY As Integer
        ''' <summary>
        ''' Tile counts across and down, from fnlimits; the texture coordinate calculator and the
        ''' tile loops both use them.
        ''' </summary>
        Private ixtex As Integer
        Private iytex As Integer
        Private Const TEXTURE_TILE_SIZE As Integer = 1024
        Private iMaxTex As Integer

        Private ReadOnly istarttex(5) As Integer
        Private inum As Integer
        Private ReadOnly istartX(5) As Integer
        Private ReadOnly istartY(5) As Integer
        Private ReadOnly iendX(5) As Integer
        Private ReadOnly iendY(5) As Integer
        Private ReadOnly iendpt(5) As Point
        Private ReadOnly idestX1(5) As Integer
        Private ReadOnly idestY1(5) As Integer
        Private ReadOnly idestX2(5) As Integer
        Private ReadOnly idestY2(5) As Integer
        ''' <summary>
        ''' Last mouse position seen during a right-button drag, so each move scrolls only by the
        ''' change since the previous event.
        ''' </summary>
        Private oldx As Integer
        Private oldy As Integer
        ''' <summary>
        ''' Set on right-button down and cleared on button up. While it is set, mouse moves scroll
        ''' the view instead of tracking the hovered section.
        ''' </summary>
        Private dragging As Boolean = False
        Private pt1 As Point
        Private map_Height As Integer
        ''' <summary>
        ''' Stays True until loadyardfile meets a [Lines] marker. While it is True, setupvars is
        ''' skipped and the map starts with no sections.
        ''' </summary>
        Private bolnewproject As Boolean = True
        ''' <summary>
        ''' Coordinates exactly as read from the file. ValidateYardFile uses them for the
        ''' zero-length test, while edits and drawing work on ipx1, ipy1, ipx2 and ipy2.
        ''' </summary>
        Private intX1() As Integer
        Private intX2() As Integer
        Private intY1() As Integer
        Private inty2() As Integer
        ''' <summary>
        ''' Live end points of each section. (ipx1, ipy1) is the end that links A and B join, and
        ''' (ipx2, ipy2) the end for C and D, as ShiftSelectedTrack and the click-to-join code in
        ''' MapMake_MouseDown treat them.
        ''' </summary>
        Private ipx1() As Integer
        Private ipy1() As Integer
        Private ipx2() As Integer
        Private ipy2() As Integer
        ''' <summary>
        ''' Bit set of ElroBex.TrackType flags per section. Bit 4096 is tested on its own: it keeps
        ''' a section's line out of drawlines and, unless a check highlights it, keeps its ballast
        ''' out too.
        ''' </summary>
        Private itrack() As Integer
        ''' <summary>
        ''' Index into colour() chosen by settrack from the type bits and the exit number; drawlines
        ''' reads it for sections with no highlight.
        ''' </summary>
        Private itrackCol() As Integer
        ''' <summary>
        ''' Link arrays: intA(i) holds the section joined at connection A of section i, or i itself
        ''' when A is free, and likewise for B, C and D. intA doubles as the existence mark: -1
        ''' after deletion and 0 for an ID never loaded, so loops test it before using a section.
        ''' </summary>
        Private intA() As Integer
        Private intB() As Integer
        Private intC() As Integer
        Private intD() As Integer

        ''' <summary>
        ''' Exit data per section: a positive value is an exit number, a negative value is a local
        ''' siding number stored negated, and 0 is neither. The sign decides how dotext, settrack
        ''' and the checks treat it.
        ''' </summary>
        Public Shared intExit() As Integer
        Private iexit() As Integer

        ''' <summary>
        ''' Car-type bit mask per section, tested with And against ElroBex.CarType.BitMask.
        ''' FindSidingsForCar treats a mask of 0 on a load or unload section as meant for general
        ''' cars.
        ''' </summary>
        Public Shared ulMask() As Long
        ''' <summary>
        ''' Label type per section. It is also used as the font index and, plus 16, as the text
        ''' colour index; setupvars subtracts 10 from stored values above 5.
        ''' </summary>
        Private ilabeltype() As Integer
        Private int3() As Integer
        ''' <summary>
        ''' Switch tables filled by DisplaySwitches and indexed by switch entry: the section forming
        ''' the switch, the leg currently drawn as active and the leg drawn as dead.
        ''' </summary>
        Private intswitch() As Integer
        Private intactiveleg() As Integer
        Private intdeadleg() As Integer
        ''' <summary>
        ''' Per-section leg state written by DisplaySwitches and ShowSwitchOperation: 2 for the
        ''' active leg, 1 for the dead leg.
        ''' </summary>
        Private ial() As Integer
        Private idl() As Integer
        ''' <summary>
        ''' Raw text of each line after the [Lines] marker, starting at index 1, which setupvars
        ''' splits later.
        ''' </summary>
        Private strTrack() As String
        ''' <summary>
        ''' Highest section ID in use. New sections take iarraycntr + 1, and while a section is
        ''' being laid this is the provisional section's ID, above iballast.
        ''' </summary>
        Private iarraycntr As Integer
        ''' <summary>
        ''' Number of lines stored in strTrack; it bounds the parse loop in setupvars.
        ''' </summary>
        Private numtracks As Integer
        ''' <summary>
        ''' Upper index of the per-section arrays. When a loaded ID comes within 100 of it,
        ''' setupvars raises it to 2500 past that ID and calls growvariables.
        ''' </summary>
        Private idim As Integer = 25000
        Private ixout() As Integer
        Private iyout() As Integer
        Private strout() As String
        Private strsiding() As String
        Private ixsid() As Integer
        Private iysid() As Integer
        Private isiding() As Integer 'local siding lookup
        ''' <summary>
        ''' Colour index for the siding number text of a section, set by settrack from its load and
        ''' unload bits.
        ''' </summary>
        Private itracktxt() As Integer
        ''' <summary>
        ''' ifont and itextcol are copied from ilabeltype when a label is set; itextcol is
        ''' ilabeltype + 16, so it points into the upper part of colour().
        ''' </summary>
        Private ifont() As Integer
        Private itextcol() As Integer
        ''' <summary>
        ''' Section midpoint where dotext draws the label, exit number or siding number.
        ''' CalculateTextCoordinates must run after any end point moves.
        ''' </summary>
        Private ixtext() As Integer
        Private iytext() As Integer
        Private strtext() As String
        ''' <summary>
        ''' Twenty-five colours read from FYMColours.gen. The draw code uses fixed entries: 2 for
        ''' switch legs, 3 for ballast, 4 for black, and 5 and 6 for levers.
        ''' </summary>
        Private colour() As Color
        ''' <summary>
        ''' Nine entries each, read from the same file as colour(); dotext indexes them by label
        ''' type.
        ''' </summary>
        Private FontSize() As Integer
        Private xoffset() As Integer
        Private yoffset() As Integer
        ''' <summary>
        ''' Number of switch entries filled by DisplaySwitches. A section that forms a switch at
        ''' both ends adds two.
        ''' </summary>
        Private iswtcnt As Integer = 0
        ''' <summary>
        ''' Section under the mouse, or -1. unitselect refreshes it on mouse moves that are not
        ''' drags.
        ''' </summary>
        Private ifoundone As Integer
        Private mouse_x As Integer
        Private mouse_y As Integer
        ''' <summary>
        ''' IDs of the sections joined at A, B, C and D of the selection (or the provisional
        ''' section), which drawlines shows in link colours; -1 means none.
        ''' </summary>
        Private iAblue As Integer = -1
        Private iBblue As Integer = -1
        Private iCred As Integer = -1
        Private iDred As Integer = -1
        ''' <summary>
        ''' Seconds since the previous game-loop call. It is read once per call from the DirectX
        ''' timer and feeds all the countdowns.
        ''' </summary>
        Private elapsedtime As Double
        Private bolfps As Boolean = False
        ''' <summary>
        ''' Highest committed section ID. DrawBallast stops at it, and CancelNewTrack rolls
        ''' iarraycntr back to it to drop a provisional section.
        ''' </summary>
        Private iballast As Integer
        ''' <summary>
        ''' Section the section being laid starts from. On commit it becomes the new section's A
        ''' link and receives the new ID on the chosen connection.
        ''' </summary>
        Private ioldline As Integer
        ''' <summary>
        ''' Which connection of ioldline the provisional section will be joined through when the
        ''' left click commits it; the C link is used when none is set.
        ''' </summary>
        Private bolABlue As Boolean = False
        Private bolBBlue As Boolean = False
        Private bolCRed As Boolean = False
        Private bolDRed As Boolean = False
        ''' <summary>
        ''' Seconds left to show the two exit error messages. The draw pass counts them down only
        ''' while it draws them.
        ''' </summary>
        Private iexerror As Single
        Private iexerror2 As Single
        ''' <summary>
        ''' Header lines kept from loading; SaveMap writes the first three before anything else.
        ''' </summary>
        Private strheader() As String
        Private icopy As Integer
        ''' <summary>
        ''' Slope of the selected section as dy over dx. Vertical sections use 1000 times dy
        ''' instead, so they classify as steep.
        ''' </summary>
        Private sSlope As Single
        ''' <summary>
        ''' Last section made by copyline. The next copy is joined to its C connection, and
        ''' drawlines shows it in orange; 0 means no copy chain yet.
        ''' </summary>
        Public Shared icopyto As Integer
        ''' <summary>
        ''' Slope class of the selected section while copying: 0 for slopes from -0.6 to 0.6, 1
        ''' beyond ±1.6, 2 between -1.6 and -0.6, and 3 otherwise.
        ''' </summary>
        Private islope As Integer
        ''' <summary>
        ''' Eight copy offsets, indexed 1 to 8, filled by setupxy.
        ''' </summary>
        Private ix() As Integer
        Private iy() As Integer
        ''' <summary>
        ''' Section the copy walk came from, so setnexttrack can leave through the opposite end.
        ''' </summary>
        Private ioldtrack As Integer
        ''' <summary>
        ''' Seconds since the last automatic save; once it passes 300, the map is saved and the
        ''' count restarts.
        ''' </summary>
        Private rautosave As Double

        ''' <summary>
        ''' Car highlight state read by drawlines. With highlightCarType set, tracks are black
        ''' except load (ivaload 0) or unload (ivaload 1) sections whose mask matches
        ''' carTypeToHighlight.
        ''' </summary>
        Public Shared highlightCarType As Boolean
        Public Shared carTypeToHighlight As ElroBex.CarType
        ''' <summary>
        ''' Name taken from the last server logon message. boljuston stays set until a message from
        ''' anyone other than the server arrives, and r_juston is reset to 6 on each logon.
        ''' </summary>
        Public Shared strjuston As String
        Public Shared boljuston As Boolean
        Public Shared r_juston As Single = 6
        ''' <summary>
        ''' Toggled by Y. When it is set and a chat message exists, the chat lines get a drawn
        ''' background and black text.
        ''' </summary>
        Private bolbackground = False 'this will store the status of the background to the chat window
        ''' <summary>
        ''' Per-section highlight flag set by the map checks. drawlines and DrawBallast flash
        ''' sections with a value above zero while a check flag is on.
        ''' </summary>
        Private iproblem() As Integer
        Private inumprob As Integer
        Private doHaveDeadTracks As Boolean = False
        ''' <summary>
        ''' Lever end offsets in pixels, indexed by ihand: 0 and 1 horizontal, 2 and 3 vertical, 4
        ''' to 7 diagonal, each 5 pixels along an axis.
        ''' </summary>
        Private ReadOnly iswXend() As Integer = New Integer() {-5, 5, 0, 0, -5, 5, -5, 5}
        Private ReadOnly iswYend() As Integer = New Integer() {0, 0, -5, 5, 5, -5, -5, 5}
        ''' <summary>
        ''' Per switch entry: 1 draws the active leg and 0 draws the dead leg; ShowSwitchOperation
        ''' flips it.
        ''' </summary>
        Private ileg() As Integer
        ''' <summary>
        ''' Lever base point per switch entry, at the end of the switch section that meets its
        ''' active leg.
        ''' </summary>
        Private ileverX1() As Integer
        Private ileverY1() As Integer
        ''' <summary>
        ''' Lever direction index into iswXend and iswYend, chosen by DisplaySwitches from the
        ''' switch section's direction and hand.
        ''' </summary>
        Private ihand() As Integer
        ''' <summary>
        ''' Switch hand per entry: 1 when A or B is free (or for the A/B half of a double switch), 2
        ''' when C or D is free (or for the C/D half).
        ''' </summary>
        Private iswtdirc() As Integer
        Private boldrawswitch As Boolean = False
        Private doShowSwitchOperation As Boolean = False
        ''' <summary>
        ''' Seconds since the last switch animation step; ShowSwitchOperation runs once it passes 1.
        ''' </summary>
        Private rswttime As Double
        Private doHaveSwitchProblems As Boolean = False
        ''' <summary>
        ''' Backup slot 0 to 3, giving the letters A to D in the backup file name. loadyardfile sets
        ''' it to 0, and SaveMap advances it before each copy.
        ''' </summary>
        Private ibackupslot As Integer
        Private bolisswitch As Boolean = False
        Private bolfreeend As Boolean = False
        Private ico As Integer
        Private ist As Integer
        Private ipv As Integer
        Private ipvs As Integer
        Private idv As Integer
        ''' <summary>
        ''' Seconds left to show the invalid-operation message; isswitch sets it to 2.5.
        ''' </summary>
        Private rerrortime As Single = 0
        ''' <summary>
        ''' Section made by the previous copyline call, so the next copy starts at its second end;
        ''' resetall clears it.
        ''' </summary>
        Public Shared iprevcopy As Integer
        Private doHaveShortTracks As Boolean = False
        Private iuse As Integer
        ''' <summary>
        ''' Countdown to the next grow or shrink step, restarted from Form1.rtimewt after each step.
        ''' </summary>
        Public Shared rtimewtlocal As Single
        ''' <summary>
        ''' Set by loadyardfile for header versions from 2.2 up to but not including 4. setupvars
        ''' then applies coordinate offsets and reads the B, C and D link fields in a different
        ''' order.
        ''' </summary>
        Private bolencrypted As Boolean = False
        ''' <summary>
        ''' Entries that setupvars compares against a running line count; each match makes that
        ''' entry's value the coordinate offset.
        ''' </summary>
        Private ReadOnly intsequence() As Integer = {1, 62, 167, 183, 309, 515, 824, 839, 1063}
        Private intrunseq As Integer

        ''' <summary>
        ''' Top y positions of the chat lines for the four positions chosen with Ctrl+1 to Ctrl+4.
        ''' </summary>
        Private ReadOnly itxtpos() As Integer = {40, 200, 400, 600}
        Private chatDisplayPosition As Integer = 0 '0=screen1, 1=screen2, 2=screen3, 3=screen4

        ''' <summary>
        ''' Fill count of itrkproblem during a check.
        ''' </summary>
        Private jnum As Integer
        ''' <summary>
        ''' Problem section IDs in the order a check found them; FocusOnProblem walks this list.
        ''' </summary>
        Private itrkproblem() As Integer
        ''' <summary>
        ''' Flash timer that counts down from 0.75 to -0.75 and then jumps back. Highlighted tracks
        ''' show one colour while it is positive and the other while it is negative, about 0.75 s
        ''' each.
        ''' </summary>
        Private rflashtrack As Single
        ''' <summary>
        ''' Turntable animation state: ttangle sums the rotation so far, the ptTT fields hold the
        ''' ends relative to ptorigin, and the itt fields hold the rotated ends in map space for
        ''' drawlines.
        ''' </summary>
        Private bolturntableactive As Boolean = False
        Private ttcircumference As Single
        Private ttangle As Double
        Private ptTTx1 As Double
        Private ptTTy1 As Double
        Private ptTTx2 As Double
        Private ptTTy2 As Double
        Private ittx1 As Double
        Private itty1 As Double
        Private ittx2 As Double
        Private itty2 As Double
        Private ptorigin As Point
        Private inumtts As Integer
        Private iarraytts() As Integer
        Private boldisplaycar As Boolean = False
        ''' <summary>
        ''' Car type chosen for FindSidingsForCar, where Nothing means general cars. ivaload picks
        ''' load (0) or unload (1) for the car highlight.
        ''' </summary>
        Public Shared icarvalue As ElroBex.CarType
        Public Shared ivaload As Integer
        Private doHaveSidingsForCar As Boolean = False
        Private ixoffset As Integer = 5

        Private ReadOnly mimcolour() As Color = New Color() {Color.Red, Color.Orange, Color.Yellow, Color.Green, Color.Blue}
        ''' <summary>
        ''' Lines found between the header and [Lines]. SetupMIMs parses a copy, and SaveMap writes
        ''' them back unchanged.
        ''' </summary>
        Private mimDataLines As New List(Of String)
        Private mimPolygons As List(Of ElroBex.MIMPolygon)

        Private Const minTimeBetweenArrowKeypresses As Double = 0.075 '75ms
        Private Const minTimeBetweenKeypresses As Double = 0.1 '100ms

        ''' <summary>
        ''' False from the start of loadyardfile until it finishes. While it is False, the game loop
        ''' reports an error and SaveMap does nothing, so a half-loaded map is never written over
        ''' the file.
        ''' </summary>
        Private didYrdLoadSuccessfully As Boolean = False

        ''' <summary>
        ''' Measures time since the last drawn frame; drawing happens only once this exceeds 1/60 s.
        ''' </summary>
        Private ReadOnly graphicsLoopStopwatch As New Stopwatch 'Limits updates to 60fps
        Private Const TARGET_GRAPHICS_FPS As Integer = 60

        ''' <summary>
        ''' Dispatches key events to the methods that carry ElroBex.KeyBinding attributes,
        ''' registered in MapMake_Load.
        ''' </summary>
        Private _keyboardInputRouter As New ElroBex.KeyboardInputRouter
        ''' <summary>
        ''' Maps the scroll position to the visible tile pieces; loadimage builds it once the tile
        ''' counts are known.
        ''' </summary>
        Private _texCoordCalc As ElroBex.TextureDrawCoordCalculator

        ''' <summary>
        ''' Added to the scroll limit intMaxY, so the view can scroll this many pixels past the
        ''' bottom of the image.
        ''' </summary>
        Private Const MAPMAKE_CONTROL_PANEL_HEIGHT As Integer = 146 'pixels

        'Variables used for jumping between track problems
        Private currentProblemIndex As Integer = 0
        ''' <summary>
        ''' Built by checkcars; drawlines uses it to flash sidings whose number equals
        ''' sidingToHighlight.
        ''' </summary>
        Private sidingNumbers As Dictionary(Of Integer, Integer) 'Track ID to siding number
        Public Enum ConnID
            A
            B
            C
            D
        End Enum
        ''' <summary>
        ''' The four connections, for loops that visit each link in turn.
        ''' </summary>
        Private Shared ReadOnly ConnIDs() As ConnID = New ConnID() {ConnID.A, ConnID.B, ConnID.C, ConnID.D}

        Private Enum Direction
            Left
            Up
            Right
            Down
        End Enum

        Public Enum TrackDirection
            Backwards_A
            Forwards_C
        End Enum

        ''' <summary>
        ''' Backing value of SelectedTrackID; -1 means nothing is selected.
        ''' </summary>
        Private Shared _selectedTrackID As Integer = -1
        ''' <summary>
        ''' Any assignment, even of the same value, ends track laying mode, so code that sets the
        ''' selection while a section is being laid also leaves that mode.
        ''' </summary>
        Public Shared Property SelectedTrackID As Integer
            Get
                Return _selectedTrackID
            End Get
            Set(value As Integer)
                isTrackLayingActive = False

                _selectedTrackID = value
            End Set
        End Property
        ''' <summary>
        ''' Chooses which end edits act on: True for the A/B end (ipx1, ipy1), False for the C/D
        ''' end. ShiftSelectedTrack and growshrink read it.
        ''' </summary>
        Public Shared doMoveEnd1 As Boolean = False
        ''' <summary>
        ''' True while a provisional section follows the mouse. The next left click commits it, and
        ''' Escape or a selection change ends the mode.
        ''' </summary>
        Private Shared isTrackLayingActive As Boolean = False
        ''' <summary>
        ''' Alt state set outside this class. While it is True, a left click neither selects nor
        ''' deselects.
        ''' </summary>
        Public Shared bolaltpressed As Boolean = False
        Public Shared bol2ndstage As Boolean = False
        ''' <summary>
        ''' Set on mouse down and on maximize; cleared on minimize and by resetall.
        ''' </summary>
        Public Shared isInFocus As Boolean = False
        ''' <summary>
        ''' Siding number that drawlines flashes; 0 means no siding highlight.
        ''' </summary>
        Public Shared sidingToHighlight As Integer = 0

        ''' <summary>
        ''' Reports an error while painting is suppressed or the yard file has not loaded. Writing
        ''' False marks the load as successful.
        ''' </summary>
        Protected Overrides Property ErrorInGameLoop() As Boolean
            Get
                Return SelsaNix.Form1.bolnodopaint OrElse Not didYrdLoadSuccessfully
            End Get
            Set(value As Boolean)
                didYrdLoadSuccessfully = Not value
            End Set
        End Property

        ''' <summary>
        ''' Shares the parent window's logger.
        ''' </summary>
        Protected Overrides ReadOnly Property Logger As ElroBex.FYMLogger
            Get
                Return SelsaNix.Form1.Logger
            End Get
        End Property

#Region "Startup"
        ''' <summary>
        ''' Order matters here. The graphics device must exist before loadimage builds textures,
        ''' loadyardfile fills mimDataLines before SetupMIMs reads them, and iballast is taken from
        ''' iarraycntr after loading so that each loaded section counts as committed. readyToDraw
        ''' stays False until all of this is done.
        ''' </summary>
        Public Sub MapMake_Load(sender As Object, e As EventArgs) Handles MyBase.Load
            Me.readyToDraw = False

            ' The cast throws for any parent that is not a Form1.
            Me.Form1 = CType(Me.MdiParent, Form1)

            'Register all KeyBinding attributes
            _keyboardInputRouter.RegisterAllKeyBindings(Me)

            'add chat handler function when loading form
            AddChatHandlers()

            ReDim iarraytts(5)
            mimDataLines.Clear()

            If Form1.ioffset > 0 Then
                ixoffset = Form1.ioffset
            End If

            inumtts = 1

            initialisegraphics()
            readcolours()
            loadimage()
            loadyardfile()
            SetupMIMs()
            setupxy()

            iballast = iarraycntr

            resetvariables()

            ' Starts the timer that RunGameLoopAndDraw reads through GetElapsedTime, so
            ' elapsedtime is measured from here.
            Utility.Timer(DirectXTimer.Start)

            ' Opaque together with AllPaintingInWmPaint stops Windows Forms from erasing the
            ' background behind the Direct3D output.
            SetStyle(ControlStyles.Opaque Or ControlStyles.AllPaintingInWmPaint, True)

            Me.readyToDraw = True
            ' GameViewForm's background thread requests the repaints that run each frame.
            StartRun()
        End Sub

        ''' <summary>
        ''' Called from MapMake_Load; does nothing when no chat client exists.
        ''' </summary>
        Public Sub AddChatHandlers()
            If Not IsNothing(SelsaNix.Form1.chatClient) Then ' be sure it's a valid object
                ' Make sure we're not adding the method twice
                RemoveHandler SelsaNix.Form1.chatClient.MessageReceived, AddressOf ReceiveAMessage

                ' Add the method to the receive message event.
                AddHandler SelsaNix.Form1.chatClient.MessageReceived, AddressOf ReceiveAMessage
            End If
        End Sub
        ''' <summary>
        ''' Called from MapMake_FormClosing, so the shared chat client stops calling into a closed
        ''' form.
        ''' </summary>
        Public Sub RemoveChatHandlers()
            If Not IsNothing(SelsaNix.Form1.chatClient) Then ' be sure it's a valid object
                ' remove method from receive event
                RemoveHandler SelsaNix.Form1.chatClient.MessageReceived, AddressOf ReceiveAMessage
            End If
        End Sub

        ''' <summary>
        ''' Shared, so it runs without an instance; it only touches Form1's shared flags and
        ''' rtimewtlocal.
        ''' </summary>
        Public Shared Sub resetvariables()
            'grow and shrink are reset at start, the local wait time is taken from the main form
            SelsaNix.Form1.bolgrow = False
            SelsaNix.Form1.bolsmall = False
            rtimewtlocal = SelsaNix.Form1.rtimewt

        End Sub

        ''' <summary>
        ''' Keeps the last five chat lines in Form1's shared arrays, which the draw pass shows.
        ''' Server messages containing 'has logged on' also record the name: 'A B has logged on'
        ''' gives 'AB', and 'A has logged on' gives 'A'.
        ''' </summary>
        Public Shared Sub storeMessages(sUserName As String, sMessage As String, cMessageColor As Color)
            'flag new message to form1
            SelsaNix.Form1.bolnewmessage = True

            If sUserName = "Server" Then
                ' get user name out of message
                Dim iCheck As Integer = sMessage.IndexOf("has logged on")

                If iCheck > -1 Then
                    ' is a new login message
                    Dim sToMessage() As String = Split(sMessage, " ")
                    strjuston = sToMessage(0)
                    If sToMessage(1) <> "has" Then strjuston += sToMessage(1)
                    boljuston = True

                    'initialise logon message
                    r_juston = 6
                End If
            Else
                ' Any message not from the server ends the logon notice.
                boljuston = False
            End If

            If SelsaNix.Form1.inummess < 5 Then
                'message is less than 5 lines append it
                SelsaNix.Form1.sTextMessage(SelsaNix.Form1.inummess) = "{ " & sUserName & " } " & sMessage.Replace(vbLf, " - ")
                ' do the same for the message colour
                SelsaNix.Form1.cOnMapColour(SelsaNix.Form1.inummess) = cMessageColor
                SelsaNix.Form1.inummess += 1
            Else
                ' Messages is >4 lines so we must remove first line and append new line to end - only show the last 5
                ' shift text message arrays
                For i As Integer = 0 To 3
                    SelsaNix.Form1.sTextMessage(i) = SelsaNix.Form1.sTextMessage(i + 1)
                    SelsaNix.Form1.cOnMapColour(i) = SelsaNix.Form1.cOnMapColour(i + 1)
                Next i
                ' add new text message
                SelsaNix.Form1.sTextMessage(4) = "{ " & sUserName & " } " & sMessage.Replace(vbLf, " - ")
                SelsaNix.Form1.cOnMapColour(4) = cMessageColor
            End If
        End Sub

        ''' <summary>
        ''' Chat client event handler, attached in AddChatHandlers.
        ''' </summary>
        Public Shared Sub ReceiveAMessage(sender As Object, messageInfo As FYMChat.ChatClient.ChatMessageInfo)
            'store message
            storeMessages(messageInfo.username, messageInfo.message, messageInfo.messageColor)
        End Sub
#End Region

#Region "Graphics"
        ''' <summary>
        ''' Builds the eight Direct3D fonts that Draw2DText and Draw2DTextNoShadow select by index:
        ''' 0 is Times New Roman 10 bold, 1 to 4 are Times New Roman 9, 12, 16 and 24, 5 and 6 are
        ''' MS Sans Serif 8 and 7, and 7 is Courier New 9.
        ''' </summary>
        Private Sub initialisegraphics()
            'set up the direct3d device for the window
            If Not InitialiseGraphicsDevice() Then
                ' Stops MapMake_Load here, before any textures or map data are built.
                Throw New Exception("Unable to find graphics device")
            End If

            'specifying the possible fonts
            ReDim fonts(7)
            Dim fnt0 As New System.Drawing.Font("Times New Roman", 10, FontStyle.Bold)
            fonts(0) = New Microsoft.DirectX.Direct3D.Font(graphicsdevice, fnt0)

            Dim fnt1 As New System.Drawing.Font("Times New Roman", 9, FontStyle.Regular)
            fonts(1) = New Microsoft.DirectX.Direct3D.Font(graphicsdevice, fnt1)

            Dim fnt2 As New System.Drawing.Font("Times new Roman", 12, FontStyle.Regular)
            fonts(2) = New Microsoft.DirectX.Direct3D.Font(graphicsdevice, fnt2)

            Dim fnt3 As New System.Drawing.Font("Times New Roman", 16, FontStyle.Regular)
            fonts(3) = New Microsoft.DirectX.Direct3D.Font(graphicsdevice, fnt3)

            Dim fnt4 As New System.Drawing.Font("Times New Roman", 24, FontStyle.Regular)
            fonts(4) = New Microsoft.DirectX.Direct3D.Font(graphicsdevice, fnt4)

            Dim fnt5 As New System.Drawing.Font("MS Sans Serif", 8, FontStyle.Regular)
            fonts(5) = New Microsoft.DirectX.Direct3D.Font(graphicsdevice, fnt5)

            Dim fnt6 As New System.Drawing.Font("MS Sans Serif", 7, FontStyle.Regular)
            fonts(6) = New Microsoft.DirectX.Direct3D.Font(graphicsdevice, fnt6)

            Dim fnt7 As New System.Drawing.Font("Courier New", 9, FontStyle.Regular)
            fonts(7) = New Microsoft.DirectX.Direct3D.Font(graphicsdevice, fnt7)

            ' One sprite batch draws the background tiles and the chat background each frame.
            spriteimage = New Microsoft.DirectX.Direct3D.Sprite(graphicsdevice)
        End Sub

        ''' <summary>
        ''' Returns how many 1024-pixel tiles cover a dimension while leaving at least 40 spare
        ''' pixels. A size up to 2008 gives 2, 2009 to 3032 gives 3, and so on; for example, 3000
        ''' needs 3 tiles. Sizes from 12245 to 21000 give 21, and larger sizes match no case, so the
        ''' function returns 0.
        ''' </summary>
        Private Function fnlimits(ByVal ilim As Integer) As Integer
            'large images are split into tiles and use multiple textures
            'tiles are 1024x1024 to allow some flexibility when drawing

            Select Case ilim
                Case 0 To 1 * TEXTURE_TILE_SIZE - 40
                    Return 2
                Case 1 * TEXTURE_TILE_SIZE - 39 To 2 * TEXTURE_TILE_SIZE - 40
                    Return 2
                Case 2 * TEXTURE_TILE_SIZE - 39 To 3 * TEXTURE_TILE_SIZE - 40
                    Return 3
                Case 3 * TEXTURE_TILE_SIZE - 39 To 4 * TEXTURE_TILE_SIZE - 40
                    Return 4
                Case 4 * TEXTURE_TILE_SIZE - 39 To 5 * TEXTURE_TILE_SIZE - 40
                    Return 5
                Case 5 * TEXTURE_TILE_SIZE - 39 To 6 * TEXTURE_TILE_SIZE - 40
                    Return 6
                Case 6 * TEXTURE_TILE_SIZE - 39 To 7 * TEXTURE_TILE_SIZE - 40
                    Return 7
                Case 7 * TEXTURE_TILE_SIZE - 39 To 8 * TEXTURE_TILE_SIZE - 40
                    Return 8
                Case 8 * TEXTURE_TILE_SIZE - 39 To 9 * TEXTURE_TILE_SIZE - 40
                    Return 9
                Case 9 * TEXTURE_TILE_SIZE - 39 To 10 * TEXTURE_TILE_SIZE - 40
                    Return 10
                Case 10 * TEXTURE_TILE_SIZE - 39 To 11 * TEXTURE_TILE_SIZE - 40
                    Return 11
                Case 11 * TEXTURE_TILE_SIZE - 39 To 12244
                    Return 12
                Case 12245 To 21000
                    Return 21 'just go for maximum, even if some of it will be unused
            End Select
        End Function

        ''' <summary>
        ''' Splits the background JPG into 1024-pixel tiles cached as
        ''' '&lt;yardref&gt;-NB&lt;index&gt;.jpg' in the construction textures folder. When all
        ''' expected tile files exist, they are loaded directly. Otherwise blank textures are made,
        ''' the whole image is copied tile by tile from a scratch surface, and each tile is saved
        ''' for next time. Cached tiles are reused without being compared to the source image.
        ''' </summary>
        Private Sub loadimage()
            Dim filepath As String = Form1.gameDataPaths.GetConstructionDataFilepath(Form1.iyardref, "jpg")
            Dim texturedirpath As String = Form1.gameDataPaths.ConstructionTexturesDirPath

            'Make sure the texture directory exists. This is especially an issue with fresh copies of the game
            If Not IO.Directory.Exists(texturedirpath) Then
                IO.Directory.CreateDirectory(texturedirpath)
            End If

            'when loading jpg through texture loader it automatically resizes the image to a power of 2.
            'solution was to introduce bitmap to the surface, then convert to texture.

            ' need to determine number of horizontal tiles
            'start by calculating max image size
            Using backgroundImage As Image = Image.FromFile(filepath)
                intMaxX = backgroundImage.Width
                intMaxY = backgroundImage.Height
            End Using

            ' calculate maximum x tiles required
            ixtex = fnlimits(intMaxX)
            ' calculate maximum y tiles required
            iytex = fnlimits(intMaxY)
            _texCoordCalc = New ElroBex.TextureDrawCoordCalculator(TEXTURE_TILE_SIZE, ixtex, iytex)

            Me.Cursor = Cursors.WaitCursor

            ' ReDim with n gives indices 0 to n, one slot more than there are tiles.
            ReDim backgroundTextures(ixtex * iytex)

            Dim teximage As Boolean

            Dim itile As Integer

            teximage = True
            ' A single missing tile file sends the load down the rebuild path for all tiles.
            For itile = 0 To ixtex * iytex - 1
                If Not IO.File.Exists(IO.Path.Combine(texturedirpath, CStr(Form1.iyardref) & "-NB" & itile.ToString & ".jpg")) Then
                    teximage = False
                    Exit For
                End If
            Next itile

            If Not teximage Then
                'create textures and surfaces to hold image files

                For itile = 0 To ixtex * iytex
                    ' Direct3D restores managed-pool textures itself after a device reset, so
                    ' HandleResetDevice has nothing to do for them.
                    backgroundTextures(itile) = New Texture(graphicsdevice, TEXTURE_TILE_SIZE, TEXTURE_TILE_SIZE, 1, Usage.None, Microsoft.DirectX.Direct3D.Format.X8R8G8B8, Pool.Managed)
                Next itile
                iMaxTex = ixtex * iytex
            Else
                For itile = 0 To ixtex * iytex - 1
                    ' Cached tiles are already 1024 square, a power of two, so the loader's
                    ' resizing leaves them at tile size.
                    backgroundTextures(itile) = TextureLoader.FromFile(graphicsdevice, IO.Path.Combine(texturedirpath, CStr(Form1.iyardref) & "-NB" & itile.ToString & ".jpg"))
                Next itile
                iMaxTex = ixtex * iytex - 1
            End If

            ' Texture whose 50-by-15 region is repeated behind the chat lines when the chat
            ' background is on.
            texExitCtrl = TextureLoader.FromFile(graphicsdevice, Form1.gameDataPaths.GetTextureFilepath("ExitControl.jpg"))

            If Not teximage Then
                'load the full image into a surface, then copy each tile into its texture and save it to disk

                Me.Cursor = Cursors.Hand

                ' A scratch-pool surface is not bound by device texture size limits, so the full
                ' image fits; magenta is given as the colour key.
                imagesurface = graphicsdevice.CreateOffscreenPlainSurface(intMaxX, intMaxY, Microsoft.DirectX.Direct3D.Format.X8R8G8B8, Pool.Scratch)
                SurfaceLoader.FromFile(imagesurface, filepath, Microsoft.DirectX.Direct3D.Filter.None, Color.Magenta.ToArgb)

                Me.Cursor = Cursors.WaitCursor

                ' Tile index in rows-then-columns order, matching the cache file numbers; with
                ' ixtex 3, row 2 column 1 is tile 3.
                Dim ivar As Integer = 0

                For irow As Integer = 1 To iytex
                    ' Source rows for this tile row, clamped at the image edge: with a height of
                    ' 1500, row 2 copies rows 1024 to 1500. A tile row that starts past the edge
                    ' gets an empty rectangle.
                    Dim isource1y As Integer = (irow - 1) * TEXTURE_TILE_SIZE
                    Dim isource2y As Integer = (irow * TEXTURE_TILE_SIZE) - 1
                    If isource2y > intMaxY Then
                        isource2y = intMaxY
                        If isource2y < isource1y Then isource1y = isource2y
                    End If
                    For icol As Integer = 1 To ixtex
                        Dim isource1x As Integer = (icol - 1) * TEXTURE_TILE_SIZE
                        Dim isource2x As Integer = (icol * TEXTURE_TILE_SIZE) - 1
                        If isource2x > intMaxX Then
                            isource2x = intMaxX
                            If isource2x < isource1x Then isource1x = isource2x
                        End If
                        ' Releases the surface reference from the previous tile before taking the
                        ' next, since GetSurfaceLevel hands out a new reference each time.
                        If texsurface IsNot Nothing Then texsurface.Dispose()
                        texsurface = backgroundTextures(ivar).GetSurfaceLevel(0)

                        SurfaceLoader.FromSurface(texsurface, imagesurface, Rectangle.FromLTRB(isource1x, isource1y, isource2x, isource2y), Microsoft.DirectX.Direct3D.Filter.None, 0)

                        'save the image
                        SurfaceLoader.Save(IO.Path.Combine(texturedirpath, CStr(Form1.iyardref) & "-NB" & ivar.ToString & ".jpg"), ImageFileFormat.Jpg, texsurface)
                        ivar += 1
                    Next icol
                Next irow
                'after loading and saving image to disk, dispose of unneeded items releasing memory
                texsurface.Dispose()
                imagesurface.Dispose()
            End If

            Me.Cursor = Cursors.Cross

            ' From here on, intMaxX and intMaxY are scroll extents, not the image size: at least
            ' the view size, with the control panel height added to Y. For a 3000 by 1500 image in
            ' a 1200 by 800 view, they become 3000 and 1646.
            map_Height = ElroBex.GameViewForm.DrawHeight
            intMaxX = Math.Max(intMaxX, ElroBex.GameViewForm.DrawWidth)
            intMaxY = Math.Max(intMaxY, ElroBex.GameViewForm.DrawHeight) + MAPMAKE_CONTROL_PANEL_HEIGHT

            ' A freshly loaded map opens at its top-left corner.
            tophook = 0
            lefthook = 0
        End Sub

        ''' <summary>
        ''' ifnt indexes the eight fonts built in initialisegraphics. The layout rectangle runs from
        ''' (x, y) for a full view width and height, so text is clipped only by the view.
        ''' </summary>
        Private Sub Draw2DText(ByVal txt As String, ByVal x As Integer, ByVal y As Integer, ByVal c As Color, ByVal ifnt As Integer)
            '2D text drawn in 2 colours resulting in a shadow effect, see Draw2DTextNoShadow for the single colour version

            'uses 1 of the 8 possible fonts, and points to draw it.
            'Color is the colour that is required for the font
            fonts(ifnt).DrawText(Nothing, txt, New Rectangle(x + 1, y + 1, ElroBex.GameViewForm.DrawWidth, ElroBex.GameViewForm.DrawHeight), DrawTextFormat.None, Color.Black)
            fonts(ifnt).DrawText(Nothing, txt, New Rectangle(x, y, ElroBex.GameViewForm.DrawWidth, ElroBex.GameViewForm.DrawHeight), DrawTextFormat.None, c)
        End Sub

#End Region

#Region "Unclassified"

        ''' <summary>
        ''' Runs every frame from RunGameLoopAndDraw and replaces the selected section's whole
        ''' itrack value with the sum of the Form1 flags, so a type bit with no flag, such as 4096,
        ''' is dropped from the selected section. The sum is read elsewhere as a bit set through And
        ''' tests.
        ''' </summary>
        Private Sub SetTrackTypeFromUI()
            'The UI (on the MDIParent window) allows the user to set several track settings.
            'Here we retrieve those settings. We apply these settings only to the currently selected track.

            Dim typetrack As Integer

            If SelectedTrackID > -1 Then
                'typetrack = 0 = empty
                'first bit hide
                'second bit mainline
                'unload type = 4
                'turntable type = 8

                If SelsaNix.Form1.bolmainline Then
                    typetrack += ElroBex.TrackType.Mainline
                End If

                If SelsaNix.Form1.bolhidetrk Then
                    typetrack += ElroBex.TrackType.Hidden
                End If

                If SelsaNix.Form1.bolcross Then
                    typetrack += ElroBex.TrackType.Crossing
                End If

                If SelsaNix.Form1.bolhump Then
                    typetrack += ElroBex.TrackType.Hump
                End If

                If SelsaNix.Form1.bolunload Then
                    typetrack += ElroBex.TrackType.Unload
                End If

                If SelsaNix.Form1.boltable Then
                    typetrack += ElroBex.TrackType.Turntable
                End If

                If SelsaNix.Form1.bolfuel Then
                    typetrack += ElroBex.TrackType.Fuel
                End If

                If SelsaNix.Form1.bolrepair Then
                    typetrack += ElroBex.TrackType.Repair
                End If

                If SelsaNix.Form1.bolwash Then
                    typetrack += ElroBex.TrackType.Wash
                End If

                If SelsaNix.Form1.bolinspect Then
                    typetrack += ElroBex.TrackType.Inspect
                End If

                If SelsaNix.Form1.bolretard Then
                    typetrack += ElroBex.TrackType.Retarder
                End If

                If SelsaNix.Form1.bolloader Then
                    typetrack += ElroBex.TrackType.Load
                End If

                If SelsaNix.Form1.bolelectric Then
                    typetrack += ElroBex.TrackType.Electric
                End If

                If SelsaNix.Form1.boltlead Then
                    typetrack += ElroBex.TrackType.TTLead
                End If

                ' settrack then updates the colour index for the new type bits.
                itrack(SelectedTrackID) = typetrack
                settrack(SelectedTrackID)
            End If
        End Sub

        ''' <summary>
        ''' Returns the link array itself, not a copy, so indexing the result reads the live links
        ''' for that connection.
        ''' </summary>
        Private Function GetTrackConnArray(connectionID As ConnID) As Integer()
            If connectionID = ConnID.A Then
                Return intA
            ElseIf connectionID = ConnID.B Then
                Return intB
            ElseIf connectionID = ConnID.C Then
                Return intC
            ElseIf connectionID = ConnID.D Then
                Return intD
            Else
                Throw New Exception("Unknown track connection ID: " & connectionID.ToString)
            End If
        End Function

        ''' <summary>
        ''' Ctrl+A to Ctrl+D start a new section from the selected section's A, B, C or D
        ''' connection.
        ''' </summary>
        <ElroBex.KeyBinding(Keys.A Or Keys.Control)>
        Public Sub StartTrackSectionA()
            StartTrackSection(ConnID.A)
        End Sub
        <ElroBex.KeyBinding(Keys.B Or Keys.Control)>
        Public Sub StartTrackSectionB()
            StartTrackSection(ConnID.B)
        End Sub
        <ElroBex.KeyBinding(Keys.C Or Keys.Control)>
        Public Sub StartTrackSectionC()
            StartTrackSection(ConnID.C)
        End Sub
        <ElroBex.KeyBinding(Keys.D Or Keys.Control)>
        Public Sub StartTrackSectionD()
            StartTrackSection(ConnID.D)
        End Sub

        ''' <summary>
        ''' Lays out a provisional section from the end that owns the connection to the mouse; it is
        ''' linked only when the left click in MapMake_MouseDown commits it. The chosen flag and id
        ''' make drawlines show the provisional section in that connection's colour, and they tell
        ''' the commit which link of ioldline to set.
        ''' </summary>
        Private Sub StartTrackSection(connectionID As ConnID)
            ' Start laying a new track section at the end of an existing section, on a connection that is still empty.

            'nothing selected so no need to continue
            If SelectedTrackID < 0 Then
                Exit Sub
            End If

            'no extension allowed on already defined track inline
            If GetTrackConnArray(connectionID)(SelectedTrackID) <> SelectedTrackID Then
                Exit Sub
            End If

            bolABlue = False
            bolBBlue = False
            bolCRed = False
            bolDRed = False

            iAblue = -1
            iBblue = -1
            iCred = -1
            iDred = -1

            ioldline = SelectedTrackID

            ' Pressing another start key while already laying reuses the same provisional slot:
            ' with iballast 40, Ctrl+A makes section 41, and a later Ctrl+C still uses 41.
            If Not isTrackLayingActive Then
                iarraycntr += 1
            End If

            If connectionID = ConnID.A Then
                bolABlue = True
                iAblue = iarraycntr
            ElseIf connectionID = ConnID.B Then
                bolBBlue = True
                iBblue = iarraycntr
            ElseIf connectionID = ConnID.C Then
                bolCRed = True
                iCred = iarraycntr
            ElseIf connectionID = ConnID.D Then
                bolDRed = True
                iDred = iarraycntr
            End If

            ' Connections A and B belong to the (ipx1, ipy1) end, and C and D to the (ipx2, ipy2)
            ' end.
            If connectionID = ConnID.A Or connectionID = ConnID.B Then
                'finding other end of line
                ipx1(iarraycntr) = ipx1(SelectedTrackID)
                ipy1(iarraycntr) = ipy1(SelectedTrackID)
            Else
                'finding other end of line
                ipx1(iarraycntr) = ipx2(SelectedTrackID)
                ipy1(iarraycntr) = ipy2(SelectedTrackID)
            End If

            'set up second end of coordinates for line back to mouse position (allowing it to follow mouse on screen
            ipx2(iarraycntr) = CInt(mouse_x + lefthook)
            ipy2(iarraycntr) = CInt(mouse_y + tophook)

            isTrackLayingActive = True
        End Sub

        ''' <summary>
        ''' Keys A to D move the selection to the section joined at that connection of the selected
        ''' section.
        ''' </summary>
        <ElroBex.KeyBinding(Keys.A)>
        Public Sub MoveToConnA()
            MoveToConnectedTrack(ConnID.A)
        End Sub

        <ElroBex.KeyBinding(Keys.B)>
        Public Sub MoveToConnB()
            MoveToConnectedTrack(ConnID.B)
        End Sub

        <ElroBex.KeyBinding(Keys.C)>
        Public Sub MoveToConnC()
            MoveToConnectedTrack(ConnID.C)
        End Sub

        <ElroBex.KeyBinding(Keys.D)>
        Public Sub MoveToConnD()
            MoveToConnectedTrack(ConnID.D)
        End Sub

        ''' <summary>
        ''' A free connection holds the selected section's own ID, so moving along it leaves the
        ''' selection where it is. Any provisional section is dropped first.
        ''' </summary>
        Private Sub MoveToConnectedTrack(connectionID As ConnID)
            If SelectedTrackID < 0 Then
                Exit Sub
            End If

            CancelNewTrack()

            If connectionID = ConnID.A Then
                SelectedTrackID = intA(SelectedTrackID)
            ElseIf connectionID = ConnID.B Then
                SelectedTrackID = intB(SelectedTrackID)
            ElseIf connectionID = ConnID.C Then
                SelectedTrackID = intC(SelectedTrackID)
            ElseIf connectionID = ConnID.D Then
                SelectedTrackID = intD(SelectedTrackID)
            End If

            bolisswitch = False
            settrackcolours()
        End Sub

        ''' <summary>
        ''' Escape first drops a section being laid; only when none is being laid does it clear the
        ''' selection.
        ''' </summary>
        <ElroBex.KeyBinding(Keys.Escape)>
        Public Sub CancelSelection()
            If isTrackLayingActive Then
                CancelNewTrack()
            Else
                DeselectTrack()
            End If
        End Sub

        ''' <summary>
        ''' Drops the provisional section by moving the counter back to the last committed ID. Its
        ''' array slots are left as they are and get overwritten when the next section is made.
        ''' </summary>
        Private Sub CancelNewTrack()
            iarraycntr = iballast
            isTrackLayingActive = False
        End Sub

        ''' <summary>
        ''' resetall runs even when nothing is selected, so Escape also clears the map checks, copy
        ''' mode and label fields.
        ''' </summary>
        Private Sub DeselectTrack()
            'Deselect the current track.
            If SelectedTrackID > -1 Then
                isTrackLayingActive = False
                SelectedTrackID = -1

                resetcolours()
            End If

            resetall()
        End Sub

        ''' <summary>
        ''' Clears each link in both directions, frees the section's exit number and marks it
        ''' deleted with intA = -1; IDs are not reused or compacted. The return value is the last
        ''' neighbour found in the order B, D, C, A, so A wins when present: with A = 5 and C = 9 it
        ''' returns 5, and a section with no neighbours returns 0.
        ''' </summary>
        Public Function DeleteTrackSection(tsID As Integer) As Integer
            'Remove all links from other tracks to the track at the given tsID. Then remove the track at tsID.
            Dim retval As Integer = 0

            If intB(tsID) <> tsID Then
                retval = intB(tsID)

                DisconnectTrackSection(intB(tsID), tsID)
                DisconnectTrackSection(tsID, intB(tsID))
            End If

            If intD(tsID) <> tsID Then
                retval = intD(tsID)

                DisconnectTrackSection(intD(tsID), tsID)
                DisconnectTrackSection(tsID, intD(tsID))
            End If

            If intC(tsID) <> tsID Then
                retval = intC(tsID)

                DisconnectTrackSection(intC(tsID), tsID)
                DisconnectTrackSection(tsID, intC(tsID))
            End If

            If intA(tsID) <> tsID Then
                retval = intA(tsID)

                DisconnectTrackSection(intA(tsID), tsID)
                DisconnectTrackSection(tsID, intA(tsID))
            End If

            ReleaseExit(tsID)
            intA(tsID) = -1
            settrackcolours()

            Return retval
        End Function

        ''' <summary>
        ''' Delete key. It does nothing with no selection or with section 0; afterwards the
        ''' selection moves to a neighbour, so repeated presses delete along a line.
        ''' </summary>
        <ElroBex.KeyBinding(Keys.Delete)>
        Public Sub DeleteSelectedTrackSection()
            'Remove all links from other tracks to the currently selected track. Then remove the selected track.
            If SelectedTrackID = -1 OrElse SelectedTrackID = 0 Then
                Exit Sub
            End If

            isTrackLayingActive = False

            SelectedTrackID = DeleteTrackSection(SelectedTrackID)
            settrackcolours()
        End Sub

        ''' <summary>
        ''' Enter sends the parent window's chat box text when it is not empty and a chat client
        ''' exists, then clears the box.
        ''' </summary>
        <ElroBex.KeyBinding(Keys.Return)>
        Public Sub SendCurrentChatMessage()
            If Not Me.Form1.ChatTextBox.Text = vbNullString AndAlso Not IsNothing(SelsaNix.Form1.chatClient) Then
                'send the message
                SelsaNix.Form1.chatClient.SendChatMessage(Me.Form1.ChatTextBox.Text)
                Me.Form1.ChatTextBox.Text = vbNullString
            End If
        End Sub

        ''' <summary>
        ''' Y toggles the chat background drawn in RunGameLoopAndDraw.
        ''' </summary>
        <ElroBex.KeyBinding(Keys.Y)>
        Public Sub ToggleChatBackground()
            bolbackground = Not bolbackground
        End Sub

        ''' <summary>
        ''' Ctrl+H hides or shows the track lines and ballast; end points still draw in map design
        ''' mode.
        ''' </summary>
        <ElroBex.KeyBinding(Keys.H Or Keys.Control)>
        Public Sub ToggleHiddenTrack()
            SelsaNix.Form1.bolhidetrack = Not SelsaNix.Form1.bolhidetrack
        End Sub

        ''' <summary>
        ''' Q toggles drawing of each switch's common leg in drawlines.
        ''' </summary>
        <ElroBex.KeyBinding(Keys.Q)>
        Public Sub ToggleCommonLegDisplay()
            SelsaNix.Form1.bolfymview = Not SelsaNix.Form1.bolfymview
        End Sub

        ''' <summary>
        ''' Shift+D toggles the overlay showing the frame rate and the mouse position in map space.
        ''' </summary>
        <ElroBex.KeyBinding(Keys.D Or Keys.Shift)>
        Public Sub DisplayInfo()
            bolfps = Not bolfps
        End Sub

        ''' <summary>
        ''' Home and End set doMoveEnd1 and raise bolswap, which checkbuttons handles on a later
        ''' frame when a section is selected.
        ''' </summary>
        <ElroBex.KeyBinding(Keys.Home)>
        Public Sub MakeABEndActive()
            doMoveEnd1 = False
            SelsaNix.Form1.bolswap = True
        End Sub

        <ElroBex.KeyBinding(Keys.End)>
        Public Sub MakeCDEndActive()
            doMoveEnd1 = True
            SelsaNix.Form1.bolswap = True
        End Sub

        ''' <summary>
        ''' G starts a half-turn animation of the selected section when its type is exactly
        ''' Turntable with no other bits; a second press stops it. The swept circle's circumference,
        ''' pi times the section length, sets the rotation rate in turntable: a 100-pixel section
        ''' gives about 314.2.
        ''' </summary>
        <ElroBex.KeyBinding(Keys.G)>
        Public Sub ToggleAnimateTurntable()
            If bolturntableactive Then
                bolturntableactive = False
            ElseIf SelectedTrackID > -1 Then
                If itrack(SelectedTrackID) = ElroBex.TrackType.Turntable And Not bolturntableactive Then
                    ttangle = 0
                    ' The turntable turns about the section's midpoint, its ends taken relative
                    ' to it; the section is the diameter of the circle it sweeps.
                    ptorigin = New Point(CInt((ipx1(SelectedTrackID) + ipx2(SelectedTrackID)) / 2), CInt((ipy1(SelectedTrackID) + ipy2(SelectedTrackID)) / 2))
                    ptTTx1 = ipx1(SelectedTrackID) - ptorigin.X
                    ptTTy1 = ipy1(SelectedTrackID) - ptorigin.Y
                    ptTTx2 = ipx2(SelectedTrackID) - ptorigin.X
                    ptTTy2 = ipy2(SelectedTrackID) - ptorigin.Y
                    ttcircumference = CSng(Math.PI * Math.Sqrt((ipx2(SelectedTrackID) - ipx1(SelectedTrackID)) ^ 2 + (ipy2(SelectedTrackID) - ipy1(SelectedTrackID)) ^ 2))
                    bolturntableactive = True
                End If
            End If
        End Sub
#End Region

#Region "Map Checks"

        ''' <summary>
        ''' Tab turns off the check highlights and clears the five output fields.
        ''' </summary>
        <ElroBex.KeyBinding(Keys.Tab)>
        Public Sub DisableMapChecks()
            doHaveDeadTracks = False
            boldrawswitch = False
            doHaveSwitchProblems = False
            doShowSwitchOperation = False
            doHaveShortTracks = False
            doHaveSidingsForCar = False

            Me.Form1.OutputLabel1.Text = vbNullString
            Me.Form1.OutputTextBox1.Text = vbNullString
            Me.Form1.OutputLabel2.Text = vbNullString
            Me.Form1.OutputTextBox2.Text = vbNullString
            Me.Form1.OutputLabel3.Text = vbNullString
            Me.Form1.OutputTextBox3.Text = vbNullString
            Me.Form1.OutputLabel4.Text = vbNullString
            Me.Form1.OutputTextBox4.Text = vbNullString
            Me.Form1.OutputLabel5.Text = vbNullString
            Me.Form1.OutputTextBox5.Text = vbNullString
        End Sub

        ''' <summary>
        ''' Ctrl+1 to Ctrl+4 move the chat lines to one of the itxtpos heights.
        ''' </summary>
        <ElroBex.KeyBinding(Keys.D1 Or Keys.Control)>
        Public Sub SetChatPosition1()
            chatDisplayPosition = 0
        End Sub

        <ElroBex.KeyBinding(Keys.D2 Or Keys.Control)>
        Public Sub SetChatPosition2()
            chatDisplayPosition = 1
        End Sub

        <ElroBex.KeyBinding(Keys.D3 Or Keys.Control)>
        Public Sub SetChatPosition3()
            chatDisplayPosition = 2
        End Sub

        <ElroBex.KeyBinding(Keys.D4 Or Keys.Control)>
        Public Sub SetChatPosition4()
            chatDisplayPosition = 3
        End Sub

#End Region

#Region "Track Operations"
        ''' <summary>
        ''' Polled every frame. In the main ElseIf chain, only the first raised Form1 flag is
        ''' handled and cleared, so other flags wait for later frames; bolaclick and the check flags
        ''' further down are tested separately each frame. The chain and bolaclick need a selected
        ''' section.
        ''' </summary>
        Private Sub checkbuttons()
            'routine that calls the associated calls for the track setting buttons, operational like a cascade if/then statement, just linked to buttons

            'resets the slope of the track so that it can be ascertained if it has a valid gradient that can have a copy track

            If SelectedTrackID > -1 Then

                ' A vertical section would divide by zero, so 1000 times dy stands in, which keeps
                ' the sign and lands well outside the copy slope bands.
                If ipx1(SelectedTrackID) = ipx2(SelectedTrackID) Then
                    sSlope = 1000.0 * (ipy1(SelectedTrackID) - ipy2(SelectedTrackID))
                Else
                    sSlope = (ipy1(SelectedTrackID) - ipy2(SelectedTrackID)) / (ipx1(SelectedTrackID) - ipx2(SelectedTrackID))
                End If

                ' Auto-line flags are honoured only when no provisional section exists, that is,
                ' when iarraycntr still equals iballast.
                If SelsaNix.Form1.bolAline And iarraycntr = iballast Then
                    StartTrackSectionA()
                    SelsaNix.Form1.bolAline = False
                ElseIf SelsaNix.Form1.bolBline And iarraycntr = iballast Then
                    StartTrackSectionB()
                    SelsaNix.Form1.bolBline = False
                ElseIf SelsaNix.Form1.bolCline And iarraycntr = iballast Then
                    StartTrackSectionC()
                    SelsaNix.Form1.bolCline = False
                ElseIf SelsaNix.Form1.bolDline And iarraycntr = iballast Then
                    StartTrackSectionD()
                    SelsaNix.Form1.bolDline = False
                ElseIf SelsaNix.Form1.boldelete Then
                    DeleteSelectedTrackSection()
                    SelsaNix.Form1.boldelete = False
                ElseIf SelsaNix.Form1.bolset Then
                    ' The label type serves as both the font and the label type, and plus 16 as
                    ' the colour index; the text is placed at the section midpoint.
                    ifont(SelectedTrackID) = SelsaNix.Form1.itextfont
                    ilabeltype(SelectedTrackID) = SelsaNix.Form1.itextfont
                    itextcol(SelectedTrackID) = SelsaNix.Form1.itextfont + 16
                    strtext(SelectedTrackID) = SelsaNix.Form1.strmaptext
                    CalculateTextCoordinates(SelectedTrackID)
                    SelsaNix.Form1.bolset = False
                ElseIf SelsaNix.Form1.iexiterror = 1 Then
                    'exit number error - select another exit number
                    SelsaNix.Form1.iexiterror = 0
                    iexerror = 5
                    SelsaNix.Form1.inewexit = 0
                    Me.Form1.ExitCheckBox.Checked = False
                    Me.Form1.ExitNumberComboBox.SelectedIndex = 0
                ElseIf SelsaNix.Form1.iexiterror = 2 Then
                    iexerror2 = 5
                    SelsaNix.Form1.inewexit = 0
                    SelsaNix.Form1.iexiterror = 0
                    Me.Form1.ExitCheckBox.Checked = False
                    Me.Form1.ExitNumberComboBox.SelectedIndex = 0
                ElseIf SelsaNix.Form1.bolexit Then
                    SelsaNix.Form1.bolexit = False
                    intExit(SelectedTrackID) = SelsaNix.Form1.inewexit
                    CalculateTextCoordinates(SelectedTrackID)

                    CalculateTextCoordinates(SelectedTrackID)
                ElseIf SelsaNix.Form1.bolremoveexit Then
                    SelsaNix.Form1.bolremoveexit = False
                    intExit(SelectedTrackID) = 0
                ElseIf SelsaNix.Form1.bolsidenumber Then
                    SelsaNix.Form1.bolsidenumber = False
                    ' Siding numbers are stored negated, so they share intExit with exit numbers.
                    intExit(SelectedTrackID) = -SelsaNix.Form1.isidenum
                    CalculateTextCoordinates(SelectedTrackID)
                ElseIf SelsaNix.Form1.bolcopy And Not SelsaNix.Form1.bolcopyto Then
                    isTrackLayingActive = False
                    icopy = SelectedTrackID
                    SelsaNix.Form1.bolcopyto = True
                    icopyto = 0
                ElseIf SelsaNix.Form1.bolcopyto Then
                    'determine the slope of the track to enable the matching copy buttons
                    If ipx1(SelectedTrackID) = ipx2(SelectedTrackID) Then
                        sSlope = 1000.0 * (ipy1(SelectedTrackID) - ipy2(SelectedTrackID))
                    Else
                        sSlope = (ipy1(SelectedTrackID) - ipy2(SelectedTrackID)) / (ipx1(SelectedTrackID) - ipx2(SelectedTrackID))
                    End If

                    ' Slope bands pick which pair of copy buttons is enabled. A slope of 0.2 gives
                    ' class 0 (up and down), 1.0 gives class 3 (up-right and down-left), -1.0
                    ' gives class 2 (down-right and up-left), and 3.0 or a vertical section gives
                    ' class 1 (left and right).
                    If sSlope >= -0.6 And sSlope <= 0.6 Then
                        islope = 0
                    ElseIf sSlope < -1.6 Or sSlope > 1.6 Then
                        islope = 1
                    ElseIf sSlope < -0.6 And sSlope > -1.6 Then
                        islope = 2
                    Else
                        islope = 3
                    End If

                    ' The buttons are rebuilt only when the class changes; 1000000 is the reset
                    ' value that forces a rebuild.
                    If islope <> SelsaNix.Form1.ilastslope Or SelsaNix.Form1.ilastslope = 1000000 Then
                        SelsaNix.Form1.ilastslope = islope
                        Me.Form1.DisableTrackCopyButtons()
                        If islope = 1 Then
                            Me.Form1.CopyTrackRightButton.Enabled = True
                            Me.Form1.CopyTrackRightButton.ForeColor = Color.Green
                            Me.Form1.CopyTrackLeftButton.Enabled = True
                            Me.Form1.CopyTrackLeftButton.ForeColor = Color.Green
                        ElseIf islope = 0 Then
                            Me.Form1.CopyTrackUpButton.Enabled = True
                            Me.Form1.CopyTrackUpButton.ForeColor = Color.Green
                            Me.Form1.CopyTrackDownButton.Enabled = True
                            Me.Form1.CopyTrackDownButton.ForeColor = Color.Green
                        ElseIf islope = 2 Then
                            Me.Form1.CopyTrackDownRightButton.Enabled = True
                            Me.Form1.CopyTrackDownRightButton.ForeColor = Color.Green
                            Me.Form1.CopyTrackUpLeftButton.Enabled = True
                            Me.Form1.CopyTrackUpLeftButton.ForeColor = Color.Green
                        ElseIf islope = 3 Then
                            Me.Form1.CopyTrackUpRightButton.Enabled = True
                            Me.Form1.CopyTrackUpRightButton.ForeColor = Color.Green
                            Me.Form1.CopyTrackDownLeftButton.Enabled = True
                            Me.Form1.CopyTrackDownLeftButton.ForeColor = Color.Green
                        End If
                        Me.Form1.label2.BackColor = Color.Green
                    End If
                ElseIf SelsaNix.Form1.bolresetvals Then
                    SelsaNix.Form1.bolresetvals = False
                    SelsaNix.Form1.ilastslope = 1000000
                    icopy = 0
                    icopyto = 0
                    Me.Form1.DisableTrackCopyButtons()
                ElseIf SelsaNix.Form1.bollhs Then
                    SelsaNix.Form1.bollhs = False
                    swaplegs(0)
                ElseIf SelsaNix.Form1.bolrhs Then
                    SelsaNix.Form1.bolrhs = False
                    swaplegs(1)
                ElseIf SelsaNix.Form1.bolxop Then
                    SelsaNix.Form1.bolxop = False
                    ' Passing -1 lays three straight sections in line from the free end.
                    Me.createswitch(-1)
                ElseIf SelsaNix.Form1.bolLinear Then
                    SelsaNix.Form1.bolLinear = False
                    linearRpt()
                ElseIf SelsaNix.Form1.bolcurve Then
                    SelsaNix.Form1.bolcurve = False
                    curveRpt()
                ElseIf SelsaNix.Form1.bolswap Then
                    ' Inverts which end edits act on and colours SwapButton to match: cyan for the
                    ' A/B end, pink for the C/D end.
                    If doMoveEnd1 Then
                        doMoveEnd1 = False
                        Me.Form1.SwapButton.BackColor = Color.FromArgb(255, 128, 255)
                    Else
                        doMoveEnd1 = True
                        Me.Form1.SwapButton.BackColor = Color.Cyan
                    End If
                    SelsaNix.Form1.bolswap = False
                ElseIf SelsaNix.Form1.bolcopyfwd Then
                    SelsaNix.Form1.bolcopyfwd = False
                    CopyTrackSettingsForwards()
                ElseIf SelsaNix.Form1.bolcopyrear Then
                    SelsaNix.Form1.bolcopyrear = False
                    CopyTrackSettingsBackwards()
                End If

                ' Each copy click adds one parallel section. This sits outside the ElseIf chain,
                ' so it can run in the same frame as another flag.
                If SelsaNix.Form1.bolaclick Then
                    SelsaNix.Form1.bolaclick = False
                    copyline()
                End If
            End If

            'section that determines the buttons on the top bar that arent specifically track related
            If SelsaNix.Form1.bolsave Then
                'save track section (control save)
                SaveMap()
                SelsaNix.Form1.bolsave = False
            End If

            ' This flag and those below are handled whether or not a section is selected.
            If SelsaNix.Form1.FlagCheckDeadEndTracks Then
                SelsaNix.Form1.FlagCheckDeadEndTracks = False
                If SelectedTrackID > -1 Then
                    SelectedTrackID = -1
                    resetcolours()
                End If
                'if a track is selected, this changes the colour, so the track is returned to its original colour first.
                CheckDeadEndTracks()
            End If

            If SelsaNix.Form1.FlagFindSidingsForCar Then
                SelsaNix.Form1.FlagFindSidingsForCar = False
                If SelectedTrackID > -1 Then
                    SelectedTrackID = -1
                    resetcolours()
                End If
                'if a track is selected, this changes the colour, so the track is returned to its original colour first.
                FindSidingsForCar()
            End If

            ' Both switch flags use DisplaySwitches. doShowSwitchOperation, copied before the
            ' flags are cleared, decides whether it animates the switches or checks leg lengths.
            If SelsaNix.Form1.FlagCheckSwitchOperation Or SelsaNix.Form1.FlagCheckSwitchLengths Then
                doShowSwitchOperation = SelsaNix.Form1.FlagCheckSwitchOperation
                SelsaNix.Form1.FlagCheckSwitchOperation = False
                SelsaNix.Form1.FlagCheckSwitchLengths = False
                DisplaySwitches()
            End If

            If SelsaNix.Form1.FlagCheckSectionLength Then
                SelsaNix.Form1.FlagCheckSectionLength = False
                ' The highlight flag is set before the check, so drawlines flashes whatever the
                ' check finds.
                doHaveShortTracks = True
                CheckShortTracks()
            End If

            ' Outside map design mode this refreshes the switch tables; inside it, the request is
            ' just cleared.
            If SelsaNix.Form1.FlagDisplaySwitches Then
                If Not SelsaNix.Form1.bolmapdesign Then
                    DisplaySwitches()
                End If

                'the flag allows a single stage run through the routine
                SelsaNix.Form1.FlagDisplaySwitches = False
            End If

            If SelsaNix.Form1.bolcarcheck Then
                boldisplaycar = True
                SelsaNix.Form1.bolcarcheck = False
                checkcars()
            End If
        End Sub

        ''' <summary>
        ''' Runs only on a section whose four links all differ, which allows at most one free
        ''' connection. i = 0 swaps the C and D links and i = 1 swaps A and B, and only when both
        ''' links of that pair point at other sections. Neighbours keep their links back, so only
        ''' which leg counts as which changes.
        ''' </summary>
        Private Sub swaplegs(ByVal i As Integer)
            ' protection for cross etc where 3 legs only used
            If SelectedTrackID = -1 Then Exit Sub

            If Not intA(SelectedTrackID) = intB(SelectedTrackID) And
                Not intA(SelectedTrackID) = intC(SelectedTrackID) And
                Not intA(SelectedTrackID) = intD(SelectedTrackID) And
                Not intB(SelectedTrackID) = intC(SelectedTrackID) And
                Not intB(SelectedTrackID) = intD(SelectedTrackID) And
                Not intC(SelectedTrackID) = intD(SelectedTrackID) Then

                Dim ito As Integer

                'swaps legs 0=left hand, 1=right hand

                If i = 0 Then
                    If Not intC(SelectedTrackID) = SelectedTrackID And
                        Not intD(SelectedTrackID) = SelectedTrackID Then
                        ito = intC(SelectedTrackID)
                        intC(SelectedTrackID) = intD(SelectedTrackID)
                        intD(SelectedTrackID) = ito
                    End If
                Else
                    If Not intA(SelectedTrackID) = SelectedTrackID And
                        Not intB(SelectedTrackID) = SelectedTrackID Then
                        'if neither leg is joined then a turn function is redundant

                        ito = intA(SelectedTrackID)
                        intA(SelectedTrackID) = intB(SelectedTrackID)
                        intB(SelectedTrackID) = ito
                    End If
                End If

            End If
            settrackcolours()
        End Sub

        ''' <summary>
        ''' Flags load and unload sections for the car chosen in the modal dialog. With icarvalue
        ''' Nothing, only sections whose mask is 0 are flagged; otherwise a section is flagged when
        ''' its mask shares a bit with the car's BitMask. For example, mask 6 and BitMask 2 match,
        ''' while mask 4 and BitMask 2 do not.
        ''' </summary>
        Private Sub FindSidingsForCar()
            'routine to check all track sections configured for loading that can accept a particular car type

            If iarraycntr = 0 Then
                Exit Sub
            End If

            fulcars = New ulcheckform()
            fulcars.ShowDialog(Me)

            'start by dimensioning array used for flashing objects
            ReDim iproblem(idim)
            doHaveSidingsForCar = False

            For k = 1 To iarraycntr
                If CBool(itrack(k) And ElroBex.TrackType.Unload) Or CBool(itrack(k) And ElroBex.TrackType.Load) Then
                    'if clause points at general cars
                    If icarvalue Is Nothing Then
                        If ulMask(k) = 0 Then
                            'flag all tracks
                            iproblem(k) = 1
                            doHaveSidingsForCar = True
                        End If
                    Else
                        If (CBool(ulMask(k) And icarvalue.BitMask)) Then
                            'flag all tracks
                            iproblem(k) = 1
                            doHaveSidingsForCar = True
                        End If
                    End If
                End If
            Next k
        End Sub

        ''' <summary>
        ''' Counts load and unload sidings per parent car type and counts sidings per local number,
        ''' using 0 for sections the numbering helper left unnumbered. It also lists local numbers
        ''' whose sidings differ in mask; a number is added on each mismatch, so three sidings
        ''' numbered 3 with masks 4, 6 and 8 list 3 twice.
        ''' </summary>
        Private Sub checkcars()
            'routine checks each unload/load track and the siding numbers assigned, and then shows the results per car type.

            If iarraycntr = 0 Then
                Exit Sub
            End If

            Dim iunloadcount As New Dictionary(Of ElroBex.CarType, Integer)
            Dim iloadingcount As New Dictionary(Of ElroBex.CarType, Integer)
            Dim localExits As New Dictionary(Of Integer, Integer)
            Dim conflictingSidings As New List(Of Integer)
            Dim sidingCarMasks As New Dictionary(Of Integer, Long)

            For Each car As ElroBex.CarType In ElroBex.GameData.ParentCarTypes
                iunloadcount(car) = 0
                iloadingcount(car) = 0
            Next

            ' The helper decides which sections count as sidings or exits, and what their numbers
            ' are; the loop below visits only its keys.
            sidingNumbers = ElroBex.SidingNumberAssignments.FromTrackArrays(iarraycntr, itrack, ulMask, intExit,
                                                                              intA, intB, intC, intD, ipx1, ipy1, ipx2, ipy2)

            'iterate through loading/unloading/exit tracks
            For Each trackID In sidingNumbers.Keys
                ' An Integer And used as a condition is True when any bit is set.
                If itrack(trackID) And ElroBex.TrackType.Unload Then
                    For Each car In ElroBex.GameData.ParentCarTypes
                        If ulMask(trackID) And car.BitMask Then
                            iunloadcount(car) += 1
                        End If
                    Next
                End If
                If itrack(trackID) And ElroBex.TrackType.Load Then
                    For Each car In ElroBex.GameData.ParentCarTypes
                        If ulMask(trackID) And car.BitMask Then
                            iloadingcount(car) += 1
                        End If
                    Next
                End If

                Dim exitNum As Integer = intExit(trackID)
                ' Negative intExit values are local sidings, numbered by their absolute value.
                If exitNum < 0 Then
                    'Local siding -- count the number of sidings with each number
                    Dim sidingNum = -exitNum
                    If localExits.ContainsKey(sidingNum) Then
                        localExits(sidingNum) += 1
                    Else
                        localExits(sidingNum) = 1
                    End If
                    'We do a simplistic check on what cars access sidings with the same number
                    'If the car lists differ, warn the user.
                    If Not sidingCarMasks.ContainsKey(sidingNum) Then
                        sidingCarMasks(sidingNum) = ulMask(trackID)
                    ElseIf ulMask(trackID) <> sidingCarMasks(sidingNum) Then
                        conflictingSidings.Add(sidingNum)
                    End If
                ElseIf sidingNumbers(trackID) = 0 Then
                    'Unnumbered exit or siding
                    If localExits.ContainsKey(0) Then
                        localExits(0) += 1
                    Else
                        localExits(0) = 1
                    End If
                End If
            Next

            ' Shown non-modally, so the editor keeps running while the counts are on screen.
            fcheckcars = New carcheckform(iloadingcount, iunloadcount, localExits, conflictingSidings)
            fcheckcars.Show()
        End Sub

        ''' <summary>
        ''' A section counts as a switch when its four links all differ. When its A or B link is
        ''' free, C is the active leg and D the dead leg; when C or D is free, A is active and B
        ''' dead. When none is free, it forms two switch entries, one for A/B and one for C/D. The
        ''' ial values, lever point and hand of each entry drive the drawing in drawlines.
        ''' </summary>
        Private Sub DisplaySwitches()
            'This routine works out what legs are active/dead and also the position of the levers. These parameters are stored in
            'arrays for use later in the update routine - which uses these parameters to draw the final image. In order to position the image correctly
            'the direction of travel is needed to calculate the handing of the lever (position compared to direction of travel)
            'array init
            ReDim intswitch(idim)
            ReDim intactiveleg(idim)
            ReDim intdeadleg(idim)
            ReDim ial(idim)
            ReDim ileverX1(idim)
            ReDim ileverY1(idim)
            ReDim iswtdirc(idim)
            ReDim ihand(idim)
            ReDim ileg(idim)
            ReDim iproblem(idim)
            inumprob = 0

            iswtcnt = 0
            For ioff = 1 To iarraycntr
                If Not itrack(ioff) And 4096 And intA(ioff) > -1 Then

                    'bit 12 is used for determining if a signal has been bypassed.

                    If intA(ioff) <> intB(ioff) And
                       intA(ioff) <> intC(ioff) And
                       intA(ioff) <> intD(ioff) And
                       intB(ioff) <> intC(ioff) And
                       intB(ioff) <> intD(ioff) And
                       intC(ioff) <> intD(ioff) Then

                        Dim iswitchtype As Integer = 1
                        'determine whether a switch leg is active or not, determined by existence of link between switchpoint and part of connect rail
                        'A to B example type A=1, active leg C=2, deadleg D=1
                        intswitch(iswtcnt) = ioff
                        If intA(ioff) = ioff Or intB(ioff) = ioff Then ' A or B is the switch point
                            intactiveleg(iswtcnt) = intC(ioff)
                            intdeadleg(iswtcnt) = intD(ioff)
                            ial(intC(ioff)) = 2
                            ial(intD(ioff)) = 1
                            iswtdirc(iswtcnt) = 1   ' Right handed switch

                            'section below determines if leverx y is at x1,y1 or x2 y2
                            If ipx1(ioff) = ipx1(intC(ioff)) And ipy1(ioff) = ipy1(intC(ioff)) Or ipx1(ioff) = ipx2(intC(ioff)) And ipy1(ioff) = ipy2(intC(ioff)) Then
                                ' The lever sits at whichever end of the switch section meets the
                                ' active leg. If the A/B end matches either end of that leg, it
                                ' uses (ipx1, ipy1); otherwise it uses (ipx2, ipy2).
                                ileverX1(iswtcnt) = ipx1(ioff)
                                ileverY1(iswtcnt) = ipy1(ioff)
                            Else
                                ileverX1(iswtcnt) = ipx2(ioff)
                                ileverY1(iswtcnt) = ipy2(ioff)
                            End If
                        End If
                        'else C or D is the switch point
                        If intC(ioff) = ioff Or intD(ioff) = ioff Then
                            intactiveleg(iswtcnt) = intA(ioff)
                            intdeadleg(iswtcnt) = intB(ioff)
                            ial(intA(ioff)) = 2
                            ial(intB(ioff)) = 1
                            iswtdirc(iswtcnt) = 2   ' Left handed switch

                            'section below determines if leverx y is at x1,y1 or x2 y2
                            If ipx1(ioff) = ipx1(intA(ioff)) And ipy1(ioff) = ipy1(intA(ioff)) Or ipx1(ioff) = ipx2(intA(ioff)) And ipy1(ioff) = ipy2(intA(ioff)) Then
                                ileverX1(iswtcnt) = ipx1(ioff)
                                ileverY1(iswtcnt) = ipy1(ioff)
                            Else
                                ileverX1(iswtcnt) = ipx2(ioff)
                                ileverY1(iswtcnt) = ipy2(ioff)
                            End If
                        End If

                        'the above routine is for a switch moving between 2 dead ends,

                        '  can now deal with 2 switches

                        If intA(ioff) <> ioff And intB(ioff) <> ioff And intC(ioff) <> ioff And intD(ioff) <> ioff Then
                            ' A switch with all four links taken gets two entries: the A/B pair at
                            ' iswtcnt and the C/D pair at iswtcnt + 1, with their levers at
                            ' opposite ends of the section.
                            iswitchtype = 2

                            intactiveleg(iswtcnt) = intA(ioff)
                            intdeadleg(iswtcnt) = intB(ioff)

                            iswtdirc(iswtcnt) = 1

                            intswitch(iswtcnt + 1) = ioff
                            intactiveleg(iswtcnt + 1) = intC(ioff)
                            intdeadleg(iswtcnt + 1) = intD(ioff)
                            iswtdirc(iswtcnt + 1) = 2

                            ial(intA(ioff)) = 2
                            ial(intC(ioff)) = 2

                            ial(intB(ioff)) = 1
                            ial(intD(ioff)) = 1

                            'section below determines if leverx y is at x1,y1 or x2 y2
                            If ipx1(ioff) = ipx1(intA(ioff)) And ipy1(ioff) = ipy1(intA(ioff)) Or ipx1(ioff) = ipx2(intA(ioff)) And ipy1(ioff) = ipy2(intA(ioff)) Then
                                ileverX1(iswtcnt) = ipx1(ioff)
                                ileverY1(iswtcnt) = ipy1(ioff)
                                ileverX1(iswtcnt + 1) = ipx2(ioff)
                                ileverY1(iswtcnt + 1) = ipy2(ioff)
                            Else
                                ileverX1(iswtcnt) = ipx2(ioff)
                                ileverY1(iswtcnt) = ipy2(ioff)
                                ileverX1(iswtcnt + 1) = ipx1(ioff)
                                ileverY1(iswtcnt + 1) = ipy1(ioff)
                            End If

                        End If

                        'ident for deciding whether lh or rh leg
                        For ioff4 = 1 To iswitchtype
                            'option a - horizontal lines
                            Dim x As Integer
                            Dim y As Integer
                            ' The loop body uses iswtcnt and advances it, so for a double switch
                            ' the second pass handles the entry prepared at iswtcnt + 1. Both
                            ' entries measure the same section, so dx and dy are the same.
                            x = ipx1(intswitch(iswtcnt)) - ipx2(intswitch(iswtcnt))
                            y = ipy1(intswitch(iswtcnt)) - ipy2(intswitch(iswtcnt))

                            ' A small dx means the section runs near vertical, so hands 0 and 1
                            ' pick the horizontal lever offsets; a small dy (near horizontal)
                            ' picks the vertical offsets 2 and 3. Otherwise the sign of dx times
                            ' dy chooses between the two diagonals. Example: dx 20 and dy -20 with
                            ' iswtdirc 1 give hand 7, a lever offset of (5, 5).
                            If Math.Abs(x) <= 12 Then
                                If iswtdirc(iswtcnt) = 2 Then
                                    ihand(iswtcnt) = 0 ' right handed
                                Else
                                    ihand(iswtcnt) = 1 ' left handed
                                End If
                            ElseIf Math.Abs(y) <= 12 Then ' vertical lines
                                If iswtdirc(iswtcnt) = 2 Then
                                    ihand(iswtcnt) = 2 ' right handed
                                Else
                                    ihand(iswtcnt) = 3 ' left handed
                                End If
                            Else ' 45 Or 135 degree lines
                                If iswtdirc(iswtcnt) = 2 Then ' right handed
                                    If y * x < 0 Then
                                        ihand(iswtcnt) = 6
                                    Else
                                        ihand(iswtcnt) = 4
                                    End If
                                Else ' left handed
                                    If y * x < 0 Then
                                        ihand(iswtcnt) = 7
                                    Else
                                        ihand(iswtcnt) = 5
                                    End If
                                End If
                            End If
                            ' New entries start with the active leg drawn.
                            ileg(iswtcnt) = 1
                            iswtcnt += 1
                        Next ioff4

                    End If
                End If
            Next ioff

            ' In map design mode, the tables feed either the switch animation or the leg length
            ' check; elsewhere they serve only for drawing.
            If SelsaNix.Form1.bolmapdesign Then
                'optionally check switch lengths
                If doShowSwitchOperation Then
                    ShowSwitchOperation()
                    boldrawswitch = True

                Else
                    CheckSwitchLengths()
                End If

            End If
        End Sub

        ''' <summary>
        ''' Flags a switch when any two of its three legs differ by more than 5 pixels or any leg is
        ''' outside 12 to 45 pixels. Example: legs of 20, 24 and 30 pixels are each in range, but 30
        ''' - 20 = 10 exceeds 5, so the switch section is flagged.
        ''' </summary>
        Private Sub CheckSwitchLengths()
            'checks to see if the length of the lines leading up to the switch are within 5 pixels length
            'and maximum length is +/- 45 pixels.

            doHaveSwitchProblems = False

            ReDim iproblem(idim)

            Dim ilcntr As Integer
            Dim ilegA As Single
            Dim ilegB As Single
            Dim ilegC As Single
            Dim x As Single
            Dim y As Single

            'loop through all switches found in the displayswitches sub
            For iswtcntr = 0 To iswtcnt - 1

                'determine distance between begining and end of leg of signal a
                x = ipx1(intswitch(iswtcntr)) - ipx2(intswitch(iswtcntr))
                y = ipy1(intswitch(iswtcntr)) - ipy2(intswitch(iswtcntr))
                ilegA = Math.Sqrt(x ^ 2 + y ^ 2)
                'determine distance between begining and end of leg of the active leg
                x = ipx1(intactiveleg(iswtcntr)) - ipx2(intactiveleg(iswtcntr))
                y = ipy1(intactiveleg(iswtcntr)) - ipy2(intactiveleg(iswtcntr))
                ilegB = Math.Sqrt(x ^ 2 + y ^ 2)
                'determine distance between begining and end of leg of the dead leg
                x = ipx1(intdeadleg(iswtcntr)) - ipx2(intdeadleg(iswtcntr))
                y = ipy1(intdeadleg(iswtcntr)) - ipy2(intdeadleg(iswtcntr))
                ilegC = Math.Sqrt(x ^ 2 + y ^ 2)

                If Math.Abs(ilegA - ilegB) > 5 Or Math.Abs(ilegA - ilegC) > 5 Or Math.Abs(ilegB - ilegC) > 5 Or ilegA > 45 Or ilegB > 45 Or ilegC > 45 Or
                           ilegA < 12 Or ilegB < 12 Or ilegC < 12 Then
                    'flag problem
                    Debug.Print(CStr(ilegA) & " " & CStr(ilegB) & " " & CStr(ilegC))
                    ' The flag goes on the switch section itself, not on the leg that is out of
                    ' range.
                    iproblem(intswitch(iswtcntr)) = 1
                    ilcntr += 1
                End If

            Next iswtcntr
            ' FocusOnProblem receives intswitch, so its index walks the switch entries while
            ' iproblem is read through the section IDs they hold.
            If ilcntr > 0 Then
                doHaveSwitchProblems = True
                SelectedTrackID = -1
                resetcolours()
                FocusOnProblem(intswitch)
            End If

            Me.Form1.OutputLabel1.Text = "Mode"
            Me.Form1.OutputTextBox1.Text = "Leg Length"
            Me.Form1.OutputLabel2.Text = "Num. Switches"
            Me.Form1.OutputTextBox2.Text = CStr(iswtcnt)
            Me.Form1.OutputLabel3.Text = "Num. Bad"
            Me.Form1.OutputTextBox3.Text = CStr(ilcntr)
            Me.Form1.OutputLabel4.Text = vbNullString
            Me.Form1.OutputTextBox4.Text = vbNullString
            Me.Form1.OutputLabel5.Text = vbNullString
            Me.Form1.OutputTextBox5.Text = vbNullString
        End Sub

        ''' <summary>
        ''' Each call flips each entry between its active and dead leg, stepping ileg from 1 to 0 or
        ''' from 0 to 1, and sets ial to match. RunGameLoopAndDraw calls it once a second while
        ''' doShowSwitchOperation is set.
        ''' </summary>
        Private Sub ShowSwitchOperation()
            'routine split out of display switches for use when switches are in operation
            If iswtcnt < 0 Then
                Exit Sub
            End If
            For i = 0 To iswtcnt
                ileg(i) += 1
                If ileg(i) = 2 Then
                    ileg(i) = 0
                End If
                If ileg(i) = 1 Then
                    ial(intactiveleg(i)) = 2
                    ial(intdeadleg(i)) = 1
                Else
                    ial(intdeadleg(i)) = 2
                    ial(intactiveleg(i)) = 1
                End If
            Next i

            Me.Form1.OutputLabel1.Text = "Mode"
            Me.Form1.OutputTextBox1.Text = "Switch Op."
            Me.Form1.OutputLabel2.Text = vbNullString
            Me.Form1.OutputTextBox2.Text = vbNullString
            Me.Form1.OutputLabel3.Text = vbNullString
            Me.Form1.OutputTextBox3.Text = vbNullString
            Me.Form1.OutputLabel4.Text = vbNullString
            Me.Form1.OutputTextBox4.Text = vbNullString
            Me.Form1.OutputLabel5.Text = vbNullString
            Me.Form1.OutputTextBox5.Text = vbNullString
        End Sub

        ''' <summary>
        ''' Flags two kinds of problem. The first is a dead end, where both links at one end are
        ''' free, unless the section carries an exit or siding number, a car mask or label text. The
        ''' second is a one-way link, where a section points at a neighbour that does not point
        ''' back. Only sections with intA above 0 are visited.
        ''' </summary>
        Private Sub CheckDeadEndTracks()
            'routine checks to see if any tracks are left without a link at both ends and therefore part of a dead end track

            If iarraycntr = 0 Then
                Exit Sub
            End If

            inumprob = 0

            ReDim iproblem(idim)
            ReDim itrkproblem(idim)
            Dim iccount As Integer = 0
            doHaveDeadTracks = False
            jnum = 0
            For i = 1 To iarraycntr
                If intA(i) > 0 Then
                    iccount += 1
                    'if track is part of a dead end then both ends will be linked to themselves

                    If intA(i) = i And intB(i) = i Or intC(i) = i And intD(i) = i Then
                        'this is only true if a and b are both linked to themselves, or c and d are both linked to themselves
                        'if we found a dead end track then determine whether it has been declared as an exit, if otherwise then flag color of track to highlight issue.
                        If intExit(i) = 0 And ulMask(i) = 0 And strtext(i) = vbNullString Then
                            iproblem(i) = 1
                            inumprob += 1
                            itrkproblem(jnum) = i
                            jnum += 1
                        End If
                    End If
                End If
            Next i

            ' The second pass runs after the first, so iproblem already holds the dead ends and no
            ' section is counted twice.
            For i = 1 To iarraycntr
                If intA(i) > 0 Then
                    For Each x In ConnIDs
                        CheckConnectionContinuity(i, x)
                    Next
                End If
            Next

            If inumprob > 0 Then
                doHaveDeadTracks = True
                SelectedTrackID = -1
                resetcolours()
                FocusOnProblem(itrkproblem)
            End If

            Me.Form1.OutputLabel1.Text = "Mode"
            Me.Form1.OutputTextBox1.Text = "Dead End"
            Me.Form1.OutputLabel2.Text = "Num. Sections"
            Me.Form1.OutputTextBox2.Text = CStr(iccount)
            Me.Form1.OutputLabel3.Text = "Num. Dead End"
            Me.Form1.OutputTextBox3.Text = CStr(inumprob)
            Me.Form1.OutputLabel4.Text = vbNullString
            Me.Form1.OutputTextBox4.Text = vbNullString
            Me.Form1.OutputLabel5.Text = vbNullString
            Me.Form1.OutputTextBox5.Text = vbNullString
        End Sub

        ''' <summary>
        ''' A link is continuous when the target section points back through any of its four
        ''' connections. Otherwise both sections are flagged, and the iproblem test makes sure each
        ''' one is counted and listed once.
        ''' </summary>
        Private Sub CheckConnectionContinuity(ByVal trackID As Integer, ByVal connectionID As ConnID)
            Dim arr_ref() As Integer
            Select Case connectionID
                Case ConnID.A
                    arr_ref = intA
                Case ConnID.B
                    arr_ref = intB
                Case ConnID.C
                    arr_ref = intC
                Case ConnID.D
                    arr_ref = intD
                Case Else
                    Throw New Exception("Unknown connection type: " & CInt(connectionID))
            End Select

            ' A free link equals trackID and is skipped.
            Dim to_track As Integer = arr_ref(trackID)

            If to_track <> trackID And Not CheckReverseConnected(to_track, trackID) Then
                'Flag both tracks as problematic
                If iproblem(trackID) <> 1 Then
                    iproblem(trackID) = 1
                    inumprob += 1

                    itrkproblem(jnum) = trackID
                    jnum += 1
                End If
                If iproblem(to_track) <> 1 Then
                    iproblem(to_track) = 1
                    inumprob += 1

                    itrkproblem(jnum) = to_track
                    jnum += 1
                End If
            End If
        End Sub

        ''' <summary>
        ''' Returns True when any of fromID's four links equals toID.
        ''' </summary>
        Private Function CheckReverseConnected(fromID As Integer, toID As Integer) As Boolean
            If intA(fromID) = toID Then
                Return True
            ElseIf intB(fromID) = toID Then
                Return True
            ElseIf intC(fromID) = toID Then
                Return True
            ElseIf intD(fromID) = toID Then
                Return True
            Else
                Return False
            End If
        End Function

        ''' <summary>
        ''' Flags live sections shorter than 10 pixels: (0, 0) to (3, 4) is 5 pixels and gets
        ''' flagged, while (0, 0) to (6, 8) is exactly 10 and does not. The caller sets
        ''' doHaveShortTracks so drawlines flashes the result.
        ''' </summary>
        Private Sub CheckShortTracks()
            'displays short tracks

            ReDim iproblem(idim)
            ReDim itrkproblem(idim)
            inumprob = 0

            Dim iccount As Integer = 0

            'declare length to use for validity
            Dim ilen As Double
            jnum = 0
            For i = 1 To iarraycntr
                If intA(i) > 0 Then
                    ilen = Math.Sqrt((ipy2(i) - ipy1(i)) * (ipy2(i) - ipy1(i)) + (ipx2(i) - ipx1(i)) * (ipx2(i) - ipx1(i)))
                    If ilen < 10 Then
                        iproblem(i) = 1
                        inumprob += 1
                        itrkproblem(jnum) = i
                        jnum += 1
                    End If
                    iccount += 1
                End If
            Next i

            If inumprob > 0 Then
                resetcolours()
                FocusOnProblem(itrkproblem)
            End If

            Me.Form1.OutputLabel1.Text = "Mode"
            Me.Form1.OutputTextBox1.Text = "Short Track"
            Me.Form1.OutputLabel2.Text = "Num. Sections"
            Me.Form1.OutputTextBox2.Text = CStr(iccount)
            Me.Form1.OutputLabel3.Text = "Num. Short"
            Me.Form1.OutputTextBox3.Text = CStr(inumprob)
            Me.Form1.OutputLabel4.Text = vbNullString
            Me.Form1.OutputTextBox4.Text = vbNullString
            Me.Form1.OutputLabel5.Text = vbNullString
            Me.Form1.OutputTextBox5.Text = vbNullString
        End Sub

        ''' <summary>
        ''' Steps to the next flagged entry after currentProblemIndex, wrapping to the first one at
        ''' or before it, and centres the view on that section's A/B end. Example: with flagged
        ''' entries 0, 1 and 2 and the index at 1, it goes to 2; the next call finds nothing after 2
        ''' and wraps to 0.
        ''' </summary>
        Private Sub FocusOnProblem(problemLookupArray() As Integer)
            'We only want to focus on problems after currently focused problem in list.
            'If there are no problems after the current index,
            '  then focus on first problems before current index. If none, do nothing.
            If currentProblemIndex > problemLookupArray.Length Then currentProblemIndex = 0

            'Find the first problem index after the current index to focus on.
            'If there are no problems greater than current index, 'problem_index' will equal -1 after exiting the loop.
            Dim problem_index As Integer = -1
            For i = currentProblemIndex + 1 To problemLookupArray.Length - 1
                If Not iproblem(problemLookupArray(i)) = 0 Then
                    currentProblemIndex = i
                    problem_index = i
                    Exit For
                End If
            Next

            If problem_index = -1 Then
                'If there are no items after the current index, find the first one before it.
                For i = 0 To currentProblemIndex
                    If Not iproblem(problemLookupArray(i)) = 0 Then
                        currentProblemIndex = i
                        problem_index = i
                        Exit For
                    End If
                Next
            End If

            If problem_index = -1 Then
                'No problems! Return early
                Exit Sub
            Else
                'Jump to a specific problem
                CenterViewOn(ipx1(problemLookupArray(currentProblemIndex)),
                                     ipy1(problemLookupArray(currentProblemIndex)))
            End If
        End Sub

#End Region

#Region "Section modification/Addition"

        ''' <summary>
        ''' Adds a section at the selection's free end that repeats the vector of its single
        ''' neighbour u. The selection needs one end with both links free and exactly one link on
        ''' the other end. Example: u runs (0, 0) to (10, 0) and the selection runs (10, 0) to (20,
        ''' 5) with C and D free; the new section runs (20, 5) to (30, 5), the same (10, 0) step as
        ''' u.
        ''' </summary>
        Private Sub curveRpt()
            Dim u As Integer
            Dim o As Integer

            If SelectedTrackID = -1 Then
                Exit Sub
            End If

            'duplicate a repeating curve within a switch
            If intC(SelectedTrackID) = SelectedTrackID And intD(SelectedTrackID) = SelectedTrackID Then

                ' o determines selected track type

                o = 2

                If intA(SelectedTrackID) = SelectedTrackID Then
                    If Not intB(SelectedTrackID) = SelectedTrackID Then
                        u = intB(SelectedTrackID)
                    End If

                ElseIf intB(SelectedTrackID) = SelectedTrackID Then
                    If Not intA(SelectedTrackID) = SelectedTrackID Then
                        u = intA(SelectedTrackID)
                    End If

                Else
                    Exit Sub
                End If

                'u now points at the track on the active side of the switch

            ElseIf intA(SelectedTrackID) = SelectedTrackID And intB(SelectedTrackID) = SelectedTrackID Then

                ' *********************** For curve ***********************

                'example type o=1, link at A and B
                o = 1
                If intC(SelectedTrackID) = SelectedTrackID Then
                    If Not intD(SelectedTrackID) = SelectedTrackID Then
                        u = intD(SelectedTrackID)
                    End If
                ElseIf intD(SelectedTrackID) = SelectedTrackID Then
                    If Not intC(SelectedTrackID) = SelectedTrackID Then
                        u = intC(SelectedTrackID)
                    End If
                Else
                    Exit Sub
                End If
            Else
                Exit Sub
            End If

            Dim iux As Integer
            Dim iuy As Integer
            Dim y As Single
            Dim x As Single

            ' (iux, iuy) is u's far end. If u joins back through A or B, the joint is its (ipx1,
            ' ipy1) end, so the far end is (ipx2, ipy2).
            If intA(u) = SelectedTrackID Or intB(u) = SelectedTrackID Then
                iux = ipx2(u)
                iuy = ipy2(u)
            Else
                iux = ipx1(u)
                iuy = ipy1(u)
            End If

            'coords for leg u calculated

            If o = 1 Then
                x = ipx1(SelectedTrackID) - iux
                y = ipy1(SelectedTrackID) - iuy
            Else
                x = ipx2(SelectedTrackID) - iux
                y = ipy2(SelectedTrackID) - iuy
            End If

            ' The new section is committed straight away: iballast follows iarraycntr below, and
            ' the new section's A link points back to the selection.
            iarraycntr += 1

            If o = 1 Then
                intA(SelectedTrackID) = iarraycntr
                ipx1(iarraycntr) = ipx1(SelectedTrackID)
                ipy1(iarraycntr) = ipy1(SelectedTrackID)
                ipx2(iarraycntr) = ipx2(SelectedTrackID) + x
                ipy2(iarraycntr) = ipy2(SelectedTrackID) + y
            Else
                intC(SelectedTrackID) = iarraycntr
                ipx1(iarraycntr) = ipx2(SelectedTrackID)
                ipy1(iarraycntr) = ipy2(SelectedTrackID)
                ipx2(iarraycntr) = ipx1(SelectedTrackID) + x
                ipy2(iarraycntr) = ipy1(SelectedTrackID) + y
            End If

            intA(iarraycntr) = SelectedTrackID
            intB(iarraycntr) = iarraycntr
            intC(iarraycntr) = iarraycntr
            intD(iarraycntr) = iarraycntr
            ulMask(iarraycntr) = 0
            ilabeltype(iarraycntr) = 0
            ifont(iarraycntr) = 0
            itextcol(iarraycntr) = 0
            CalculateTextCoordinates(iarraycntr)
            strtext(iarraycntr) = Nothing
            ' Selecting the new section lets the same button extend the line again.
            SelectedTrackID = iarraycntr
            iballast = iarraycntr
            settrackcolours()

        End Sub

        ''' <summary>
        ''' Moves the selection's free end 2 pixels along the section per call, outward with bolgrow
        ''' and inward with bolsmall. The free end must match doMoveEnd1: the C/D end with
        ''' doMoveEnd1 False, the A/B end with it True. Example: (0, 0) to (30, 40) is 50 long, so
        ''' growing adds (1.2, 1.6) and the Integer end becomes (31, 42).
        ''' </summary>
        Private Sub growshrink()
            Dim o As Integer

            If SelectedTrackID = -1 Then
                Exit Sub
            End If

            ' *********************** For grow ***********************
            ' o determines selected track type
            If intC(SelectedTrackID) = SelectedTrackID And intD(SelectedTrackID) = SelectedTrackID And doMoveEnd1 = False Then
                'example type o=2, active leg C, deadleg D
                o = 2
            ElseIf intA(SelectedTrackID) = SelectedTrackID And intB(SelectedTrackID) = SelectedTrackID And doMoveEnd1 Then
                'example type o=1, active leg A, deadleg B
                o = 1
            Else
                Exit Sub
            End If

            'coords for leg set

            Dim ipx As Single
            Dim ipy As Single
            Dim ilen As Single
            Dim ifact As Single
            Dim imod As Integer

            If SelsaNix.Form1.bolgrow Then
                'determines grow or shrink
                imod = 1
            ElseIf SelsaNix.Form1.bolsmall Then
                imod = -1
            Else
                imod = 0
            End If

            If o = 1 Then
                ipx = ipx1(SelectedTrackID) - ipx2(SelectedTrackID)
                ipy = ipy1(SelectedTrackID) - ipy2(SelectedTrackID)
                ilen = Math.Sqrt(ipx * ipx + ipy * ipy)
            Else
                ipx = ipx2(SelectedTrackID) - ipx1(SelectedTrackID)
                ipy = ipy2(SelectedTrackID) - ipy1(SelectedTrackID)
                'pythagoras used to determine total distance of track
                ilen = Math.Sqrt(ipx * ipx + ipy * ipy)
            End If

            'check length of track and ensure grow or shrink not effective
            If ilen < 15 Or ilen > 500 Then
                'stop the existing grow shrink
                SelsaNix.Form1.bolgrow = False
                SelsaNix.Form1.bolsmall = False
                Exit Sub
            End If

            ' 2 / length turns the direction vector into one 2 pixels long; imod 0 leaves the end
            ' where it is.
            ifact = 2 / ilen
            ipx = ipx * ifact * imod
            ipy = ipy * ifact * imod

            'ipx ipy scaled to 2 pixels for use in change of x y

            If o = 1 Then
                ipx1(SelectedTrackID) += ipx
                ipy1(SelectedTrackID) += ipy
            Else
                ipx2(SelectedTrackID) += ipx
                ipy2(SelectedTrackID) += ipy
            End If

            CalculateTextCoordinates(SelectedTrackID)
        End Sub

        ''' <summary>
        ''' Adds a straight section at the selection's free end, in the same direction and scaled by
        ''' Form1.ifact, and copies the mask, label, type and text. Example: (0, 0) to (10, 0) with
        ''' C and D free and ifact 2 gives a new section from (10, 0) to (30, 0). With A and B free,
        ''' the direction is reversed so the new section leads away from the A/B end.
        ''' </summary>
        Private Sub linearRpt()
            If SelectedTrackID = -1 Then
                Exit Sub
            End If

            'routine used to perform addition of a straight line to a passed track section.

            ' *********************** For linear ***********************
            'o determines selected track type
            Dim o As Integer
            If intC(SelectedTrackID) = SelectedTrackID And intD(SelectedTrackID) = SelectedTrackID Then
                'example type o=2, active leg C, deadleg D
                o = 2
            ElseIf intA(SelectedTrackID) = SelectedTrackID And intB(SelectedTrackID) = SelectedTrackID Then
                'example type o=1, active leg A, deadleg B
                o = 1
            Else
                Exit Sub
            End If

            'coords for leg set
            Dim ipx As Single
            Dim ipy As Single

            If o = 1 Then
                ipx = ipx1(SelectedTrackID) - ipx2(SelectedTrackID)
                ipy = ipy1(SelectedTrackID) - ipy2(SelectedTrackID)
            Else
                ipx = ipx2(SelectedTrackID) - ipx1(SelectedTrackID)
                ipy = ipy2(SelectedTrackID) - ipy1(SelectedTrackID)
            End If

            iarraycntr += 1

            If o = 1 Then
                intA(SelectedTrackID) = iarraycntr
                ipx1(iarraycntr) = ipx1(SelectedTrackID)
                ipy1(iarraycntr) = ipy1(SelectedTrackID)
            Else
                intC(SelectedTrackID) = iarraycntr
                ipx1(iarraycntr) = ipx2(SelectedTrackID)
                ipy1(iarraycntr) = ipy2(SelectedTrackID)
            End If

            ipx = ipx * SelsaNix.Form1.ifact
            ipy = ipy * SelsaNix.Form1.ifact

            ' Sets the length combo back to its fifth entry after each use.
            Me.Form1.RLinComboBox.SelectedIndex = 4

            intA(iarraycntr) = SelectedTrackID
            intB(iarraycntr) = iarraycntr
            intC(iarraycntr) = iarraycntr
            intD(iarraycntr) = iarraycntr
            ipx2(iarraycntr) = ipx1(iarraycntr) + ipx
            ipy2(iarraycntr) = ipy1(iarraycntr) + ipy
            ulMask(iarraycntr) = 0
            ilabeltype(iarraycntr) = 0
            ifont(iarraycntr) = 0
            itextcol(iarraycntr) = 0
            CalculateTextCoordinates(iarraycntr)
            strtext(iarraycntr) = Nothing
            'allow attached track to copy information
            ulMask(iarraycntr) = ulMask(SelectedTrackID)
            ilabeltype(iarraycntr) = ilabeltype(SelectedTrackID)
            itrack(iarraycntr) = itrack(SelectedTrackID)
            ifont(iarraycntr) = ilabeltype(iarraycntr)
            itextcol(iarraycntr) = ilabeltype(iarraycntr) + 16
            strtext(iarraycntr) = strtext(SelectedTrackID)

            ' Selecting the new section lets repeated presses keep extending the line.
            SelectedTrackID = iarraycntr
            iballast = iarraycntr
            settrackcolours()
        End Sub

        ''' <summary>
        ''' checkbuttons passes i = -1, which lays three straight sections of Form1.iswtlth pixels
        ''' each in line from the free end, each joined to the one before by its A link and that
        ''' one's C link. Example: free end (100, 0), direction (1, 0) and length 20 give (100,
        ''' 0)-(120, 0), (120, 0)-(140, 0) and (140, 0)-(160, 0), and the third is selected. An i of
        ''' 0 or more builds a fork from the ix and iy offsets instead.
        ''' </summary>
        Private Sub createswitch(ByVal i As Integer)
            'routine is used to duplicate a switch using known variables applying to the y=Mx+C

            Dim o As Integer
            Dim ipx As Single
            Dim ipy As Single
            Dim ilen As Single
            Dim icx As Single
            Dim icy As Single
            Dim ipv As Integer
            Dim bolencoderout As Boolean = False

            If SelectedTrackID = -1 Then
                Exit Sub
            End If

            ' *********************** For linear ***********************
            ' o determines selected track type
            If intC(SelectedTrackID) = SelectedTrackID And intD(SelectedTrackID) = SelectedTrackID Then
                'example type o = 2, active leg C, deadleg D
                o = 2
            ElseIf intA(SelectedTrackID) = SelectedTrackID And intB(SelectedTrackID) = SelectedTrackID Then
                'example type o = 1, active leg A, deadleg B
                o = 1
            Else
                Exit Sub
            End If

            If ipx1(SelectedTrackID) = ipx2(SelectedTrackID) Then
                ipx = 1000.0 * (ipy1(SelectedTrackID) - ipy2(SelectedTrackID))
            Else
                ipx = (ipy1(SelectedTrackID) - ipy2(SelectedTrackID)) / (ipx1(SelectedTrackID) - ipx2(SelectedTrackID))
            End If

            Dim iang As Integer

            ' The slope band plus i picks the ix and iy entry that bends the branch.
            If i > -1 Then
                'if i = -1 then creating a normal line, if i > -1 then creating a switch (parallel without curve) therefore the angle needs calculating.
                'series of if/then used to determine best fit for the angle of the switch.
                If ipx >= -0.6 And ipx <= 0.6 Then
                    iang = 1 + i
                ElseIf ipx < -1.6 Or ipx > 1.6 Then
                    iang = 1 + i
                ElseIf ipx < -0.6 And ipx > -1.6 Then
                    iang = 2 + i
                Else
                    iang = 4 + i
                End If

                ' check to see if is an additional switch to be added
                If Not intA(SelectedTrackID) = SelectedTrackID Then
                    ipv = intA(SelectedTrackID)
                End If

                If Not intB(SelectedTrackID) = SelectedTrackID Then
                    ipv = intB(SelectedTrackID)
                End If

                If Not intC(SelectedTrackID) = SelectedTrackID Then
                    ipv = intC(SelectedTrackID)
                End If

                If Not intD(SelectedTrackID) = SelectedTrackID Then
                    ipv = intD(SelectedTrackID)
                End If

                ' bolencoderout is set when that neighbour's other link on the same end is also
                ' taken.
                If intA(ipv) = SelectedTrackID Then
                    If Not intB(ipv) = ipv Then
                        bolencoderout = True
                    End If
                ElseIf intB(ipv) = SelectedTrackID Then
                    If Not intA(ipv) = ipv Then
                        bolencoderout = True
                    End If
                ElseIf intC(ipv) = SelectedTrackID Then
                    If Not intD(ipv) = ipv Then
                        bolencoderout = True
                    End If
                ElseIf intD(ipv) = SelectedTrackID Then
                    If Not intC(ipv) = ipv Then
                        bolencoderout = True
                    End If
                End If
            End If

            'coords for leg set

            If o = 1 Then
                icx = ipx1(SelectedTrackID) - ipx2(SelectedTrackID)
                icy = ipy1(SelectedTrackID) - ipy2(SelectedTrackID)
            Else
                icx = ipx2(SelectedTrackID) - ipx1(SelectedTrackID)
                icy = ipy2(SelectedTrackID) - ipy1(SelectedTrackID)
            End If
            ilen = Math.Sqrt(icx * icx + icy * icy)

            ' ipx and ipy are reused as the unit direction toward the free end.
            ipx = icx / ilen
            ipy = icy / ilen

            If i = -1 Then
                For j = 0 To 2

                    iarraycntr += 1

                    If o = 1 Then
                        intA(SelectedTrackID) = iarraycntr
                        ipx1(iarraycntr) = ipx1(SelectedTrackID)
                        ipy1(iarraycntr) = ipy1(SelectedTrackID)
                        ' Setting o to 0 after the first section makes the later passes extend
                        ' from the previous section's C/D end.
                        o = 0
                    Else
                        intC(SelectedTrackID) = iarraycntr
                        ipx1(iarraycntr) = ipx2(SelectedTrackID)
                        ipy1(iarraycntr) = ipy2(SelectedTrackID)
                    End If

                    intA(iarraycntr) = SelectedTrackID
                    intB(iarraycntr) = iarraycntr
                    intC(iarraycntr) = iarraycntr
                    intD(iarraycntr) = iarraycntr
                    ipx2(iarraycntr) = ipx1(iarraycntr) + (ipx * SelsaNix.Form1.iswtlth)
                    ipy2(iarraycntr) = ipy1(iarraycntr) + (ipy * SelsaNix.Form1.iswtlth)
                    ulMask(iarraycntr) = 0
                    ilabeltype(iarraycntr) = 0
                    ifont(iarraycntr) = 0
                    itextcol(iarraycntr) = 0
                    CalculateTextCoordinates(iarraycntr)
                    strtext(iarraycntr) = Nothing
                    SelectedTrackID = iarraycntr
                Next
            Else
                iarraycntr += 1

                If o = 1 Then
                    intA(SelectedTrackID) = iarraycntr
                    If bolencoderout Then
                        intB(SelectedTrackID) = iarraycntr + 1
                    End If
                    ipx1(iarraycntr) = ipx1(SelectedTrackID)
                    ipy1(iarraycntr) = ipy1(SelectedTrackID)
                Else
                    intC(SelectedTrackID) = iarraycntr
                    If bolencoderout Then
                        intD(SelectedTrackID) = iarraycntr + 1
                    End If
                    ipx1(iarraycntr) = ipx2(SelectedTrackID)
                    ipy1(iarraycntr) = ipy2(SelectedTrackID)
                End If

                ' Fork from the free end: two sections that both join back to the selection, the
                ' second bent by the ix and iy offset, with the selection's two links on that end
                ' pointing at them.
                If bolencoderout Then
                    intA(iarraycntr) = SelectedTrackID
                    intB(iarraycntr) = iarraycntr
                    intC(iarraycntr) = iarraycntr
                    intD(iarraycntr) = iarraycntr
                    ipx2(iarraycntr) = ipx1(iarraycntr) + (ipx * SelsaNix.Form1.iswtlth)
                    ipy2(iarraycntr) = ipy1(iarraycntr) + (ipy * SelsaNix.Form1.iswtlth)

                    intA(iarraycntr + 1) = SelectedTrackID
                    intB(iarraycntr + 1) = (iarraycntr + 1)
                    intC(iarraycntr + 1) = (iarraycntr + 1)
                    intD(iarraycntr + 1) = (iarraycntr + 1)
                    ipx1(iarraycntr + 1) = ipx1(iarraycntr)
                    ipy1(iarraycntr + 1) = ipy1(iarraycntr)
                    ipx2(iarraycntr + 1) = (ipx1(iarraycntr + 1) + (ipx * SelsaNix.Form1.iswtlth) + ix(iang))
                    ipy2(iarraycntr + 1) = (ipy1(iarraycntr + 1) + (ipy * SelsaNix.Form1.iswtlth) + iy(iang))

                    For j = 0 To 1

                        ulMask(iarraycntr + j) = 0
                        ilabeltype(iarraycntr + j) = 0
                        ifont(iarraycntr + j) = 0
                        itextcol(iarraycntr + j) = 0
                        CalculateTextCoordinates(iarraycntr + j)
                        strtext(iarraycntr + j) = Nothing
                    Next

                    iarraycntr += 1
                Else
                    ' Otherwise one straight section whose C and D links point at a straight
                    ' section and a bent section, both starting at its far end.
                    intA(iarraycntr) = SelectedTrackID
                    intB(iarraycntr) = iarraycntr
                    intC(iarraycntr) = iarraycntr + 1
                    intD(iarraycntr) = iarraycntr + 2
                    ipx2(iarraycntr) = ipx1(iarraycntr) + (ipx * SelsaNix.Form1.iswtlth)
                    ipy2(iarraycntr) = ipy1(iarraycntr) + (ipy * SelsaNix.Form1.iswtlth)

                    intA(iarraycntr + 1) = iarraycntr
                    intB(iarraycntr + 1) = (iarraycntr + 1)
                    intC(iarraycntr + 1) = (iarraycntr + 1)
                    intD(iarraycntr + 1) = (iarraycntr + 1)
                    ipx1(iarraycntr + 1) = ipx2(iarraycntr)
                    ipy1(iarraycntr + 1) = ipy2(iarraycntr)
                    ipx2(iarraycntr + 1) = (ipx1(iarraycntr + 1) + (ipx * SelsaNix.Form1.iswtlth))
                    ipy2(iarraycntr + 1) = (ipy1(iarraycntr + 1) + (ipy * SelsaNix.Form1.iswtlth))

                    intA(iarraycntr + 2) = iarraycntr
                    intB(iarraycntr + 2) = (iarraycntr + 2)
                    intC(iarraycntr + 2) = (iarraycntr + 2)
                    intD(iarraycntr + 2) = (iarraycntr + 2)
                    ipx1(iarraycntr + 2) = ipx2(iarraycntr)
                    ipy1(iarraycntr + 2) = ipy2(iarraycntr)
                    ipx2(iarraycntr + 2) = (ipx1(iarraycntr + 2) + (ipx * SelsaNix.Form1.iswtlth) + ix(iang))
                    ipy2(iarraycntr + 2) = (ipy1(iarraycntr + 2) + (ipy * SelsaNix.Form1.iswtlth) + iy(iang))

                    'if not an encoder type reconfiguration then these points have to be initialised
                    For j = 0 To 2
                        ulMask(iarraycntr + j) = 0
                        ilabeltype(iarraycntr + j) = 0
                        ifont(iarraycntr + j) = 0
                        itextcol(iarraycntr + j) = 0
                        CalculateTextCoordinates(iarraycntr + j)
                        strtext(iarraycntr + j) = Nothing
                    Next

                    iarraycntr += 2

                    ' The straight branch is selected.
                    SelectedTrackID = iarraycntr - 1
                End If
            End If
            ' Everything made here is committed at once.
            iballast = iarraycntr
            settrackcolours()
        End Sub

        ''' <summary>
        ''' Adds one section parallel to the selection, shifted by the ix and iy offset of the
        ''' clicked direction, and chains it to the previous copy. iuse keeps the previous direction
        ''' so the end test can tell which way round the copy lies. Example, with ikeep not 1, no
        ''' previous copy, the selection at (0, 0)-(50, 0) and direction 1, (0, -5): the copy runs
        ''' from (50, -5) to (0, -5), and setnexttrack then moves on along the line.
        ''' </summary>
        Private Sub copyline()
            If SelsaNix.Form1.ilastclick = SelsaNix.Form1.iclick Then
                iuse = SelsaNix.Form1.iclick
            Else
                If SelsaNix.Form1.ilastclick = 0 Then
                    iuse = SelsaNix.Form1.iclick
                Else
                    iuse = SelsaNix.Form1.ilastclick
                End If

            End If
            SelsaNix.Form1.ilastclick = SelsaNix.Form1.iclick

            iarraycntr += 1

            ' if the last leg was a copy, then use that which has just been created, otherwise use the master track

            If SelsaNix.Form1.ikeep = 1 Then
                ' After the first copy, each new section starts where the previous one ended, so
                ' the copies join up.
                If iprevcopy > 0 Then
                    ipx1(iarraycntr) = ipx2(iprevcopy)
                    ipy1(iarraycntr) = ipy2(iprevcopy)
                Else
                    ipx1(iarraycntr) = ipx1(SelectedTrackID) + ix(SelsaNix.Form1.iclick)
                    ipy1(iarraycntr) = ipy1(SelectedTrackID) + iy(SelsaNix.Form1.iclick)
                End If

                If ipx1(iarraycntr) = ipx2(SelectedTrackID) + ix(iuse) And
                    ipy1(iarraycntr) = ipy2(SelectedTrackID) + iy(iuse) Then
                    ipx2(iarraycntr) = ipx1(SelectedTrackID) + ix(SelsaNix.Form1.iclick)
                    ipy2(iarraycntr) = ipy1(SelectedTrackID) + iy(SelsaNix.Form1.iclick)
                Else
                    ipx2(iarraycntr) = ipx2(SelectedTrackID) + ix(SelsaNix.Form1.iclick)
                    ipy2(iarraycntr) = ipy2(SelectedTrackID) + iy(SelsaNix.Form1.iclick)
                End If
            Else
                If iprevcopy > 0 Then
                    ipx1(iarraycntr) = ipx2(iprevcopy)
                    ipy1(iarraycntr) = ipy2(iprevcopy)
                Else
                    ipx1(iarraycntr) = ipx2(SelectedTrackID) + ix(SelsaNix.Form1.iclick)
                    ipy1(iarraycntr) = ipy2(SelectedTrackID) + iy(SelsaNix.Form1.iclick)
                End If
                If ipx1(iarraycntr) = ipx1(SelectedTrackID) + ix(iuse) And
                    ipy1(iarraycntr) = ipy1(SelectedTrackID) + iy(iuse) Then
                    ipx2(iarraycntr) = ipx2(SelectedTrackID) + ix(SelsaNix.Form1.iclick)
                    ipy2(iarraycntr) = ipy2(SelectedTrackID) + iy(SelsaNix.Form1.iclick)
                Else
                    ipx2(iarraycntr) = ipx1(SelectedTrackID) + ix(SelsaNix.Form1.iclick)
                    ipy2(iarraycntr) = ipy1(SelectedTrackID) + iy(SelsaNix.Form1.iclick)
                End If
            End If

            iprevcopy = iarraycntr

            'x2 y2 coords calculated
            If itrack(SelectedTrackID) > 2 Then
                itrack(iarraycntr) = 0
            Else
                itrack(iarraycntr) = itrack(SelectedTrackID)
            End If

            settrack(iarraycntr)
            iballast = iarraycntr

            ' The first copy of a chain stays unlinked; each later one joins the previous copy's C
            ' link through its own A link.
            If icopyto = 0 Then
                intA(iarraycntr) = iarraycntr
                intB(iarraycntr) = iarraycntr
                intC(iarraycntr) = iarraycntr
                intD(iarraycntr) = iarraycntr
            Else
                intC(icopyto) = iarraycntr
                intA(iarraycntr) = icopyto
                intB(iarraycntr) = iarraycntr
                intC(iarraycntr) = iarraycntr
                intD(iarraycntr) = iarraycntr
            End If

            icopyto = iarraycntr
            ulMask(iarraycntr) = ulMask(SelectedTrackID)
            ilabeltype(iarraycntr) = ilabeltype(SelectedTrackID)
            itrack(iarraycntr) = itrack(SelectedTrackID)
            ifont(iarraycntr) = ilabeltype(iarraycntr)
            itextcol(iarraycntr) = ilabeltype(iarraycntr) + 16
            CalculateTextCoordinates(iarraycntr)
            strtext(iarraycntr) = strtext(SelectedTrackID)

            'as copyto now moved away from the end, should allow next track to be attached.
            setnexttrack()
            settrack(iarraycntr)
        End Sub

        ''' <summary>
        ''' Ends copy mode and resets the slope class to the value that forces the next rebuild of
        ''' the copy buttons.
        ''' </summary>
        Private Sub stopcopy()
            SelsaNix.Form1.bolcopy = False
            SelsaNix.Form1.bolcopyto = False
            Me.Form1.DisableTrackCopyButtons()
            Me.Form1.label2.BackColor = Color.IndianRed
            SelsaNix.Form1.ilastslope = 1000000
            icopy = 0
            icopyto = 0
        End Sub

        ''' <summary>
        ''' Moves the selection to the next section to copy. idirc 0 starts through the A link and 1
        ''' through C. After that, idirc 2 keeps going away from ioldtrack: it leaves through C then
        ''' D when it arrived on the A/B end, or through A then B when it arrived on the C/D end.
        ''' Reaching a free end shows 'Copy End' and stops copying.
        ''' </summary>
        Private Sub setnexttrack()
            'routine is used to determine next available track and allow copy of this track.
            If SelsaNix.Form1.idirc = 0 Then
                If Not intA(SelectedTrackID) = SelectedTrackID Then
                    ioldtrack = SelectedTrackID
                    SelectedTrackID = intA(SelectedTrackID)
                    SelsaNix.Form1.idirc = 2
                Else
                    Me.Form1.OutputLabel1.Text = vbNullString
                    Me.Form1.OutputTextBox1.Text = "Copy End"
                    stopcopy()
                End If

            ElseIf SelsaNix.Form1.idirc = 1 Then
                If Not intC(SelectedTrackID) = SelectedTrackID Then
                    ioldtrack = SelectedTrackID
                    SelectedTrackID = intC(SelectedTrackID)
                    SelsaNix.Form1.idirc = 2
                Else
                    Me.Form1.OutputLabel1.Text = vbNullString
                    Me.Form1.OutputTextBox1.Text = "Copy End"
                    stopcopy()
                End If
            ElseIf SelsaNix.Form1.idirc = 2 Then
                If ioldtrack = intA(SelectedTrackID) Then
                    If Not intC(SelectedTrackID) = SelectedTrackID Then
                        ioldtrack = SelectedTrackID
                        SelectedTrackID = intC(SelectedTrackID)
                    ElseIf Not intD(SelectedTrackID) = SelectedTrackID Then
                        ioldtrack = SelectedTrackID
                        SelectedTrackID = intD(SelectedTrackID)
                    Else
                        Me.Form1.OutputLabel1.Text = vbNullString
                        Me.Form1.OutputTextBox1.Text = "Copy End"
                        stopcopy()
                    End If

                ElseIf ioldtrack = intB(SelectedTrackID) Then
                    If Not intC(SelectedTrackID) = SelectedTrackID Then
                        ioldtrack = SelectedTrackID
                        SelectedTrackID = intC(SelectedTrackID)
                    ElseIf Not intD(SelectedTrackID) = SelectedTrackID Then
                        ioldtrack = SelectedTrackID
                        SelectedTrackID = intD(SelectedTrackID)
                    Else
                        Me.Form1.OutputLabel1.Text = vbNullString
                        Me.Form1.OutputTextBox1.Text = "Copy End"
                        stopcopy()
                    End If

                ElseIf ioldtrack = intC(SelectedTrackID) Then
                    If Not intA(SelectedTrackID) = SelectedTrackID Then
                        ioldtrack = SelectedTrackID
                        SelectedTrackID = intA(SelectedTrackID)
                    ElseIf Not intB(SelectedTrackID) = SelectedTrackID Then
                        ioldtrack = SelectedTrackID
                        SelectedTrackID = intB(SelectedTrackID)
                    Else
                        Me.Form1.OutputLabel1.Text = vbNullString
                        Me.Form1.OutputTextBox1.Text = "Copy End"
                        stopcopy()

                    End If

                ElseIf ioldtrack = intD(SelectedTrackID) Then
                    If Not intA(SelectedTrackID) = SelectedTrackID Then
                        ioldtrack = SelectedTrackID
                        SelectedTrackID = intA(SelectedTrackID)
                    ElseIf Not intB(SelectedTrackID) = SelectedTrackID Then
                        ioldtrack = SelectedTrackID
                        SelectedTrackID = intB(SelectedTrackID)
                    Else
                        Me.Form1.OutputLabel1.Text = vbNullString
                        Me.Form1.OutputTextBox1.Text = "Copy End"
                        stopcopy()
                    End If

                End If
            End If
            settrackcolours()
        End Sub

        Private Sub DisconnectTrackSection(fromSectionID As Integer, deleteSectionID As Integer)
            'Remove all references from one track section to another track section. For example, the section
            ' intA(1) == 2, intB(1) == 2, intC(1) == 3 should become intA(1) == 1, intB(1) = 1, intC(1) = 3
            ' after DisconnectTrackSection(1, 2)
            If intA(fromSectionID) = deleteSectionID Then intA(fromSectionID) = fromSectionID
            If intB(fromSectionID) = deleteSectionID Then intB(fromSectionID) = fromSectionID
            If intC(fromSectionID) = deleteSectionID Then intC(fromSectionID) = fromSectionID
            If intD(fromSectionID) = deleteSectionID Then intD(fromSectionID) = fromSectionID
        End Sub

        ''' <summary>
        ''' A deleted section gives up its exit number, so the number can be used again.
        ''' </summary>
        Private Sub ReleaseExit(tsID As Integer)
            ' Form1.iexitindex tracks only positive exit numbers; a negative siding number is left
            ' on the section.
            If intExit(tsID) > 0 Then
                SelsaNix.Form1.iexitindex(intExit(tsID)) = 0
                intExit(tsID) = 0
            End If
        End Sub

#End Region

#Region "Animations"

        ''' <summary>
        ''' Rotates the stored end offsets by a small step each call and adds them to ptorigin for
        ''' drawing. The step grows with elapsedtime and shrinks with ttcircumference, so the rim
        ''' moves the same number of pixels per second on any size of turntable. ttangle sums the
        ''' steps so the caller can stop after half a turn, when the ends have swapped.
        ''' </summary>
        Private Sub turntable()
            'draws animation of turntable

            Dim x As Double
            Dim y As Double

            'rotate both points around the origin
            Dim iradianstorotate As Double
            iradianstorotate = 2.4444444444444446 * elapsedtime
            iradianstorotate = iradianstorotate / ttcircumference * 6

            'rotate formula x = xcosQ - ysinQ, y = xsinQ + ycosQ
            ttangle += iradianstorotate

            x = ptTTx1 * Math.Cos(iradianstorotate) - ptTTy1 * Math.Sin(iradianstorotate)
            y = ptTTx1 * Math.Sin(iradianstorotate) + ptTTy1 * Math.Cos(iradianstorotate)
            Dim x2 As Double
            Dim y2 As Double
            x2 = ptTTx2 * Math.Cos(iradianstorotate) - ptTTy2 * Math.Sin(iradianstorotate)
            y2 = ptTTx2 * Math.Sin(iradianstorotate) + ptTTy2 * Math.Cos(iradianstorotate)

            ' The rotated offsets replace the old ones, so each step turns from the last position
            ' rather than from the start.
            ptTTx1 = x
            ptTTy1 = y
            ptTTx2 = x2
            ptTTy2 = y2

            ittx1 = ptorigin.X + ptTTx1
            itty1 = ptorigin.Y + ptTTy1
            ittx2 = ptorigin.X + ptTTx2
            itty2 = ptorigin.Y + ptTTy2

        End Sub

#End Region

#Region "Draw Functions"

        ''' <summary>
        ''' True once more than 1/60 s has passed: 0.02 s draws a frame, 0.01 s does not.
        ''' </summary>
        Public Function CheckPerformGraphicsLoop(timeElapsed As Double)
            Return timeElapsed > (1 / TARGET_GRAPHICS_FPS)
        End Function

        ''' <summary>
        ''' On each call, the timers, grow and shrink, autosave, UI flags and switch animation all
        ''' run, but the scene is drawn only when the frame limiter allows. The drawing order is
        ''' background tiles, chat background, ballast, track lines, end points, MIM overlay, then
        ''' text.
        ''' </summary>
        Protected Overrides Sub RunGameLoopAndDraw()
            Dim i As Integer 'loop variable
            Dim ilines As Integer 'used to count the number of lines in section 1 of the draw lines
            Dim imlines As Integer 'same but for detail mode
            Dim p1 As Integer
            Dim imp As Integer

            If Not graphicsLoopStopwatch.IsRunning Then
                graphicsLoopStopwatch.Start() 'Start the stopwatch if it isn't already going
            End If

            ' ElapsedTicks divided by Frequency gives the seconds since the last drawn frame.
            Dim performGraphicsLoop As Boolean = CheckPerformGraphicsLoop(graphicsLoopStopwatch.ElapsedTicks / Stopwatch.Frequency)

            ' One timer read per call, shared by the countdowns below.
            elapsedtime = Utility.Timer(DirectXTimer.GetElapsedTime)
            rautosave += elapsedtime

            If rflashtrack > -0.75 Then
                rflashtrack -= elapsedtime
            Else
                rflashtrack = 0.75
            End If

            ' Grow and shrink step once every Form1.rtimewt seconds while a button holds the flag.
            If SelsaNix.Form1.bolgrow Or SelsaNix.Form1.bolsmall Then
                'routine for linear grow/shrink
                rtimewtlocal -= elapsedtime

                If rtimewtlocal <= 0 Then
                    growshrink()
                    rtimewtlocal = SelsaNix.Form1.rtimewt
                End If
            End If

            ' Saves every 300 seconds of loop time through the same SaveMap that Ctrl+S uses.
            If rautosave > 300 Then
                rautosave = 0
                SaveMap()
            End If

            'Update track settings based on values in UI
            SetTrackTypeFromUI()

            ' UI type bits are written before the button flags run, so a flag that changes the
            ' selection sees the old section already updated.
            checkbuttons()

            If doShowSwitchOperation Then
                rswttime += elapsedtime

                If rswttime > 1 Then
                    rswttime = 0
                    ShowSwitchOperation()
                End If
            End If

            If rerrortime > 0 Then
                rerrortime -= elapsedtime
            End If

            'numeric ID updating
            If SelectedTrackID > -1 Then
                ' With a section selected, these fields show its ID, length and ends on each call,
                ' replacing whatever a check wrote there.
                Me.Form1.OutputLabel1.Text = "Section - Length"
                Me.Form1.OutputTextBox1.Text = CStr(SelectedTrackID) & "-" & CStr(CInt(Math.Sqrt((ipx2(SelectedTrackID) - ipx1(SelectedTrackID)) ^ 2 + (ipy2(SelectedTrackID) - ipy1(SelectedTrackID)) ^ 2)))
                Me.Form1.OutputLabel2.Text = "X Coord 1"
                Me.Form1.OutputTextBox2.Text = CStr(ipx1(SelectedTrackID))
                Me.Form1.OutputLabel3.Text = "Y Coord 1"
                Me.Form1.OutputTextBox3.Text = CStr(ipy1(SelectedTrackID))
                Me.Form1.OutputLabel4.Text = "X Coord 2"
                Me.Form1.OutputTextBox4.Text = CStr(ipx2(SelectedTrackID))
                Me.Form1.OutputLabel5.Text = "Y Coord 2"
                Me.Form1.OutputTextBox5.Text = CStr(ipy2(SelectedTrackID))
            End If

            If performGraphicsLoop Then
                ' Restarting only here measures the interval from one drawn frame to the next.
                graphicsLoopStopwatch.Restart()

                'Fixed textures flickering when window is resized
                Dim texCoords As List(Of ElroBex.TextureDrawInfo) = _texCoordCalc.CalculateTexturePositions(
                    lefthook,
                    tophook,
                    ElroBex.GameViewForm.DrawWidth,
                    ElroBex.GameViewForm.DrawHeight)

                ' The half turn ends once ttangle reaches pi.
                If bolturntableactive Then
                    turntable()
                    If ttangle >= Math.PI Then
                        bolturntableactive = False
                    End If
                End If

                ' Standard alpha blending for the sprites and the half-transparent MIM fill;
                ' BlendOperation 1 is the Direct3D add operation.
                graphicsdevice.SetRenderState(RenderStates.AlphaBlendEnable, True)
                graphicsdevice.SetRenderState(RenderStates.SourceBlend, Blend.SourceAlpha) 'tell us how to blend
                graphicsdevice.SetRenderState(RenderStates.DestinationBlend, Blend.InvSourceAlpha) 'tell us how to blend
                graphicsdevice.SetRenderState(RenderStates.BlendOperation, 1)  'more blending force state

                graphicsdevice.BeginScene()
                spriteimage.Begin(SpriteFlags.AlphaBlend)
                ' Each visible tile piece is drawn from its source rectangle to its screen
                ' position at full colour.
                For Each t As ElroBex.TextureDrawInfo In texCoords
                    spriteimage.Draw(backgroundTextures(t.TileIndex),
                                    Rectangle.FromLTRB(t.SourceStartCoords.X, t.SourceStartCoords.Y,
                                                 t.SourceEndCoords.X, t.SourceEndCoords.Y),
                                    New Vector3(0, 0, 0),
                                    New Vector3(t.OutCoords.X, t.OutCoords.Y, 0),
                                    Color.White)
                Next

                'update chat window positions +/- background to chat window
                If bolbackground And SelsaNix.Form1.sTextMessage(0) <> vbNullString Then
                    Dim ilen As Integer
                    Dim idiv As Integer
                    Dim idel As Integer
                    'draw chat window, this'll change as number of lines change

                    For i = 0 To SelsaNix.Form1.inummess - 1
                        'routine to create a chat background if number of lines change
                        ilen = Len(SelsaNix.Form1.sTextMessage(i))
                        ' Draws one 50-pixel block of the ExitControl texture per 10 characters,
                        ' plus one, so a 35-character line gets 4 blocks from x = 44 to 244. Line
                        ' i sits at itxtpos + (i - 1) * 16, so the first line is 16 pixels above
                        ' the chosen position, as the text drawn below is.
                        idiv = ilen \ 10
                        idel = idiv + 1
                        For j = 1 To idel
                            spriteimage.Draw(texExitCtrl,
                                        Rectangle.FromLTRB(200, 432, 250, 447),
                                        New Vector3(0, 0, 0),
                                        New Vector3(44 + ((j - 1) * 50), itxtpos(chatDisplayPosition) + ((i - 1) * 16), 0),
                                        Color.White)
                        Next
                    Next i
                End If
                spriteimage.End()

                ' Ballast is drawn before the lines so the track sits on top.
                If Not SelsaNix.Form1.bolhidetrack Then DrawBallast()

                'draws lines for both surfaces
                drawlines(ilines, p1, imlines, imp)

                'define the vertex format of all verticies that will be used and draw them
                graphicsdevice.VertexFormat = CustomVertex.TransformedColored.Format
                ' drawlines counted the ilines segments and p1 points; p1 is 0 outside map design
                ' mode.
                graphicsdevice.DrawUserPrimitives(PrimitiveType.LineList, ilines, m_data)
                graphicsdevice.DrawUserPrimitives(PrimitiveType.PointList, p1, p_data)

                ' Drawn after the track, so the fill lies over it.
                DrawMIM()

                ' isswitch sets rerrortime; the message stays up for those 2.5 seconds unless
                ' bolfreeend is set.
                If Not bolfreeend And rerrortime > 0 Then
                    'print error at top of screen
                    Draw2DText("Invalid Operation - either not a switch or Invalid Configuration", 100, 100, Color.AliceBlue, 3)
                End If

                ' Chat text is black on the drawn background and otherwise takes each message's
                ' own colour, in font 1.
                If SelsaNix.Form1.sTextMessage(0) <> vbNullString Then
                    For i = 0 To SelsaNix.Form1.inummess - 1
                        If bolbackground Then
                            'draw text with no shadow effect
                            Draw2DTextNoShadow(SelsaNix.Form1.sTextMessage(i), 50, itxtpos(chatDisplayPosition) + ((i - 1) * 16), Color.Black, 1)
                        Else
                            Draw2DTextNoShadow(SelsaNix.Form1.sTextMessage(i), 50, itxtpos(chatDisplayPosition) + ((i - 1) * 16), SelsaNix.Form1.cOnMapColour(i), 1)
                        End If
                    Next
                End If

                ' The countdown runs only in drawn frames.
                If iexerror > 0 Then
                    iexerror -= elapsedtime
                    Draw2DText("Exit has already been used - select another", 100, 200, Color.SlateBlue, 3)
                End If

                If iexerror2 > 0 Then
                    iexerror2 -= elapsedtime
                    Draw2DText("Valid Exit numbers are 1-99", 100, 200, Color.SlateBlue, 3)
                End If

                If bolisswitch Then
                    Draw2DText("Switch Move Active", 100, 200, Color.SlateBlue, 3)
                End If

                dotext()

                If bolfps Then
                    'display information about the animation and computer.
                    Draw2DText("Graphics: " + CStr(1 / elapsedtime) + "fps / " + (elapsedtime * 1000).ToString("F4") + "ms/frame", 10, 130, Color.White, 2)
                    ' Mouse position in map space, the same values that new section ends use.
                    Draw2DText(CStr(mouse_x + lefthook) + " " + CStr(mouse_y + tophook), 10, 150, Color.White, 2)

                End If
                graphicsdevice.EndScene()
                graphicsdevice.Present()
            End If
        End Sub

        ''' <summary>
        ''' Direct3D fonts and sprites hold device resources that must be released on device loss
        ''' and recreated after a reset. The managed-pool background textures are restored by
        ''' Direct3D and need no handling here.
        ''' </summary>
        Protected Overrides Sub HandleLostDevice()
            For Each fnt As Microsoft.DirectX.Direct3D.Font In fonts
                'release info from memory when the device is lost
                If Not fnt Is Nothing Then
                    If Not fnt.Disposed Then
                        fnt.OnLostDevice()
                    End If
                End If
            Next

            For Each spr As Sprite In {spriteimage}
                If spr IsNot Nothing Then
                    If Not spr.Disposed Then
                        spr.OnLostDevice()
                    End If
                End If
            Next
        End Sub

        ''' <summary>
        ''' Counterpart of HandleLostDevice for the same fonts and sprite.
        ''' </summary>
        Protected Overrides Sub HandleResetDevice()
            For Each fnt As Microsoft.DirectX.Direct3D.Font In fonts
                'restore after the device is reset
                If fnt IsNot Nothing Then
                    If Not fnt.Disposed Then
                        fnt.OnResetDevice()
                    End If
                End If
            Next

            For Each spr As Sprite In {spriteimage}
                If spr IsNot Nothing Then
                    If Not spr.Disposed Then
                        spr.OnResetDevice()
                    End If
                End If
            Next
        End Sub

        ''' <summary>
        ''' Single-colour version of Draw2DText, used for the chat lines.
        ''' </summary>
        Private Sub Draw2DTextNoShadow(ByVal txt As String, ByVal x As Integer, ByVal y As Integer, ByVal c As Color, ByVal ifnt As Integer)
            fonts(ifnt).DrawText(Nothing, txt, New Rectangle(x, y, ElroBex.GameViewForm.DrawWidth, ElroBex.GameViewForm.DrawHeight), DrawTextFormat.None, c)
        End Sub

        ''' <summary>
        ''' Draws a wide line under each committed live section that has an end within 200 pixels of
        ''' the view, so a provisional section above iballast gets none. Crossings use colour 4 at
        ''' width 5, humps and retarders use white at 7, and others use colour 3 at 7. Flagged
        ''' sections flash red then yellow, the opposite phase to drawlines, so rail and ballast
        ''' alternate.
        ''' </summary>
        Private Sub DrawBallast()
            'Draws ballast (wide lines) under existing track.
            'Only the ballast lines near the screen need to be drawn at once

            Dim myline As New Line(graphicsdevice)
            Dim ilimit As Integer = 200

            Dim icolour As Color

            ' Two-point vertex array in screen coordinates, reused for each line.
            Dim ilv(1) As Vector2

            ' The Line object is made per call and disposed in Finally even if a draw throws.
            Try
                For i = 1 To iballast
                    'iballast iterates round total number of lines and populates coords array for all vector lines.
                    If intA(i) > -1 Then
                        If (ipx1(i) > lefthook - ilimit And
                            ipx1(i) < lefthook + ElroBex.GameViewForm.DrawWidth + ilimit And
                            ipy1(i) > tophook - ilimit And ipy1(i) < tophook + ElroBex.GameViewForm.DrawHeight + ilimit) Or
                            (ipx2(i) > lefthook - ilimit And
                            ipx2(i) < lefthook + ElroBex.GameViewForm.DrawWidth + ilimit And
                            ipy2(i) > tophook - ilimit And ipy2(i) < tophook + ElroBex.GameViewForm.DrawHeight + ilimit) Then
                            'draw only the lines that are within x pixels of the max screen positions.

                            Dim iproblemIsDisplayed As Boolean = (doHaveDeadTracks Or doHaveSwitchProblems Or doHaveShortTracks Or doHaveSidingsForCar) AndAlso iproblem(i) > 0
                            Dim bolhide As Boolean = CBool(itrack(i) And ElroBex.TrackType.Hidden)
                            Dim bolabort As Boolean = CBool(itrack(i) And 4096)
                            Dim bolturntable As Boolean = CBool(itrack(i) And ElroBex.TrackType.Turntable)

                            'Draw ballast for highlighted problem tracks, and for tracks that are not hidden, bypassed or turntables
                            If iproblemIsDisplayed OrElse Not (bolhide Or bolabort Or bolturntable) Then
                                If (itrack(i) And ElroBex.TrackType.Crossing) = ElroBex.TrackType.Crossing Then
                                    'crossing track - black colour with surround
                                    icolour = colour(4)
                                    myline.Width = 5
                                ElseIf (itrack(i) And ElroBex.TrackType.Hump) = ElroBex.TrackType.Hump Or (itrack(i) And ElroBex.TrackType.Retarder) = ElroBex.TrackType.Retarder Then
                                    '(hump) or (retarder)
                                    icolour = Color.FromArgb(255, 255, 255, 255)
                                    myline.Width = 7
                                Else
                                    'standard brown colour
                                    icolour = colour(3)
                                    myline.Width = 7
                                End If
                                If doHaveDeadTracks Or doHaveSwitchProblems Or doHaveShortTracks Or doHaveSidingsForCar Then
                                    If iproblem(i) > 0 Then
                                        If rflashtrack > 0 Then
                                            icolour = Color.Red
                                        Else
                                            icolour = Color.Yellow
                                        End If
                                    End If
                                End If

                                ilv(0) = New Vector2(ipx1(i) - lefthook, ipy1(i) - tophook)
                                ilv(1) = New Vector2(ipx2(i) - lefthook, ipy2(i) - tophook)

                                myline.Begin()
                                myline.Draw(ilv, icolour)
                                Call myline.End()
                            End If
                        End If
                    End If

                Next i
            Finally
                myline.Dispose()
            End Try
        End Sub

        ''' <summary>
        ''' Fills m_data with two vertices per visible line and p_data with end points, and returns
        ''' the counts through the ByRef arguments. Each section needs 2 vertices and each switch
        ''' entry at most 6 (leg, lever and common leg), so 100 sections and 10 switch entries size
        ''' m_data to 202 + 66 = 268.
        ''' </summary>
        Private Sub drawlines(ByRef inumlines As Integer, ByRef p1 As Integer, ByRef imlines As Integer, ByRef imp As Integer)
            ' calculate the total index required for the lines and the switches

            Dim ij As Integer 'resultant line everything up to here

            Dim intTotalLength As Integer = ((iarraycntr + 1) * 2) + ((iswtcnt + 1) * 6)
            ReDim m_data(intTotalLength)
            ReDim p_data((iarraycntr + 1) * 2)
            inumlines = 0 'used to count the actual number of lines drawn
            imlines = 0
            p1 = 0 'used to count the number of points identified by dataposition in p_data
            imp = 0
            ij = 0 'position in m_data

            ' Sections with either end within 200 pixels of the view are drawn; the rest are left
            ' out of the buffers.
            Dim ilimit As Integer = 200
            Dim icolour As Color

            For i = 1 To iarraycntr
                If intA(i) > -1 Then
                    If (ipx1(i) > lefthook - ilimit And ipx1(i) < lefthook + ElroBex.GameViewForm.DrawWidth + ilimit And
                        ipy1(i) > tophook - ilimit And ipy1(i) < tophook + ElroBex.GameViewForm.DrawHeight + ilimit) Or
                        (ipx2(i) > lefthook - ilimit And ipx2(i) < lefthook + ElroBex.GameViewForm.DrawWidth + ilimit And
                        ipy2(i) > tophook - ilimit And ipy2(i) < tophook + ElroBex.GameViewForm.DrawHeight + ilimit) Then
                        'draw only the lines that are within ilimit pixels of the max screen positions.
                        If i = ifoundone Then
                            ' Colour is chosen in layers, each later one overriding the earlier:
                            ' first hover, copy, check flash or type colour; then the selection
                            ' and link colours; then the car highlight; then the siding highlight.
                            ' A car or siding highlight therefore hides the selection colour.
                            icolour = Color.Yellow
                        ElseIf i = icopyto Then
                            icolour = Color.Orange
                        ElseIf doHaveDeadTracks Or doHaveSwitchProblems Or doHaveShortTracks Or doHaveSidingsForCar Then
                            If iproblem(i) > 0 Then
                                If rflashtrack > 0 Then
                                    icolour = Color.Yellow
                                Else
                                    icolour = Color.Red
                                End If
                            Else
                                'All unreferenced tracks set to black
                                icolour = Color.Black
                            End If
                        Else
                            If Not CBool(itrack(i) And ElroBex.TrackType.Hidden) Then
                                icolour = colour(itrackCol(i))
                            Else
                                icolour = colour(4)    'black
                            End If
                        End If

                        ' Lime marks the selection; the four link colours follow the ids set by
                        ' settrackcolours and StartTrackSection.
                        If i = SelectedTrackID Then
                            icolour = Color.FromArgb(255, 0, 255, 0) 'lime green
                        ElseIf i = iAblue Then
                            icolour = Color.FromArgb(255, 0, 255, 255)
                        ElseIf i = iBblue Then
                            icolour = Color.FromArgb(255, 0, 192, 192)
                        ElseIf i = iCred Then
                            icolour = Color.FromArgb(255, 255, 128, 255)
                        ElseIf i = iDred Then
                            icolour = Color.FromArgb(255, 192, 0, 192)
                        End If

                        If highlightCarType Then
                            icolour = Color.Black
                            If (ivaload = 0 AndAlso CBool(itrack(i) And ElroBex.TrackType.Load)) OrElse
                               (ivaload = 1 AndAlso CBool(itrack(i) And ElroBex.TrackType.Unload)) Then
                                If ulMask(i) And carTypeToHighlight.BitMask Then
                                    If rflashtrack > 0 Then
                                        icolour = Color.Yellow
                                    Else
                                        icolour = Color.Red
                                    End If
                                End If
                            End If
                        End If

                        If Not sidingToHighlight = 0 Then
                            'Set all tracks to black
                            icolour = Color.Black
                            ' sidingNumbers exists only after checkcars has run.
                            If Not sidingNumbers Is Nothing Then
                                If sidingNumbers.ContainsKey(i) AndAlso sidingNumbers(i) = sidingToHighlight Then
                                    If rflashtrack > 0 Then
                                        icolour = Color.Yellow
                                    Else
                                        icolour = Color.Red
                                    End If
                                End If
                            End If
                        End If

                        ' Sections with bit 4096 add neither a line nor end points.
                        If Not CBool(itrack(i) And 4096) Then
                            'actual starting inputting of data for track
                            If Not SelsaNix.Form1.bolhidetrack Then
                                'turntable tracks use the animated coordinates
                                If CBool(itrack(i) And ElroBex.TrackType.Turntable) And bolturntableactive Then
                                    m_data(ij).X = CSng(ittx1 - lefthook)
                                    m_data(ij).Y = CSng(itty1 - tophook)
                                Else
                                    m_data(ij).X = ipx1(i) - lefthook
                                    m_data(ij).Y = ipy1(i) - tophook
                                End If
                                m_data(ij).Z = 1
                                m_data(ij).Rhw = 1
                                m_data(ij).Color = icolour.ToArgb

                                If CBool(itrack(i) And ElroBex.TrackType.Turntable) And bolturntableactive Then
                                    m_data(ij + 1).X = CSng(ittx2 - lefthook)
                                    m_data(ij + 1).Y = CSng(itty2 - tophook)
                                Else
                                    m_data(ij + 1).X = ipx2(i) - lefthook
                                    m_data(ij + 1).Y = ipy2(i) - tophook
                                End If

                                m_data(ij + 1).Z = 1
                                m_data(ij + 1).Rhw = 1
                                m_data(ij + 1).Color = m_data(ij).Color

                                ij += 2
                                inumlines += 1
                            End If
                            ' End points are added even when the track lines are hidden.
                            If SelsaNix.Form1.bolmapdesign Then
                                'draw the track end points yellow (map design mode)
                                If CBool(itrack(i) And ElroBex.TrackType.Turntable) And bolturntableactive Then
                                    p_data(p1).X = CSng(ittx1 - lefthook)
                                    p_data(p1).Y = CSng(itty1 - tophook)
                                Else
                                    p_data(p1).X = ipx1(i) - lefthook
                                    p_data(p1).Y = ipy1(i) - tophook
                                End If
                                p_data(p1).Z = 1
                                p_data(p1).Rhw = 1
                                p_data(p1).Color = Color.Yellow.ToArgb
                                p1 += 1
                                If CBool(itrack(i) And ElroBex.TrackType.Turntable) And bolturntableactive Then
                                    p_data(p1).X = CSng(ittx2 - lefthook)
                                    p_data(p1).Y = CSng(itty2 - tophook)
                                Else
                                    p_data(p1).X = ipx2(i) - lefthook
                                    p_data(p1).Y = ipy2(i) - tophook
                                End If
                                p_data(p1).Z = 1
                                p_data(p1).Rhw = 1
                                p_data(p1).Color = Color.Yellow.ToArgb
                                p1 += 1

                            End If
                        End If
                    End If
                End If
            Next i

            'end of actual lines, start with switches below

            If Not boldrawswitch And SelsaNix.Form1.bolmapdesign Then
                'switches are not drawn in map design mode unless switch operation is shown
            Else
                ' Outside map design mode, or while switch operation is shown, each switch entry
                ' adds its current leg and its lever.
                For i = 0 To iswtcnt
                    'draws switch leg
                    If ileg(i) = 1 Then
                        ' ileg 1 draws the active leg with lever colour 5; otherwise the dead leg
                        ' is drawn with lever colour 6. The lever runs from the lever point by the
                        ' iswXend and iswYend offset for its hand.
                        If (ipx1(intactiveleg(i)) > lefthook - ilimit And ipx1(intactiveleg(i)) < lefthook + ElroBex.GameViewForm.DrawWidth + ilimit And
                            ipy1(intactiveleg(i)) > tophook - ilimit And ipy1(intactiveleg(i)) < tophook + ElroBex.GameViewForm.DrawHeight + ilimit) Or
                            (ipx2(intactiveleg(i)) > lefthook - ilimit And ipx2(intactiveleg(i)) < lefthook + ElroBex.GameViewForm.DrawWidth + ilimit And
                            ipy2(intactiveleg(i)) > tophook - ilimit And ipy2(intactiveleg(i)) < tophook + ElroBex.GameViewForm.DrawHeight + ilimit) Then

                            m_data(ij).X = ipx1(intactiveleg(i)) - lefthook
                            m_data(ij).Y = ipy1(intactiveleg(i)) - tophook
                            m_data(ij).Z = 1
                            m_data(ij).Rhw = 1
                            m_data(ij).Color = colour(2).ToArgb
                            m_data(ij + 1).X = ipx2(intactiveleg(i)) - lefthook
                            m_data(ij + 1).Y = ipy2(intactiveleg(i)) - tophook
                            m_data(ij + 1).Z = 1
                            m_data(ij + 1).Rhw = 1
                            m_data(ij + 1).Color = colour(2).ToArgb

                            ij += 2
                            inumlines += 1

                            m_data(ij).X = ileverX1(i) - lefthook
                            m_data(ij).Y = ileverY1(i) - tophook
                            m_data(ij).Z = 1
                            m_data(ij).Rhw = 1
                            m_data(ij).Color = colour(5).ToArgb
                            m_data(ij + 1).X = (ileverX1(i) - lefthook) + iswXend(ihand(i))
                            m_data(ij + 1).Y = (ileverY1(i) - tophook) + iswYend(ihand(i))
                            m_data(ij + 1).Z = 1
                            m_data(ij + 1).Rhw = 1
                            m_data(ij + 1).Color = colour(5).ToArgb

                            ij += 2
                            inumlines += 1
                        End If
                    Else
                        If (ipx1(intdeadleg(i)) > lefthook - ilimit And ipx1(intdeadleg(i)) < lefthook + ElroBex.GameViewForm.DrawWidth + ilimit And
                          ipy1(intdeadleg(i)) > tophook - ilimit And ipy1(intdeadleg(i)) < tophook + ElroBex.GameViewForm.DrawHeight + ilimit) Or
                          (ipx2(intdeadleg(i)) > lefthook - ilimit And ipx2(intdeadleg(i)) < lefthook + ElroBex.GameViewForm.DrawWidth + ilimit And
                          ipy2(intdeadleg(i)) > tophook - ilimit And ipy2(intdeadleg(i)) < tophook + ElroBex.GameViewForm.DrawHeight + ilimit) Then

                            m_data(ij).X = ipx1(intdeadleg(i)) - lefthook
                            m_data(ij).Y = ipy1(intdeadleg(i)) - tophook
                            m_data(ij).Z = 1
                            m_data(ij).Rhw = 1
                            m_data(ij).Color = colour(2).ToArgb
                            m_data(ij + 1).X = ipx2(intdeadleg(i)) - lefthook
                            m_data(ij + 1).Y = ipy2(intdeadleg(i)) - tophook
                            m_data(ij + 1).Z = 1
                            m_data(ij + 1).Rhw = 1
                            m_data(ij + 1).Color = colour(2).ToArgb
                            ij += 2
                            inumlines += 1

                            m_data(ij).X = ileverX1(i) - lefthook
                            m_data(ij).Y = ileverY1(i) - tophook
                            m_data(ij).Z = 1
                            m_data(ij).Rhw = 1
                            m_data(ij).Color = colour(6).ToArgb
                            m_data(ij + 1).X = (ileverX1(i) - lefthook) + iswXend(ihand(i))
                            m_data(ij + 1).Y = (ileverY1(i) - tophook) + iswYend(ihand(i))
                            m_data(ij + 1).Z = 1
                            m_data(ij + 1).Rhw = 1
                            m_data(ij + 1).Color = colour(6).ToArgb

                            ij += 2
                            inumlines += 1
                        End If
                    End If
                Next i

                ' Q mode also redraws each switch section itself in the leg colour.
                If SelsaNix.Form1.bolfymview Then
                    'draw the common leg of all switches
                    For i = 0 To iswtcnt
                        If (ipx1(intswitch(i)) > lefthook - ilimit And ipx1(intswitch(i)) < lefthook + ElroBex.GameViewForm.DrawWidth + ilimit And
                            ipy1(intswitch(i)) > tophook - ilimit And ipy1(intswitch(i)) < tophook + ElroBex.GameViewForm.DrawHeight + ilimit) Or
                            (ipx2(intswitch(i)) > lefthook - ilimit And ipx2(intswitch(i)) < lefthook + ElroBex.GameViewForm.DrawWidth + ilimit And
                            ipy2(intswitch(i)) > tophook - ilimit And ipy2(intswitch(i)) < tophook + ElroBex.GameViewForm.DrawHeight + ilimit) Then

                            m_data(ij).X = ipx1(intswitch(i)) - lefthook
                            m_data(ij).Y = ipy1(intswitch(i)) - tophook
                            m_data(ij).Z = 1
                            m_data(ij).Rhw = 1
                            m_data(ij).Color = colour(2).ToArgb
                            m_data(ij + 1).X = ipx2(intswitch(i)) - lefthook
                            m_data(ij + 1).Y = ipy2(intswitch(i)) - tophook
                            m_data(ij + 1).Z = 1
                            m_data(ij + 1).Rhw = 1
                            m_data(ij + 1).Color = colour(2).ToArgb

                            ij += 2
                            inumlines += 1
                        End If
                    Next i
                End If
            End If
        End Sub
#End Region

#Region "User Input"
        ''' <summary>
        ''' The right button starts a drag scroll. The left button, when not laying, selects the
        ''' hovered section or, on empty map, clears the selection and copy mode; with Ctrl held it
        ''' also starts a free section at the mouse. The left button while laying commits the
        ''' provisional section, linking it to ioldline and, if it ends on a section, to that
        ''' section as well.
        ''' </summary>
        Private Sub MapMake_MouseDown(sender As Object, e As MouseEventArgs) Handles Me.MouseDown

            isInFocus = True

            'find where mouse down = pt1 in x/y coords when mouse moves pt1 changes and screen moves
            pt1 = New Point(e.X, e.Y)

            If e.Button = MouseButtons.Right Then
                'right mouse button
                dragging = True
                oldx = pt1.X
                oldy = pt1.Y
            ElseIf e.Button = MouseButtons.Left Then
                If Not isTrackLayingActive Then
                    ' Holding Alt (bolaltpressed) leaves the selection unchanged.
                    If ifoundone > -1 And bolaltpressed = False Then
                        SelectedTrackID = ifoundone
                        If doMoveEnd1 Then
                            Me.Form1.SwapButton.BackColor = Color.Cyan
                        Else
                            Me.Form1.SwapButton.BackColor = Color.FromArgb(255, 128, 255)
                        End If
                    Else
                        If bolaltpressed = False Then
                            SelectedTrackID = -1
                            resetcolours()
                            icopyto = 0

                            Me.Form1.OutputLabel4.Text = vbNullString
                            Me.Form1.OutputTextBox4.Text = vbNullString
                            Me.Form1.OutputLabel5.Text = vbNullString
                            Me.Form1.OutputTextBox5.Text = vbNullString
                            Me.Form1.TrackLabelTextBox.Text = vbNullString
                            Me.Form1.TrackLabelTypeComboBox.SelectedIndex = 0
                            Me.Form1.EndCopy()
                        End If
                    End If

                    settrackcolours()

                    If My.Computer.Keyboard.CtrlKeyDown Then
                        If doHaveSidingsForCar Then
                            'switch off car flashing
                            doHaveSidingsForCar = False
                        End If

                        ' ioldline is the new section itself, so at commit its A link and the link
                        ' written on ioldline both point back at it, and the section is
                        ' unconnected.
                        iarraycntr += 1
                        ioldline = iarraycntr
                        'red points are the first point in a new line
                        iCred = iarraycntr
                        ipx1(iarraycntr) = CInt(mouse_x + lefthook)
                        ipy1(iarraycntr) = CInt(mouse_y + tophook)
                        ipx2(iarraycntr) = ipx1(iarraycntr)
                        ipy2(iarraycntr) = ipy1(iarraycntr)

                        isTrackLayingActive = True
                        bolCRed = True
                    End If
                Else
                    'finish the track being laid
                    iballast = iarraycntr
                    'dealing with the ends
                    intA(iarraycntr) = ioldline
                    intB(iarraycntr) = iarraycntr
                    intC(iarraycntr) = iarraycntr
                    intD(iarraycntr) = iarraycntr

                    ' A committed section starts with no type, mask, label or text.
                    itrack(iarraycntr) = 0
                    ulMask(iarraycntr) = 0
                    ilabeltype(iarraycntr) = 0
                    strtext(iarraycntr) = Nothing

                    ' The flag set by StartTrackSection picks which link of ioldline receives the
                    ' new ID; with none set, the C link does.
                    If bolABlue Then
                        intA(ioldline) = iarraycntr
                        bolABlue = False
                    ElseIf bolBBlue Then
                        intB(ioldline) = iarraycntr
                        bolBBlue = False
                    ElseIf bolDRed Then
                        intD(ioldline) = iarraycntr
                        bolDRed = False
                    Else
                        intC(ioldline) = iarraycntr
                    End If

                    ioldline = iarraycntr

                    ' Ending on a hovered section snaps the far end to that section's nearer end
                    ' and takes the first free link there, A before B or C before D; the new
                    ' section's C link points at it.
                    If ifoundone > -1 Then
                        Dim iz As Single
                        Dim iz1 As Double

                        iz = Math.Sqrt((mouse_x + lefthook - ipx1(ifoundone)) ^ 2 + (mouse_y + tophook - ipy1(ifoundone)) ^ 2)
                        iz1 = Math.Sqrt((mouse_x + lefthook - ipx2(ifoundone)) ^ 2 + (mouse_y + tophook - ipy2(ifoundone)) ^ 2)

                        If iz < iz1 Then
                            If intA(ifoundone) = ifoundone Then
                                intA(ifoundone) = iarraycntr
                                bolDRed = True
                                Debug.Print("Conn A")
                            ElseIf intB(ifoundone) = ifoundone Then
                                intB(ifoundone) = iarraycntr
                                Debug.Print("Conn B")
                            End If
                            ipx2(iarraycntr) = ipx1(ifoundone)
                            ipy2(iarraycntr) = ipy1(ifoundone)
                        Else
                            If intC(ifoundone) = ifoundone Then
                                intC(ifoundone) = iarraycntr
                                bolDRed = True
                                Debug.Print("Conn C")
                            ElseIf intD(ifoundone) = ifoundone Then
                                intD(ifoundone) = iarraycntr
                                Debug.Print("Conn D")
                            End If
                            ipx2(iarraycntr) = ipx2(ifoundone)
                            ipy2(iarraycntr) = ipy2(ifoundone)
                        End If

                        intC(iarraycntr) = ifoundone
                        SelectedTrackID = iarraycntr

                    Else
                        ' With no section under the mouse, the next slot is prepared to start at
                        ' this end, but iarraycntr is not advanced, so nothing new is committed.
                        ipx1(iarraycntr + 1) = ipx2(iarraycntr)
                        ipy1(iarraycntr + 1) = ipy2(iarraycntr)
                        ipx2(iarraycntr + 1) = ipx1(iarraycntr + 1)
                        ipy2(iarraycntr + 1) = ipy1(iarraycntr + 1)
                    End If
                    ' Setting SelectedTrackID also ends laying, through the property.
                    SelectedTrackID = iarraycntr
                    isTrackLayingActive = False
                    settrackcolours()
                End If
            End If
        End Sub

        ''' <summary>
        ''' Shows the MIM polygon whose MapID matches the combo box, when the MIM box is ticked. The
        ''' fill comes from ear clipping: take three neighbouring points, keep the triangle if it
        ''' turns counter-clockwise and no other point lies on or in it, then drop the middle point.
        ''' A square yields two triangles, or six vertices.
        ''' </summary>
        Private Sub DrawMIM()
            If Not Form1.MIMCheckBox.Checked Then
                Return
            End If

            Dim mapid As ElroBex.MapID = CType(Form1.MIMComboBox.SelectedItem, ElroBex.MapID)

            Dim mim As ElroBex.MIMPolygon = Nothing
            ' With duplicate MapIDs, the last match wins.
            For Each m As ElroBex.MIMPolygon In mimPolygons
                If mapid = m.MapID Then
                    mim = m
                End If
            Next

            If mim Is Nothing Then
                Return
            End If

            'Draw a dot for every point in the MIM.
            Dim drawnPoints(mim.Coordinates.Count - 1) As CustomVertex.TransformedColored
            Dim drawnPointCnt As Integer = 0
            Dim pointColor As Integer = Color.White.ToArgb
            For Each pt In mim.Coordinates
                Dim drawnPt As New CustomVertex.TransformedColored
                drawnPt.X = pt.X - lefthook
                drawnPt.Y = pt.Y - tophook
                drawnPt.Z = 0
                drawnPt.Rhw = 0
                drawnPt.Color = pointColor

                drawnPoints(drawnPointCnt) = drawnPt
                drawnPointCnt += 1
            Next

            'Split the MIM polygon into triangles by repeatedly cutting off an ear
            '  made of three adjacent points that contains no other point.
            Dim triList As New List(Of PointF)

            Dim pts = New List(Of PointF)(mim.Coordinates)
            Dim i As Integer = 0

            Dim timeout As Integer = 0
            While pts.Count >= 3
                ' After a full pass without cutting an ear, the order is reversed, which flips the
                ' winding so a clockwise outline also gets clipped.
                If timeout >= pts.Count Then
                    pts.Reverse()
                End If
                timeout += 1

                'Find the next 3 points, which all must be in the list of points and adjacent to each other in the list
                Dim ind_1 As Integer = i Mod pts.Count
                Dim ind_2 As Integer = (i + 1) Mod pts.Count
                Dim ind_3 As Integer = (i + 2) Mod pts.Count
                i += 1

                Dim pt As PointF = pts(ind_1)
                Dim nextPt As PointF = pts(ind_2)
                Dim thirdPt As PointF = pts(ind_3)

                'Only use triangles that are wound counterclockwise
                Dim poly As New ElroBex.Polygon(New PointF() {pt, nextPt, thirdPt})
                If Not poly.IsCounterclockwise() Then
                    Continue While
                End If

                'Make sure there aren't other points on or in the polygon
                Dim containsOtherPoint As Boolean = False
                For Each otherPt In pts
                    If (otherPt = pt) OrElse (otherPt = nextPt) OrElse (otherPt = thirdPt) Then
                        Continue For
                    End If
                    containsOtherPoint = poly.ContainsPoint(otherPt)
                    If containsOtherPoint Then
                        Exit For
                    End If
                Next
                If containsOtherPoint Then
                    Continue While
                End If

                'add the points to triList
                triList.Add(pt)
                triList.Add(nextPt)
                triList.Add(thirdPt)

                ' Removing the ear's middle point shrinks the outline; i keeps counting, and Mod
                ' wraps it onto the shorter list.
                pts.Remove(nextPt)
                timeout = 0
            End While

            Dim triListMesh(triList.Count - 1) As CustomVertex.TransformedColored

            Dim k As Integer = 0
            Dim triColor As Integer = Color.FromArgb(64, Color.Yellow).ToArgb
            For Each pt As PointF In triList
                Dim p As New CustomVertex.TransformedColored
                p.X = pt.X - lefthook
                p.Y = pt.Y - tophook
                p.Z = -1 '-1 to sit on top of the map image
                p.Rhw = 0
                p.Color = triColor
                triListMesh(k) = p
                k += 1
            Next

            graphicsdevice.VertexFormat = CustomVertex.TransformedColored.Format
            ' Three vertices per triangle.
            graphicsdevice.DrawUserPrimitives(PrimitiveType.TriangleList, CInt(triList.Count / 3), triListMesh)
            ' A LineStrip of N points has N - 1 segments, so the outline closes only when the data
            ' repeats the first point.
            graphicsdevice.DrawUserPrimitives(PrimitiveType.LineStrip, drawnPoints.Length - 1, drawnPoints)
        End Sub

        ''' <summary>
        ''' Clears the link highlight ids and the SwapButton colour; the selection itself is
        ''' untouched.
        ''' </summary>
        Private Sub resetcolours()
            iAblue = -1
            iBblue = -1
            iCred = -1
            iDred = -1
            Me.Form1.SwapButton.BackColor = Color.Empty
        End Sub

        ''' <summary>
        ''' With nothing selected, the highlight ids keep their old values, and resetcolours is what
        ''' clears them; the checkboxes are refreshed either way.
        ''' </summary>
        Private Sub settrackcolours()
            'identify colour of the tracks linked to the selected track

            If SelectedTrackID > -1 Then

                If Not intA(SelectedTrackID) = SelectedTrackID Then
                    iAblue = intA(SelectedTrackID)
                Else
                    iAblue = -1
                End If

                If Not intB(SelectedTrackID) = SelectedTrackID Then
                    iBblue = intB(SelectedTrackID)
                Else
                    iBblue = -1
                End If

                If Not intC(SelectedTrackID) = SelectedTrackID Then
                    iCred = intC(SelectedTrackID)
                Else
                    iCred = -1
                End If

                If Not intD(SelectedTrackID) = SelectedTrackID Then
                    iDred = intD(SelectedTrackID)
                Else
                    iDred = -1
                End If
            End If
            setcheckedstate()
        End Sub

        ''' <summary>
        ''' Mirrors the selected section's type bits into the parent's checkboxes, clearing them all
        ''' when nothing is selected, then loads its label and exit controls.
        ''' </summary>
        Private Sub setcheckedstate()
            'set checkboxes from the selected track, clear them if nothing selected
            Dim ivar As Integer = 0

            If SelectedTrackID > -1 Then
                ivar = itrack(SelectedTrackID)
            End If

            If CBool(ivar And ElroBex.TrackType.Hidden) Then
                Me.Form1.HideCheckBox.Checked = True
            Else
                Me.Form1.HideCheckBox.Checked = False
            End If

            If CBool(ivar And ElroBex.TrackType.Mainline) Then
                Me.Form1.MainlineCheckBox.Checked = True
            Else
                Me.Form1.MainlineCheckBox.Checked = False
            End If

            If CBool(ivar And ElroBex.TrackType.Turntable) Then
                Me.Form1.TurntableCheckBox.Checked = True
            Else
                Me.Form1.TurntableCheckBox.Checked = False
            End If

            If CBool(ivar And ElroBex.TrackType.Unload) Then
                Me.Form1.UnloadSidingCheckBox.Checked = True
            Else
                Me.Form1.UnloadSidingCheckBox.Checked = False
            End If

            If CBool(ivar And ElroBex.TrackType.Crossing) Then
                Me.Form1.XingCheckBox.Checked = True
            Else
                Me.Form1.XingCheckBox.Checked = False
            End If

            If CBool(ivar And ElroBex.TrackType.Hump) Then
                Me.Form1.HumpCheckBox.Checked = True
            Else
                Me.Form1.HumpCheckBox.Checked = False
            End If

            If CBool(ivar And ElroBex.TrackType.Load) Then
                Me.Form1.LoadSidingCheckBox.Checked = True
            Else
                Me.Form1.LoadSidingCheckBox.Checked = False
            End If

            If CBool(ivar And ElroBex.TrackType.Fuel) Then
                Me.Form1.FuelCheckBox.Checked = True
            Else
                Me.Form1.FuelCheckBox.Checked = False
            End If

            If CBool(ivar And ElroBex.TrackType.Wash) Then
                Me.Form1.WashCheckBox.Checked = True
            Else
                Me.Form1.WashCheckBox.Checked = False
            End If

            If CBool(ivar And ElroBex.TrackType.Repair) Then
                Me.Form1.RepairCheckBox.Checked = True
            Else
                Me.Form1.RepairCheckBox.Checked = False
            End If

            If CBool(ivar And ElroBex.TrackType.Retarder) Then
                Me.Form1.RetardCheckBox.Checked = True
            Else
                Me.Form1.RetardCheckBox.Checked = False
            End If

            If CBool(ivar And ElroBex.TrackType.TTLead) Then
                Me.Form1.TTLeadCheckBox.Checked = True
            Else
                Me.Form1.TTLeadCheckBox.Checked = False
            End If

            ' Inspect has no check box, and electric is only set through the MIM box; both flags
            ' follow the selected section.
            SelsaNix.Form1.bolinspect = CBool(ivar And ElroBex.TrackType.Inspect)
            SelsaNix.Form1.bolelectric = CBool(ivar And ElroBex.TrackType.Electric)

            'display text if any on screen and appropriate colour

            'cope with deselection of all tracks.
            If SelectedTrackID > -1 Then

                ' In Visual Basic a string compared with Nothing equals an empty string, so an
                ' empty label counts as no label and leaves the type combo unchanged.
                If strtext(SelectedTrackID) <> Nothing Then
                    Me.Form1.TrackLabelTextBox.Text = strtext(SelectedTrackID)
                    Me.Form1.TrackLabelTypeComboBox.SelectedIndex = ilabeltype(SelectedTrackID)
                Else
                    Me.Form1.TrackLabelTextBox.Text = ""
                End If

                If intExit(SelectedTrackID) > 0 Then
                    'select exit box to true if number > 0
                    SelsaNix.Form1.boldisableerror = True
                    Me.Form1.ExitNumberComboBox.SelectedIndex = intExit(SelectedTrackID)
                    Me.Form1.ExitCheckBox.Checked = True
                    ' Only this check is spared the used-number error; the user's own are not.
                    SelsaNix.Form1.boldisableerror = False
                Else
                    Me.Form1.ExitCheckBox.Checked = False
                    ' A non-positive value picks the siding combo entry of that number: siding 3,
                    ' stored as -3, selects index 3, and 0 selects index 0.
                    Me.Form1.SidingNumberComboBox.SelectedIndex = -intExit(SelectedTrackID)
                End If
            Else
                Me.Form1.TrackLabelTextBox.Text = ""
                Me.Form1.ExitCheckBox.Checked = False
                Me.Form1.SidingNumberComboBox.SelectedIndex = 0
            End If
        End Sub

        ''' <summary>
        ''' Dragging moves the view by the opposite of the mouse movement: a drag from x 300 to 290
        ''' adds 10 to lefthook. Otherwise the provisional end follows the mouse and the hovered
        ''' section is refreshed. mouse_x and mouse_y still hold the previous event's position when
        ''' the provisional end is moved.
        ''' </summary>
        Private Sub MapMake_MouseMove(sender As Object, e As MouseEventArgs) Handles Me.MouseMove
            If dragging Then
                pt1 = New Point(e.X, e.Y)

                MoveViewByDifference(oldx - pt1.X, oldy - pt1.Y)

                oldx = pt1.X
                oldy = pt1.Y
            Else
                If isTrackLayingActive Then
                    'dynamic leg follows the mouse
                    ipx2(iarraycntr) = CInt(mouse_x + lefthook)
                    ipy2(iarraycntr) = CInt(mouse_y + tophook)
                End If

                mouse_x = e.X
                mouse_y = e.Y
                unitselect()
            End If
        End Sub

        Private Sub MapMake_MouseUp(sender As Object, e As MouseEventArgs) Handles Me.MouseUp
            If dragging Then
                dragging = False
            End If
        End Sub

        Private Sub MoveViewByDifference(dx As Integer, dy As Integer)
            MoveView(CInt(lefthook + dx), CInt(tophook + dy))
        End Sub

        ''' <summary>
        ''' Puts (x, y) in the middle of the view before clamping: with a 1200-pixel view, x = 1000
        ''' gives lefthook 400.
        ''' </summary>
        Private Sub CenterViewOn(x As Integer, y As Integer)
            Dim lefthook_new As Integer = CInt(x - ElroBex.GameViewForm.DrawWidth / 2)
            Dim tophook_new As Integer = CInt(y - ElroBex.GameViewForm.DrawHeight / 2)

            MoveView(lefthook_new, tophook_new)
        End Sub

        ''' <summary>
        ''' Clamps to 0 first and then to the scroll limit. loadimage makes intMaxX at least the
        ''' view width, so the X limit is not negative, and the panel height added to intMaxY lets
        ''' the view go that far below the image: intMaxY 1646 with an 800-pixel view allows tophook
        ''' up to 846.
        ''' </summary>
        Private Sub MoveView(x As Integer, y As Integer)
            lefthook = x
            tophook = y

            If lefthook < 0 Then
                lefthook = 0
            End If
            If tophook < 0 Then
                tophook = 0
            End If

            If lefthook > intMaxX - ElroBex.GameViewForm.DrawWidth Then
                lefthook = intMaxX - ElroBex.GameViewForm.DrawWidth
            End If

            If tophook > intMaxY - ElroBex.GameViewForm.DrawHeight Then
                tophook = intMaxY - ElroBex.GameViewForm.DrawHeight
            End If
        End Sub
#End Region
#Region "Drawing"
        ''' <summary>
        ''' Creates fresh zeroed arrays with indices 0 to idim, which is why an intA of 0 marks a
        ''' section never loaded.
        ''' </summary>
        Private Sub dimvariables()
            ReDim intX1(idim)
            ReDim intY1(idim)
            ReDim intX2(idim)
            ReDim inty2(idim)
            ReDim itrack(idim)
            ReDim itrackCol(idim)
            ReDim ipx1(idim)
            ReDim ipy1(idim)
            ReDim ipx2(idim)
            ReDim ipy2(idim)
            ReDim intA(idim)
            ReDim intB(idim)
            ReDim intC(idim)
            ReDim intD(idim)

            ReDim intExit(idim)
            ReDim ulMask(idim)
            ReDim ilabeltype(idim)
            ReDim int3(idim)
            ReDim intswitch(idim)
            ReDim intactiveleg(idim)
            ReDim intdeadleg(idim)
            ReDim ial(idim)
            ReDim idl(idim)
            ReDim iexit(idim)
            ReDim intExit(idim)
            ReDim strTrack(idim)
            ReDim ixout(idim)
            ReDim iyout(idim)
            ReDim strout(idim)
            ReDim strsiding(idim)
            ReDim ixsid(idim)
            ReDim iysid(idim)
            ReDim isiding(idim)
            ReDim itracktxt(idim)
            ReDim ifont(idim)
            ReDim itextcol(idim)
            ReDim ixtext(idim)
            ReDim iytext(idim)
            ReDim strtext(idim)
        End Sub

        ''' <summary>
        ''' Like dimvariables, but every per-section array keeps its values as it grows to idim + 1
        ''' slots.
        ''' </summary>
        Private Sub growvariables()
            ' Called from setupvars after it raises idim, so sections already parsed keep their
            ' data.
            ReDim Preserve intX1(idim)
            ReDim Preserve intY1(idim)
            ReDim Preserve intX2(idim)
            ReDim Preserve inty2(idim)
            ReDim Preserve itrack(idim)
            ReDim Preserve itrackCol(idim)
            ReDim Preserve ipx1(idim)
            ReDim Preserve ipy1(idim)
            ReDim Preserve ipx2(idim)
            ReDim Preserve ipy2(idim)
            ReDim Preserve intA(idim)
            ReDim Preserve intB(idim)
            ReDim Preserve intC(idim)
            ReDim Preserve intD(idim)
            ReDim Preserve intExit(idim)
            ReDim Preserve ulMask(idim)
            ReDim Preserve ilabeltype(idim)
            ReDim Preserve int3(idim)
            ReDim Preserve intswitch(idim)
            ReDim Preserve intactiveleg(idim)
            ReDim Preserve intdeadleg(idim)
            ReDim Preserve ial(idim)
            ReDim Preserve idl(idim)
            ReDim Preserve iexit(idim)
            ReDim Preserve strTrack(idim)
            ReDim Preserve ixout(idim)
            ReDim Preserve iyout(idim)
            ReDim Preserve strout(idim)
            ReDim Preserve strsiding(idim)
            ReDim Preserve ixsid(idim)
            ReDim Preserve iysid(idim)
            ReDim Preserve isiding(idim)
            ReDim Preserve itracktxt(idim)
            ReDim Preserve ifont(idim)
            ReDim Preserve itextcol(idim)
            ReDim Preserve ixtext(idim)
            ReDim Preserve iytext(idim)
            ReDim Preserve strtext(idim)
        End Sub

        ''' <summary>
        ''' Picks the colour index by priority, later tests overriding earlier ones: normal,
        ''' mainline, inspect, wash, repair, fuel; then load, unload or both; then turntable or
        ''' turntable lead; and a positive exit number last. Example: a mainline fuel section with
        ''' exit 4 gets the local exit colour. The siding text colour follows only the load and
        ''' unload bits.
        ''' </summary>
        Private Sub settrack(ByVal i As Integer)
            'Set the track colour based on the current track configuration
            Dim isMainline As Boolean = CBool(itrack(i) And ElroBex.TrackType.Mainline)
            Dim isInspect As Boolean = CBool(itrack(i) And ElroBex.TrackType.Inspect)
            Dim isWash As Boolean = CBool(itrack(i) And ElroBex.TrackType.Wash)
            Dim isRepair As Boolean = CBool(itrack(i) And ElroBex.TrackType.Repair)
            Dim isFuel As Boolean = CBool(itrack(i) And ElroBex.TrackType.Fuel)
            Dim isLoad As Boolean = CBool(itrack(i) And ElroBex.TrackType.Load)
            Dim isUnload As Boolean = CBool(itrack(i) And ElroBex.TrackType.Unload)
            Dim isLoadUnload As Boolean = isLoad And isUnload
            Dim isTurntable As Boolean = CBool(itrack(i) And ElroBex.TrackType.Turntable)
            Dim isTTLead As Boolean = CBool(itrack(i) And ElroBex.TrackType.TTLead)
            ' Siding numbers are negative, so they do not change the colour.
            Dim bolExit As Boolean = (intExit(i) > 0)

            Dim temptrack As ElroBex.TrackColorID = ElroBex.TrackColorID.Normal
            If isMainline Then
                temptrack = ElroBex.TrackColorID.Mainline
            End If
            If isInspect Then
                temptrack = ElroBex.TrackColorID.Inspect
            End If
            If isWash Then
                temptrack = ElroBex.TrackColorID.Wash
            End If
            If isRepair Then
                temptrack = ElroBex.TrackColorID.Repair
            End If
            If isFuel Then
                temptrack = ElroBex.TrackColorID.Fuel
            End If

            If isLoadUnload Then
                temptrack = ElroBex.TrackColorID.LoadUnload
                itracktxt(i) = ElroBex.TrackTextColorID.LoadUnload
            ElseIf isLoad Then
                temptrack = ElroBex.TrackColorID.Load
                itracktxt(i) = ElroBex.TrackTextColorID.Load
            ElseIf isUnload Then
                temptrack = ElroBex.TrackColorID.Unload
                itracktxt(i) = ElroBex.TrackTextColorID.Unload
            Else
                itracktxt(i) = ElroBex.TrackTextColorID.Normal
            End If

            If isTurntable Then
                temptrack = ElroBex.TrackColorID.TTLead
            Else
                If isTTLead Then
                    temptrack = ElroBex.TrackColorID.TTLead
                End If
            End If

            If bolExit Then
                'color takes priority over loading/unloading
                temptrack = ElroBex.TrackColorID.LocalExit
            End If

            itrackCol(i) = temptrack

        End Sub

        ''' <summary>
        ''' Splits each stored line,
        ''' 'L&lt;id&gt;=x1:y1:x2:y2:exit:A:B:C:D:type:mask:labeltype~text', on '=', ':' and '~'.
        ''' Blank fields are skipped without advancing istart, so a missing value shifts the later
        ''' fields, and a label containing a separator keeps only its first piece. Form1.lineoffset
        ''' is added to IDs and links.
        ''' </summary>
        Private Sub setupvars()
            'setupvariables
            Dim ialen As Integer = 0
            Dim blen As Integer = 64
            Dim ilseq As Integer = 0
            Dim ioffset As Integer = 0

            intrunseq = 0
            For i = 1 To numtracks
                'splits the characters inserted into strtrack into the various arrays.

                Dim ss() As String = strTrack(i).Split(New Char() {"="c, ":"c, "~"c})

                Dim s As String

                Dim istart As Integer = 0

                ialen += 1
                ' From the 64th line on, each line advances intrunseq. When intrunseq reaches the
                ' current intsequence entry, that value becomes the offset and the next entry is
                ' awaited, starting over after the ninth. The offset is used only when
                ' bolencrypted is set.
                If ialen >= blen Then
                    intrunseq += 1
                    If intrunseq = intsequence(ilseq) Then

                        ioffset = intsequence(ilseq)
                        ilseq += 1
                        If ilseq > 8 Then
                            ilseq = 0
                            intrunseq = 0
                        End If
                    End If
                End If

                If bolencrypted = False Then
                    ioffset = 0
                End If

                For Each s In ss
                    'trim is used to remove space from the readline, need to test to ensure line contains a character
                    If s.Trim <> "" Then
                        Select Case istart

                            Case 0 ' L1-L127

                                ' 'L12' with lineoffset 0 gives ID 12, and the remaining fields
                                ' are stored under this ID.
                                iarraycntr = CInt(s.Remove(0, 1)) + SelsaNix.Form1.lineoffset

                                ' IDs within 100 of idim grow the arrays: ID 24950 with idim 25000
                                ' raises idim to 27450.
                                If iarraycntr > idim - 100 Then
                                    idim = iarraycntr + 2500
                                    growvariables()
                                End If

                            Case 1    'Z1

                                ' The offset is subtracted from x1 and y2 and added to y1 and x2;
                                ' with bolencrypted False it is 0.
                                intX1(iarraycntr) = CInt(s) - ioffset
                                ipx1(iarraycntr) = intX1(iarraycntr)
                            Case 2    'Z2

                                intY1(iarraycntr) = CInt(s) + ioffset
                                ipy1(iarraycntr) = intY1(iarraycntr)
                            Case 3    'Z3

                                intX2(iarraycntr) = CInt(s) + ioffset
                                ipx2(iarraycntr) = intX2(iarraycntr)
                            Case 4    'Z4

                                inty2(iarraycntr) = CInt(s) - ioffset
                                ipy2(iarraycntr) = inty2(iarraycntr)

                            Case 5    'Z5
                                intExit(iarraycntr) = CInt(s)
                                CalculateTextCoordinates(iarraycntr)
                                'check to see if this is an exit, if so place flag into array
                                If intExit(iarraycntr) > 0 Then
                                    ' Marks the exit number as taken in Form1.iexitindex;
                                    ' ReleaseExit clears it when the section is deleted.
                                    SelsaNix.Form1.iexitindex(intExit(iarraycntr)) = 1
                                End If

                            Case 6    'Z6 - Link A

                                intA(iarraycntr) = CInt(s) + SelsaNix.Form1.lineoffset

                            Case 7    'Z7 - Link B
                                ' For bolencrypted files, field 7 fills C, field 8 fills D and
                                ' field 9 fills B, and these three get no lineoffset.
                                If bolencrypted Then
                                    intC(iarraycntr) = CInt(s)
                                Else
                                    intB(iarraycntr) = CInt(s) + SelsaNix.Form1.lineoffset
                                End If

                            Case 8    'Z8 - Link C
                                If bolencrypted Then
                                    intD(iarraycntr) = CInt(s)
                                Else
                                    intC(iarraycntr) = CInt(s) + SelsaNix.Form1.lineoffset
                                End If

                            Case 9    'Z9 - Link D
                                If bolencrypted Then
                                    intB(iarraycntr) = CInt(s)
                                Else
                                    intD(iarraycntr) = CInt(s) + SelsaNix.Form1.lineoffset
                                End If

                            Case 10    'Z10

                                itrack(iarraycntr) = CInt(s)
                                settrack(iarraycntr)

                            Case 11    'Z11 - mask

                                ulMask(iarraycntr) = CLng(s)
                            Case 12

                                ilabeltype(iarraycntr) = CInt(s)
                                ' Stored label types above 5 lose 10, so 13 becomes 3.
                                If ilabeltype(iarraycntr) > 5 Then
                                    ilabeltype(iarraycntr) -= 10
                                End If
                            Case 13

                                ifont(iarraycntr) = ilabeltype(iarraycntr)
                                itextcol(iarraycntr) = ilabeltype(iarraycntr) + 16
                                CalculateTextCoordinates(iarraycntr)
                                ' Only the first text piece is stored; further pieces push istart
                                ' past 13 and are ignored.
                                strtext(iarraycntr) = s
                        End Select
                        istart += 1
                    End If

                Next s

            Next i

            ValidateYardFile()
        End Sub

        ''' <summary>
        ''' Runs after parsing. A link to an ID whose intA is 0 points at no loaded section and is
        ''' set back to self, and a section whose file coordinates start and end at the same point
        ''' is deleted. Both changes are reported in a message box that lists the IDs.
        ''' </summary>
        Private Sub ValidateYardFile()
            'Do some basic checks of the data loaded from the YRD file.
            Dim nonexistentReferences As New HashSet(Of Integer)
            'References from one track to another that don't exist are not
            'displayed on the map, so the track link doesn't really exist. To avoid
            'confusion to the user, remove such references.
            Dim deletedZeroLengthSection As New HashSet(Of Integer)
            'Remove any track section with zero length (where start and end points are identical)

            For i = 1 To iarraycntr
                ' Deleted (-1) and unloaded (0) sections are skipped.
                If intA(i) <= 0 Then Continue For
                If intA(intA(i)) = 0 Then
                    nonexistentReferences.Add(intA(i))
                    intA(i) = i
                End If
                If intA(intB(i)) = 0 Then
                    nonexistentReferences.Add(intB(i))
                    intB(i) = i
                End If
                If intA(intC(i)) = 0 Then
                    nonexistentReferences.Add(intC(i))
                    intC(i) = i
                End If
                If intA(intD(i)) = 0 Then
                    nonexistentReferences.Add(intD(i))
                    intD(i) = i
                End If

                If intX1(i) = intX2(i) And intY1(i) = inty2(i) Then
                    'Line of zero length
                    deletedZeroLengthSection.Add(i)
                    ' Deleting inside the loop clears the neighbours' links back to this section
                    ' before later sections are checked.
                    DeleteTrackSection(i)
                End If

            Next

            'Show an alert to the user if a problem arises
            If nonexistentReferences.Count > 0 Then
                Dim refs = New List(Of Integer)(nonexistentReferences)
                refs.Sort()

                Dim msg = CStr(refs.Count) &
                    " nonexistent track sections were referenced by other track sections. References to these sections have been removed." & vbNewLine &
                    "Section IDs: " & String.Join(" ,", refs)
                MessageBox.Show(msg, "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
            End If
            If deletedZeroLengthSection.Count > 0 Then
                Dim sections = New List(Of Integer)(deletedZeroLengthSection)
                sections.Sort()

                Dim msg = CStr(sections.Count) &
                    " zero-length track sections were found. These have been deleted." & vbNewLine &
                    "Section IDs: " & String.Join(" ,", sections)
                MessageBox.Show(msg, "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
            End If
        End Sub

        ''' <summary>
        ''' Copies the current yard file to backup slot A and reads it whole. It keeps the header,
        ''' collects MIM lines up to '[Lines]', stores each later line in strTrack from index 1, and
        ''' parses them in setupvars. didYrdLoadSuccessfully becomes True only at the end, so an
        ''' exception part way leaves saving disabled; a missing yard file makes ReadAllLines throw.
        ''' </summary>
        Private Sub loadyardfile()

            'set the selected item to nothing, used to prevent unintentional alteration of items
            SelectedTrackID = -1

            'At this point the track data may be drawn even if it's empty. This flag prevents those errors
            didYrdLoadSuccessfully = False

            'set up the backup data file - this file holds the original name and appends an alphabetical char, before .yrd
            Dim iyardbackupfile As String = SelsaNix.Form1.gameDataPaths.ConstructionBackupDirPath

            If Not IO.Directory.Exists(iyardbackupfile) Then
                IO.Directory.CreateDirectory(iyardbackupfile)
            End If

            ' Backup letter: at load, ibackupslot 0 writes "<yardref>A.yrd". Each save advances it
            ' through B, C, D and back to A, so the load-time copy is overwritten on the fourth
            ' save.
            ibackupslot = 0

            ' Chr(65 + slot) gives the letters A to D; for yard 7 at slot 0 the backup is
            ' '7A.yrd'.
            iyardbackupfile = IO.Path.Combine(iyardbackupfile, CStr(SelsaNix.Form1.iyardref) & CStr(Chr(65 + ibackupslot)) & ".yrd")

            Dim yardfile As String = SelsaNix.Form1.gameDataPaths.GetConstructionDataFilepath(SelsaNix.Form1.iyardref, "yrd")

            Dim ireadcntr As Integer

            inumtts = 0

            'save a backup copy of the yard file at startup.
            If IO.File.Exists(yardfile) Then
                IO.File.Copy(yardfile, iyardbackupfile, True)
            End If

            Dim linesqueue As New Queue(Of String)(IO.File.ReadAllLines(yardfile))

            Dim bheader As Boolean

            ' Eleven slots, of which SaveMap writes the first three.
            ReDim strheader(10)

            bheader = False
            Dim ihdrcntr As Integer = 0

            dimvariables()

            Dim roughstr As String
            roughstr = linesqueue.Dequeue()

            ' Newer files start with the editor header. The version after its 16-character prefix
            ' 'FYM Map Editor V' decides bolencrypted; for example, 3.1 sets it. The first header
            ' line is rewritten with this editor's version, and the next two lines are kept as
            ' they are.
            If roughstr.StartsWith("FYM Map E") Then
                strheader(ihdrcntr) = String.Format("FYM Map Editor V{0}.{1}", SelsaNix.Form1.versionMajor, SelsaNix.Form1.versionMinor)

                Dim sver As Single = CSng(roughstr.Remove(0, 16))

                If sver >= 2.2 And sver < 4 Then
                    bolencrypted = True
                End If

                ihdrcntr += 1
                strheader(ihdrcntr) = linesqueue.Dequeue()

                ihdrcntr += 1
                strheader(ihdrcntr) = linesqueue.Dequeue()
                bheader = True
            End If

            ireadcntr = 0
            ihdrcntr = 0

            Do While linesqueue.Count > 0
                roughstr = linesqueue.Dequeue()

                ' The marker itself is not stored: the next line is dequeued at once and stored as
                ' strTrack(1) in this same pass, and each later line follows it.
                If roughstr.StartsWith("[Lines]") Then
                    ihdrcntr = 1
                    bolnewproject = False
                    roughstr = linesqueue.Dequeue()
                ElseIf Not bheader Then
                    ' Older files have no header line. A 'YardName=' line supplies the map name
                    ' for a rebuilt header, and the lines after it are taken as MIM data.
                    If roughstr.StartsWith("YardName") Then
                        strheader(0) = String.Format("FYM Map Editor V{0}.{1}", SelsaNix.Form1.versionMajor, SelsaNix.Form1.versionMinor)

                        strheader(1) = "Map=" & roughstr.Remove(0, 9)

                        strheader(2) = "FVer=" & DateString

                        bheader = True
                    End If
                ElseIf ihdrcntr = 0 Then
                    ' After the header and before '[Lines]', non-blank lines are MIM data.
                    If Not String.IsNullOrWhiteSpace(roughstr) Then
                        mimDataLines.Add(roughstr)
                    End If
                End If

                If ihdrcntr = 1 Then
                    ireadcntr += 1
                    strTrack(ireadcntr) = roughstr
                End If
            Loop

            numtracks = ireadcntr
            ' A file with no '[Lines]' marker loads as an empty map.
            If Not bolnewproject Then
                Call setupvars()
            End If

            settrackcolours()

            didYrdLoadSuccessfully = True
        End Sub

        ''' <summary>
        ''' Fills the MIM combo from mimDataLines. Parsing a new queue leaves the list intact for
        ''' SaveMap. With no MIM data, the checkbox is disabled and the list is emptied, so DrawMIM
        ''' finds nothing to match.
        ''' </summary>
        Private Sub SetupMIMs()
            Me.Form1.MIMComboBox.Items.Clear()
            Me.Form1.MIMCheckBox.Checked = False
            If mimDataLines.Count = 0 Then
                mimPolygons = New List(Of ElroBex.MIMPolygon) 'Clear out list
                Me.Form1.MIMCheckBox.Enabled = False
            Else
                Me.Form1.MIMCheckBox.Enabled = True

                mimPolygons = ElroBex.MIMPolygon.ParseMIMData(New Queue(Of String)(mimDataLines), False)
                For Each m As ElroBex.MIMPolygon In mimPolygons
                    Me.Form1.MIMComboBox.Items.Add(m.MapID)
                Next
                Me.Form1.MIMComboBox.SelectedIndex = 0
            End If
        End Sub

        ''' <summary>
        ''' Expected layout of FYMColours.gen: two skipped lines, 25 OLE colour numbers, two more
        ''' skipped lines, then 9 'size:x:y' lines. OLE colours store red in the low byte, so 255
        ''' reads as red.
        ''' </summary>
        Private Sub readcolours()
            Dim filepath As String = SelsaNix.Form1.gameDataPaths.GetColorsFilepath("FYMColours.gen")
            Dim FileStream As New IO.FileStream(filepath, IO.FileMode.Open, IO.FileAccess.Read)
            Dim SR As New IO.StreamReader(FileStream)

            Dim strline As String
            ReDim colour(24)
            ReDim FontSize(8)
            ReDim xoffset(8)
            ReDim yoffset(8)

            'this reads in the colours and the fontsize, xoffset and yoffset
            'x,y determine the pixel offset of the text

            SR.ReadLine()
            SR.ReadLine()

            Dim i As Integer = 0
            Do
                strline = SR.ReadLine
                colour(i) = ColorTranslator.FromOle(CInt(strline))
                i += 1
            Loop While i <= 24

            'read data into fontsize - read in as a string and then split at the ":", [0]=fontsize, then x offset , then y offset

            Dim splitstring() As String

            SR.ReadLine()
            SR.ReadLine()

            i = 0
            Do
                strline = SR.ReadLine
                splitstring = Split(strline, ":")
                FontSize(i) = CInt(splitstring(0))
                xoffset(i) = CInt(splitstring(1))
                yoffset(i) = CInt(splitstring(2))
                i += 1
            Loop While i <= 8
            SR.Close()
        End Sub

        ''' <summary>
        ''' Eight offsets of about 5 pixels, clockwise from up in screen coordinates where y grows
        ''' downward: 1 is up, 3 right, 5 down and 7 left, and the even indices are diagonals of
        ''' (±4, ±3). Index 0 is unused.
        ''' </summary>
        Private Sub setupxy()
            ix = New Integer(8) {}
            iy = New Integer(8) {}

            'sets up the x and y variables for the copy track offsets - indexed by variable i and adjusted to the pixel distance used by
            'the line draw onto the screen.

            ix(1) = 0
            iy(1) = -5
            ix(2) = 4
            iy(2) = -3
            ix(3) = 5
            iy(3) = 0
            ix(4) = 4
            iy(4) = 3
            ix(5) = 0
            iy(5) = 5
            ix(6) = -4
            iy(6) = 3
            ix(7) = -5
            iy(7) = 0
            ix(8) = -4
            iy(8) = -3

        End Sub

        ''' <summary>
        ''' The lowest live ID under the mouse wins when sections overlap.
        ''' </summary>
        Private Sub unitselect()
            ifoundone = -1

            For i = 1 To iarraycntr
                If intA(i) > 0 Then
                    If bolOnLine(ipx1(i), ipy1(i), ipx2(i), ipy2(i), mouse_x + lefthook, mouse_y + tophook) Then
                        ifoundone = i

                        Exit For

                    End If
                End If
            Next i
        End Sub

        ''' <summary>
        ''' Projects the point onto the segment, where t is its position along it: 0 at the first
        ''' end, 1 at the second. The point counts when t is between 0 and 1 and the projection lies
        ''' within 2.5 pixels in both x and y. Example: for segment (0, 0)-(10, 0), point (5, 2)
        ''' gives t 0.5 and hits, while (5, 3) misses, as does (11, 0) with t 1.1. A zero-length
        ''' segment divides by zero, giving NaN or infinity, and never hits.
        ''' </summary>
        Private Function bolOnLine(x1 As Single, y1 As Single, x2 As Single, y2 As Single, x As Single, y As Single) As Boolean
            Dim dx As Single = x2 - x1
            Dim dy As Single = y2 - y1

            Dim t As Single = ((x - x1) * dx + (y - y1) * dy) / (dx * dx + dy * dy)

            dx = (1 - t) * x1 + t * x2
            dy = (1 - t) * y1 + t * y2

            'sensitivity to detect track is 2.5 pixels
            'the point must lie between the two ends of the line.
            If t >= 0 And t <= 1 Then
                If Math.Abs(dx - x) < 2.5 And Math.Abs(dy - y) < 2.5 Then
                    bolOnLine = True
                End If
            End If

        End Function

        ''' <summary>
        ''' Arrow keys move the selected end and the sections joined there by 1 pixel; Shift makes
        ''' it 10, and Ctrl moves all sections.
        ''' </summary>
        <ElroBex.KeyBinding(Keys.Left)>
        Public Sub ShiftTrackLeft(modifiers As Keys)
            ShiftTrack(Direction.Left, GetShiftFactor(modifiers), DoShiftAll(modifiers))
        End Sub

        <ElroBex.KeyBinding(Keys.Up)>
        Public Sub ShiftTrackUp(modifiers As Keys)
            ShiftTrack(Direction.Up, GetShiftFactor(modifiers), DoShiftAll(modifiers))
        End Sub

        <ElroBex.KeyBinding(Keys.Right)>
        Public Sub ShiftTrackRight(modifiers As Keys)
            ShiftTrack(Direction.Right, GetShiftFactor(modifiers), DoShiftAll(modifiers))
        End Sub

        <ElroBex.KeyBinding(Keys.Down)>
        Public Sub ShiftTrackDown(modifiers As Keys)
            ShiftTrack(Direction.Down, GetShiftFactor(modifiers), DoShiftAll(modifiers))
        End Sub

        Private Function GetShiftFactor(modifiers As Keys) As Integer
            If modifiers And Keys.Shift Then
                Return 10
            Else
                Return 1
            End If
        End Function

        Private Function DoShiftAll(modifiers As Keys) As Boolean
            Return modifiers And Keys.Control
        End Function

        ''' <summary>
        ''' Any provisional section is dropped before moving.
        ''' </summary>
        Private Sub ShiftTrack(shiftDirection As Direction, numPixels As Integer, moveAll As Boolean)
            Dim xShift As Integer = 0
            Dim yShift As Integer = 0

            'Determine how much to move the track section
            Select Case shiftDirection
                Case Direction.Left
                    xShift = -1
                Case Direction.Right
                    xShift = 1
                Case Direction.Up
                    yShift = -1
                Case Direction.Down
                    yShift = 1
            End Select

            xShift *= numPixels
            yShift *= numPixels

            CancelNewTrack()

            If moveAll Then
                ShiftAllTrack(xShift, yShift)
            Else
                ShiftSelectedTrack(xShift, yShift)
            End If
        End Sub

        Private Sub ShiftSelectedTrack(xShift As Integer, yShift As Integer)
            'Shift the currently selected track end and all linked tracks

            If SelectedTrackID < 0 Then
                Exit Sub
            End If

            Dim trackLinks As New Stack(Of Tuple(Of Integer, Integer))
            'Add in selected track with linked track
            If doMoveEnd1 Then
                'Move the A and B ends
                ipx1(SelectedTrackID) += xShift
                ipy1(SelectedTrackID) += yShift

                'Add the links to the stack
                trackLinks.Push(New Tuple(Of Integer, Integer)(SelectedTrackID, intA(SelectedTrackID)))
                trackLinks.Push(New Tuple(Of Integer, Integer)(SelectedTrackID, intB(SelectedTrackID)))
            Else
                'Move the C and D ends
                ipx2(SelectedTrackID) += xShift
                ipy2(SelectedTrackID) += yShift

                'Add the links to the stack
                trackLinks.Push(New Tuple(Of Integer, Integer)(SelectedTrackID, intC(SelectedTrackID)))
                trackLinks.Push(New Tuple(Of Integer, Integer)(SelectedTrackID, intD(SelectedTrackID)))
            End If

            CalculateTextCoordinates(SelectedTrackID)

            'Move all linked tracks
            While trackLinks.Count > 0
                Dim nextLink = trackLinks.Pop()
                Dim from = nextLink.Item1
                Dim to_section = nextLink.Item2

                ' Self links of the selected section are skipped, and an ID of 0 or below is no
                ' section.
                If to_section = SelectedTrackID Or to_section <= 0 Then
                    Continue While
                End If

                If intA(to_section) = from Or intB(to_section) = from Then
                    ipx1(to_section) += xShift
                    ipy1(to_section) += yShift
                Else
                    ipx2(to_section) += xShift
                    ipy2(to_section) += yShift
                End If

                CalculateTextCoordinates(to_section)

                'Add links to stack
                If intA(to_section) = from And Not intB(to_section) = to_section Then trackLinks.Push(New Tuple(Of Integer, Integer)(to_section, intB(to_section)))
                If intB(to_section) = from And Not intA(to_section) = to_section Then trackLinks.Push(New Tuple(Of Integer, Integer)(to_section, intA(to_section)))
                If intC(to_section) = from And Not intD(to_section) = to_section Then trackLinks.Push(New Tuple(Of Integer, Integer)(to_section, intD(to_section)))
                If intD(to_section) = from And Not intC(to_section) = to_section Then trackLinks.Push(New Tuple(Of Integer, Integer)(to_section, intC(to_section)))
            End While
        End Sub

        Private Sub ShiftAllTrack(xShift As Integer, yShift As Integer)
            'Shift all tracks and text
            For n = 1 To iarraycntr
                ipx1(n) += xShift
                ipy1(n) += yShift
                ipx2(n) += xShift
                ipy2(n) += yShift

                CalculateTextCoordinates(n)
            Next
        End Sub

        <ElroBex.KeyBinding(Keys.O Or Keys.Control)>
        Public Sub RotateAllTrack()
            Dim xmidpoint As Integer = CInt(intMaxX / 2) 'variable intMaxX set in loadimage
            Dim ymidpoint As Integer = CInt(intMaxY / 2)

            For n = 0 To iarraycntr

                'Rotate the track centered on the map middle. (90 degrees)
                Dim ix1 As Integer = (ipx1(n) - xmidpoint)
                Dim iy1 As Integer = (ipy1(n) - ymidpoint)
                Dim ix2 As Integer = (ipx2(n) - xmidpoint)
                Dim iy2 As Integer = (ipy2(n) - ymidpoint)

                'Standard rotation equations: x1 = CosThetaX1 - SinThetaY1; y1 = SinThetaX1 + CosThetaY1
                ipx1(n) = -iy1 + xmidpoint
                ipy1(n) = ix1 + ymidpoint
                ipx2(n) = -iy2 + xmidpoint
                ipy2(n) = ix2 + ymidpoint

                CalculateTextCoordinates(n)
            Next
        End Sub

        Private Sub CalculateTextCoordinates(tsID As Integer)
            'The text coordinates is simply the midpoint between the first and second points of a track.
            ixtext(tsID) = CInt((ipx1(tsID) + ipx2(tsID)) / 2)
            iytext(tsID) = CInt((ipy1(tsID) + ipy2(tsID)) / 2)
        End Sub

        Public Sub MapDraw_KeyDown(sender As Object, e As KeyEventArgs) Handles Me.KeyDown
            _keyboardInputRouter.HandleKeyEvent(e)
        End Sub

        <ElroBex.KeyBinding(Keys.L Or Keys.Control)>
        Private Sub DeleteShortSections()
            Dim ilen As Double
            inumprob = 0
            Dim iccount As Integer = 0
            For i = 1 To iarraycntr
                If intA(i) > 0 Then
                    ilen = Math.Sqrt((ipy2(i) - ipy1(i)) * (ipy2(i) - ipy1(i)) + (ipx2(i) - ipx1(i)) * (ipx2(i) - ipx1(i)))
                    If ilen < 2 Then
                        deletesmalltrack(i)
                        inumprob += 1
                    End If
                    iccount += 1
                End If
            Next i
            Me.Form1.OutputLabel1.Text = "Mode"
            Me.Form1.OutputTextBox1.Text = "Delete Short Tracks"
            Me.Form1.OutputLabel2.Text = "Num. Tracks Checked"
            Me.Form1.OutputTextBox2.Text = CStr(iccount)
            Me.Form1.OutputLabel3.Text = "Num. Tracks Deleted"
            Me.Form1.OutputTextBox3.Text = CStr(inumprob)
            Me.Form1.OutputLabel4.Text = vbNullString
            Me.Form1.OutputTextBox4.Text = vbNullString
            Me.Form1.OutputLabel5.Text = vbNullString
            Me.Form1.OutputTextBox5.Text = vbNullString
        End Sub

        Private Sub deletesmalltrack(ByVal i As Integer)
            'disconnects all links of a very short track and then deletes the track

            If intB(i) <> i Then
                DisconnectTrackSection(intB(i), i)
            End If

            If intD(i) <> i Then
                DisconnectTrackSection(intD(i), i)
            End If

            If intC(i) <> i Then
                DisconnectTrackSection(intC(i), i)
            End If

            If intA(i) <> i Then
                DisconnectTrackSection(intA(i), i)
            End If

            ReleaseExit(i)
            intA(i) = -1
        End Sub

        <ElroBex.KeyBinding(Keys.F Or Keys.Control)>
        Public Sub CopyTrackSettingsForwards()
            CopyTrackSettings(TrackDirection.Forwards_C)
        End Sub

        <ElroBex.KeyBinding(Keys.R Or Keys.Control)>
        Public Sub CopyTrackSettingsBackwards()
            CopyTrackSettings(TrackDirection.Backwards_A)
        End Sub

        Private Sub CopyTrackSettings(copyDirection As TrackDirection)
            'This routine is used to copy the attributes from one track section to the next adjacent track within the link.

            'nothing selected so no need to continue
            If SelectedTrackID < 0 Then
                Exit Sub
            End If

            If copyDirection = TrackDirection.Backwards_A Then
                'backwards
                If iAblue > -1 Then
                    copyvals(iAblue, SelectedTrackID)
                    SelectedTrackID = iAblue
                    bolisswitch = False
                    settrackcolours()
                ElseIf iBblue > -1 Then
                    copyvals(iBblue, SelectedTrackID)
                    SelectedTrackID = iBblue
                    bolisswitch = False
                    settrackcolours()
                End If
            Else
                'Forwards
                If iCred > -1 Then
                    copyvals(iCred, SelectedTrackID)
                    SelectedTrackID = iCred
                    bolisswitch = False
                    settrackcolours()
                ElseIf iDred > -1 Then
                    copyvals(iDred, SelectedTrackID)
                    SelectedTrackID = iDred
                    bolisswitch = False
                    settrackcolours()
                End If
            End If
        End Sub

        Private Sub copyvals(ByVal ito As Integer, ByVal ifrom As Integer)
            'copies the values required for a copy of a track section into the next section

            If Not intExit(ifrom) > 0 Then
                'do not copy an exit onto another track.
                intExit(ito) = intExit(ifrom)
            End If

            itrack(ito) = itrack(ifrom)
            ulMask(ito) = ulMask(ifrom)
            strtext(ito) = strtext(ifrom)
        End Sub

        <ElroBex.KeyBinding(Keys.Z Or Keys.Control)>
        Private Sub DeleteOrphanSegments()
            Dim icount As Integer = 0
            For i = 1 To iarraycntr
                If intA(i) = intB(i) And intA(i) = intC(i) And intA(i) = intD(i) Then
                    If Not CBool(itrack(i) And ElroBex.TrackType.Hidden) Or strtext(i) = vbNullString Then
                        intA(i) = -1
                        icount += 1
                    End If
                End If
            Next i
            Me.Form1.OutputLabel1.Text = "Mode"
            Me.Form1.OutputTextBox1.Text = "Undo"
            Me.Form1.OutputLabel2.Text = "Section Removed"
            Me.Form1.OutputTextBox2.Text = CStr(icount)
            Me.Form1.OutputLabel3.Text = vbNullString
            Me.Form1.OutputTextBox3.Text = vbNullString
            Me.Form1.OutputLabel4.Text = vbNullString
            Me.Form1.OutputTextBox4.Text = vbNullString
            Me.Form1.OutputLabel5.Text = vbNullString
            Me.Form1.OutputTextBox5.Text = vbNullString

        End Sub

        Private Sub adjustcoords(ByVal x As Integer, ByVal y As Integer)
            ipx1(ico) += x
            ipx2(ico) += x
            ipx1(ist) += x
            ipx2(ist) += x
            ipx1(idv) += x
            ipx2(idv) += x
            ipy1(ico) += y
            ipy2(ico) += y
            ipy1(ist) += y
            ipy2(ist) += y
            ipy1(idv) += y
            ipy2(idv) += y

            If ipvs = 0 Then
                ipx1(ipv) += x
                ipy1(ipv) += y
            Else
                ipx2(ipv) += x
                ipy2(ipv) += y
            End If
        End Sub

        Private Sub checkfreeend()
            bolfreeend = False
            Dim i As Integer = 0

            If intA(ist) = intB(ist) Or intC(ist) = intD(ist) Then
                i += 1
            End If

            If intA(ist) = intB(ist) Or intC(ist) = intD(ist) Then
                i += 1
            End If

            If intA(idv) = intB(idv) Or intC(idv) = intD(idv) Then
                i += 1
            End If

            If intA(idv) = intB(idv) Or intC(idv) = intD(idv) Then
                i += 1
            End If
            If i = 4 Then
                bolfreeend = True
            End If
        End Sub

        Private Sub isswitch()
            Dim ij As Integer
            ij = SelectedTrackID
            ico = SelectedTrackID

            If intA(ij) <> intB(ij) And
                intA(ij) <> intC(ij) And
                intA(ij) <> intD(ij) And
                intB(ij) <> intC(ij) And
                intB(ij) <> intD(ij) And
                intC(ij) <> intD(ij) Then
                Debug.Print("Step 1")
                'valid switch step 1 found
                'ij = existing selected track    ico = clone ij   ist = ij switch leg
                'idv = ij deadleg  ipv = partial switch leg  +  ipvs   partial switch position a=0 b=1, c=0 d=1

                If intA(ij) = ij Or intB(ij) = ij Then
                    Debug.Print("A or B")
                    ist = intC(ij)
                    idv = intD(ij)

                    If intA(ij) = ij Then
                        ipv = intB(ij)
                    Else
                        ipv = intA(ij)
                    End If
                ElseIf intC(ij) = ij Or intD(ij) = ij Then
                    Debug.Print("C or D")
                    ist = intA(ij)
                    idv = intB(ij)
                    If intC(ij) = ij Then
                        ipv = intD(ij)
                    Else
                        ipv = intC(ij)
                    End If
                Else
                    Debug.Print("Neither")
                    bolfreeend = False
                    rerrortime = 2.5
                    Exit Sub
                End If

                'check whether the switch, active and dead ends are free

                checkfreeend()

                If intA(ipv) = ij Or intB(ipv) = ij Then
                    Debug.Print("ipv A or B")
                    ipvs = 0
                ElseIf intC(ipv) = ij Or intD(ipv) = ij Then
                    Debug.Print("ipv C or D")
                    ipvs = 1
                Else
                    Debug.Print("ipv Bad")
                    bolfreeend = False
                    rerrortime = 2.5
                End If

                If bolfreeend Then
                    'can now continue

                    bolisswitch = True
                End If
            Else
                bolisswitch = False
            End If

        End Sub

        Private Sub resetall()
            'various variables set to false for visual effects
            isInFocus = False
            If doHaveDeadTracks Then doHaveDeadTracks = False
            If boldrawswitch Then boldrawswitch = False
            If doHaveSwitchProblems Then doHaveSwitchProblems = False
            If doShowSwitchOperation Then doShowSwitchOperation = False
            If doHaveShortTracks Then doHaveShortTracks = False
            If doHaveSidingsForCar Then doHaveSidingsForCar = False

            Me.Form1.OutputTextBox1.Text = vbNullString
            Me.Form1.OutputTextBox2.Text = vbNullString
            Me.Form1.OutputTextBox3.Text = vbNullString
            Me.Form1.OutputTextBox4.Text = vbNullString
            Me.Form1.OutputTextBox5.Text = vbNullString

            doShowSwitchOperation = False

            isTrackLayingActive = False
            SelsaNix.Form1.bolcopyto = False
            stopcopy()
            icopyto = 0
            ifoundone = -1

            Me.Form1.TrackLabelTextBox.Text = vbNullString
            Me.Form1.TrackLabelTypeComboBox.SelectedIndex = 0

            bolisswitch = False
            bolfreeend = False

            SelsaNix.Form1.bolmapdesign = True 'reset the map design mode

            iprevcopy = 0

            'ensure autoline false
            SelsaNix.Form1.bolAline = False
            SelsaNix.Form1.bolBline = False
            SelsaNix.Form1.bolCline = False
            SelsaNix.Form1.bolDline = False
        End Sub

#End Region

#Region "dotext/screensize/save/close"

        <ElroBex.KeyBinding(Keys.S Or Keys.Control)>
        Private Sub SaveMap()
            If Not didYrdLoadSuccessfully Then
                'Loading went wrong and the yard data didn't load properly
                Exit Sub
            End If

            'Collect the lines of the YRD file into a list
            Dim yardlines As New List(Of String)

            Dim iyardbackupfile As String
            Dim yardfile As String

            ibackupslot += 1

            If ibackupslot > 3 Then
                ibackupslot = 0
            End If

            'set up the backup data file - this file holds the original name and appends an alphabetical char, before .yrd
            iyardbackupfile = SelsaNix.Form1.gameDataPaths.ConstructionBackupDirPath

            If Not IO.Directory.Exists(iyardbackupfile) Then
                IO.Directory.CreateDirectory(iyardbackupfile)
            End If

            iyardbackupfile = IO.Path.Combine(iyardbackupfile, CStr(SelsaNix.Form1.iyardref) & CStr(Chr(65 + ibackupslot)) & ".yrd")

            yardfile = SelsaNix.Form1.gameDataPaths.GetConstructionDataFilepath(SelsaNix.Form1.iyardref, "yrd")

            If IO.File.Exists(yardfile) Then
                IO.File.Copy(yardfile, iyardbackupfile, True)
            End If

            Dim isub As Integer
            For isub = 0 To 2
                yardlines.Add(strheader(isub))
            Next isub

            'Add the lines related to the track MIM (if any)
            yardlines.AddRange(mimDataLines)

            yardlines.Add("")
            Dim ij As Integer
            Dim ioffset As Integer = 0
            Dim irevoffset As Integer = 0

            intrunseq = 0

            Dim strline() As String = New String(iarraycntr + 1) {}

            For i = 1 To iarraycntr
                If intA(i) > 0 Then
                    If ij = 0 Then
                        ij = 1
                        yardlines.Add("[Lines]")
                    End If

                    strline(i) = "L" & CStr(i) & "=" & CStr(ipx1(i) + irevoffset) & ":" & CStr(ipy1(i) - irevoffset) & ":" &
                         CStr(ipx2(i) - irevoffset) & ":" & CStr(ipy2(i) + irevoffset) & ":" & CStr(intExit(i)) & ":" &
                         CStr(intA(i)) & ":" & CStr(intB(i)) & ":" & CStr(intC(i)) & ":" & CStr(intD(i)) & ":" & CStr(itrack(i)) & ":" &
                         CStr(ulMask(i)) & ":" & CStr(ilabeltype(i)) & "~" & strtext(i)
                End If
            Next i

            'second pass - remove links to tracks that do not exist

            For i = 1 To iarraycntr

                Dim ifound1 As Integer = 0
                Dim ifound2 As Integer = 0
                Dim ifound3 As Integer = 0
                Dim ifound4 As Integer = 0
                If strline(i) <> "" Then
                    For j = 1 To iarraycntr
                        If intA(i) = j Then
                            ifound1 = intA(i)
                        End If
                        If intB(i) = j Then
                            ifound2 = intB(i)
                        End If
                        If intC(i) = j Then
                            ifound3 = intC(i)
                        End If
                        If intD(i) = j Then
                            ifound4 = intD(i)
                        End If
                        If ifound1 > 0 And ifound2 > 0 And ifound3 > 0 And ifound4 > 0 Then
                            Exit For
                        End If
                    Next

                    If ifound1 = 0 Then
                        intA(i) = i
                    End If
                    If ifound2 = 0 Then
                        intB(i) = i
                    End If
                    If ifound3 = 0 Then
                        intC(i) = i
                    End If
                    If ifound4 = 0 Then
                        intD(i) = i
                    End If

                    strline(i) = "L" & CStr(i) & "=" & CStr(ipx1(i) + irevoffset) & ":" & CStr(ipy1(i) - irevoffset) & ":" &
                                 CStr(ipx2(i) - irevoffset) & ":" & CStr(ipy2(i) + irevoffset) & ":" & CStr(intExit(i)) & ":" &
                                 CStr(intA(i)) & ":" & CStr(intB(i)) & ":" & CStr(intC(i)) & ":" & CStr(intD(i)) & ":" & CStr(itrack(i)) & ":" &
                                 CStr(ulMask(i)) & ":" & CStr(ilabeltype(i)) & "~" & strtext(i)
                    yardlines.Add(strline(i))
                End If
            Next i

            IO.File.WriteAllLines(yardfile, yardlines.ToArray)
        End Sub

        Private Sub dotext()
            'routine draws the track text, exit numbers and siding numbers

            Dim ilimit As Integer = 100

            Try
                For i = 1 To iarraycntr
                    If strtext(i) <> Nothing And intA(i) > 0 Then
                        'limit applies for both x and y draw
                        If (ixtext(i) > lefthook - ilimit And
                           ixtext(i) < lefthook + ElroBex.GameViewForm.DrawWidth + ilimit And
                           iytext(i) > tophook - ilimit And iytext(i) < tophook + ElroBex.GameViewForm.DrawHeight + ilimit) Then

                            'text drawn with shadow effect

                            Draw2DText(strtext(i), CInt(ixtext(i) - lefthook - xoffset((itextcol(i) - 16))), CInt(iytext(i) - tophook - yoffset(itextcol(i) - 16)), colour(itextcol(i)), FontSize(ifont(i)))

                        End If
                    End If

                    If intExit(i) > 0 And intA(i) > 0 Then
                        'draw exit numbers
                        If ixtext(i) > lefthook - ilimit And
                           ixtext(i) < lefthook + ElroBex.GameViewForm.DrawWidth + ilimit And
                           iytext(i) > tophook - ilimit And iytext(i) < tophook + ElroBex.GameViewForm.DrawHeight + ilimit Then

                            Draw2DText(CStr(intExit(i)), CInt(ixtext(i) - lefthook - 3), CInt(iytext(i) - tophook - 6), Color.WhiteSmoke, 1)
                        End If
                    End If

                    ' siding numbers (negative values in exit array)
                    If intExit(i) < 0 And intA(i) > 0 Then
                        If ixtext(i) > lefthook - ilimit And
                           ixtext(i) < lefthook + ElroBex.GameViewForm.DrawWidth + ilimit And
                           iytext(i) > tophook - ilimit And iytext(i) < tophook + ElroBex.GameViewForm.DrawHeight + ilimit Then

                            Draw2DText(CStr(Math.Abs(intExit(i))), CInt(ixtext(i) - lefthook - 3), CInt(iytext(i) - tophook - 6), colour(itracktxt(i)), 1)
                        End If
                    End If

                Next
            Catch e As Exception
            End Try
        End Sub

        Private Sub MapMake_SizeChanged(sender As Object, e As EventArgs) Handles Me.SizeChanged
            If WindowState = FormWindowState.Minimized Then
                'minimised window not visible
                SelsaNix.Form1.bolnodopaint = True

                isInFocus = False
            End If

            If WindowState = FormWindowState.Maximized Then
                'window maximised
                SelsaNix.Form1.bolnodopaint = False

                isInFocus = True
            End If
        End Sub

        Private Sub MapMake_FormClosing(sender As Object, e As FormClosingEventArgs) Handles Me.FormClosing
            'Only saves if the loading process didn't generate errors
            SaveMap()

            SelsaNix.Form1.iyardref = 0
            SelsaNix.Form1.intMapLoaded = 0

            StopRun()
            Utility.Timer(DirectXTimer.Stop)

            'release the background textures from memory
            For ivar = 0 To ixtex * iytex - 1
                backgroundTextures(ivar).Dispose()
            Next ivar

            RemoveChatHandlers()

            resetall()
        End Sub
#End Region

#Region "Map Make Form Actions"

        Private Sub MapMake_PreviewKeyDown(sender As Object, e As PreviewKeyDownEventArgs) Handles Me.PreviewKeyDown
            e.IsInputKey = True
        End Sub

#End Region

    End Class

End Namespace
