Imports Microsoft.DirectX
Imports Microsoft.DirectX.Direct3D

''' <summary>
''' A background thread only requests repaints. All Direct3D work runs in OnPaint on the UI thread,
''' through the subclass's RunGameLoopAndDraw.
''' </summary>
Public MustInherit Class GameViewForm
    Inherits System.Windows.Forms.Form

    Protected graphicsdevice As Device = Nothing
    Protected presentparams As PresentParameters = Nothing

    Protected isDeviceReady As Boolean = False
    Protected isDeviceInitialised As Boolean = False
    Protected readyToDraw As Boolean = False

    ''' <summary>
    ''' Back buffer and textures share one format, and that format is what adapter selection checks
    ''' for.
    ''' </summary>
    Protected Const BACK_BUFFER_FORMAT As Format = Format.A8R8G8B8
    Protected Const TEXTURE_FORMAT As Format = Format.A8R8G8B8

    Private drawStopwatch As New Stopwatch()
    Protected Property TargetFPS As Integer = 60

    Private timerThread As Threading.Thread

    Private _elapsedTime As Single = 0F



    Protected Sub New()

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.

    End Sub

    ''' <summary>
    ''' Shared across all GameViewForm instances. They are not updated while minimized, so the last
    ''' usable size is kept.
    ''' </summary>
    Public Shared Property DrawWidth As Integer = 0
    Public Shared Property DrawHeight As Integer = 0

    Protected Property DoGameLoop As Boolean = True

    Protected ReadOnly Property ElapsedTime As Single
        Get
            Return _elapsedTime
        End Get
    End Property

    Protected MustOverride Property ErrorInGameLoop As Boolean
    Protected MustOverride Sub HandleLostDevice()
    Protected MustOverride Sub HandleResetDevice()
    Protected MustOverride Sub RunGameLoopAndDraw()
    Protected MustOverride ReadOnly Property Logger As FYMLogger

    Private Sub GameViewForm_Resize() Handles MyBase.ClientSizeChanged

        If WindowState = FormWindowState.Minimized Then Exit Sub
        'save current width/height
        Dim clientSize As Size = Me.ClientSize
        DrawWidth = clientSize.Width
        DrawHeight = clientSize.Height

    End Sub

    Protected Function InitialiseGraphicsDevice() As Boolean

        ' Cleared first so that any early Return leaves drawing disabled.
        isDeviceInitialised = False
        isDeviceReady = False

        'Select adapter to use
        Dim adapter As AdapterInformation = Nothing
        If (Manager.Adapters.Count = 0) Then
            Logger.Log(Me, "No adapters found")
            Return False
        End If
        Logger.Log(Me, "Enumerating adapters - found " & Manager.Adapters.Count)
        For Each adapterinfo As AdapterInformation In Manager.Adapters

            Logger.Log(Me, "Adapter #" & adapterinfo.Adapter)
            Logger.Log(Me, "ID " & adapterinfo.Information.DeviceId)
            Logger.Log(Me, adapterinfo.Information.Description)
            Logger.Log(Me, adapterinfo.Information.DeviceName)
            Dim dm As DisplayMode = adapterinfo.CurrentDisplayMode
            Logger.Log(Me, "Current display mode: " & dm.Width & "x" & dm.Height & " " & dm.RefreshRate & "Hz " & System.Enum.GetName(GetType(Format), dm.Format))

            ' The first adapter that passes is used. Later ones are only logged.
            If (Manager.CheckDeviceType(adapterinfo.Adapter, DeviceType.Hardware, adapterinfo.CurrentDisplayMode.Format, TEXTURE_FORMAT, True)) Then

                Logger.Log(Me, "Adapter supports A8R8G8B8")

                If (adapter Is Nothing) Then
                    Logger.Log(Me, "Adapter chosen")
                    adapter = adapterinfo
                End If

            End If

        Next

        If (adapter Is Nothing) Then
            'no adapter supporing A8R8G8B8
            Logger.Log(Me, "No hardware adapter supporting A8R8G8B8 for backbuffer")
            Return False
        End If


        presentparams = New PresentParameters

        With presentparams
            .Windowed = True
            .SwapEffect = SwapEffect.Flip
            .BackBufferFormat = BACK_BUFFER_FORMAT
            .PresentFlag = 0 ' add PresentFlag.Lockable to enable tile resource locking
            ' Present does not wait for vertical retrace. Frame pacing comes only from the Run
            ' loop.
            .PresentationInterval = PresentInterval.Immediate
        End With

        ' The device is tied to this form's window, so the form's handle must exist.
        graphicsdevice = New Device(adapter.Adapter, DeviceType.Hardware, Me, CreateFlags.HardwareVertexProcessing, presentparams)

        isDeviceInitialised = True
        isDeviceReady = True

        Return True

    End Function

    'Main game loop
    Private Sub Run()

        If drawStopwatch.IsRunning Then
            drawStopwatch.Restart()
        Else
            drawStopwatch.Start()
        End If

        ' TargetFPS must be positive. Example: a frequency of 10,000,000 at 60 FPS gives 166,667
        ' ticks per frame and 83,333 for half.
        Dim frameTicks As Long = Stopwatch.Frequency / TargetFPS
        Dim halfFrameTicks As Long = frameTicks / 2

        While (DoGameLoop)

            'Looks like this is locking for about the amount of time left between frames
            'Adds one or more calls between DirectX calls, so maybe it keeps DirectX
            'from waiting on something while that thread can't do other work?
            System.Threading.SpinWait.SpinUntil(Function() (drawStopwatch.ElapsedTicks > halfFrameTicks))

            'Wait for another frame to be ready
            While (drawStopwatch.ElapsedTicks < frameTicks)
            End While

            ' Seconds since the last paint: frames whose repaint requests merge into one paint
            ' add up until OnPaint has drawn.
            _elapsedTime += drawStopwatch.ElapsedTicks / Stopwatch.Frequency

            ' The empty While keeps this thread busy on a core until the frame time is reached.
            drawStopwatch.Restart()

            ' This only requests a repaint. Requests made before the form paints are merged into
            ' one. Mono's Invalidate is not safe off the UI thread, so the request is posted to it.
            If Me.IsHandleCreated Then Me.BeginInvoke(New MethodInvoker(AddressOf Me.Invalidate)) 'repaint
        End While

    End Sub

    Protected Sub StartRun()

        ' The old loop is stopped first so only one thread drives repaints.
        If (timerThread IsNot Nothing AndAlso timerThread.IsAlive) Then
            StopRun()
        End If

        DoGameLoop = True
        'Background thread that only requests repaints (Invalidate via BeginInvoke)
        timerThread = New Threading.Thread(AddressOf Run)
        timerThread.IsBackground = True
        timerThread.Start()

    End Sub

    Protected Sub StopRun()
        DoGameLoop = False
        ' Requires StartRun to have run. The thread gets 100 ms to see DoGameLoop = False.
        If (timerThread.Join(100) = False) Then
            'force termination of thread
            timerThread.Abort()
        End If
    End Sub



    ''' <summary>
    ''' Not overridable, so subclasses must draw through RunGameLoopAndDraw, which keeps the device
    ''' checks in front of every draw.
    ''' </summary>
    Protected NotOverridable Overrides Sub OnPaint(ByVal e As System.Windows.Forms.PaintEventArgs)

        ' After a failure, only base painting is done, so the error is not rethrown on every
        ' repaint.
        If ErrorInGameLoop Then
            MyBase.OnPaint(e)
            Exit Sub
        End If

        'This is here to Not invoke the paint if we don't have our game resources ready
        If (graphicsdevice Is Nothing OrElse Not isDeviceInitialised OrElse Not readyToDraw) Then
            MyBase.OnPaint(e)
            Exit Sub
        End If

        Try

            Dim status As Integer = 0
            Dim isCooperativeLevelOk As Boolean = graphicsdevice.CheckCooperativeLevel(status)

            If (isCooperativeLevelOk = False) Then

                'http://www.rastertek.com/dx9tut48.html
                'https://msdn.microsoft.com/en-us/library/windows/desktop/bb172914(v=vs.85).aspx
                If (status = -2005530520) Then 'D3DERR_DEVICELOST
                    'Device lost: The device has been lost but cannot be reset at this time. So do not render at this time.
                    Exit Sub
                ElseIf (status = -2005530519) Then 'D3DERR_DEVICENOTRESET
                    'Device not reset: Lost but can be reset, so go ahead and reset
                    ResetGraphicsDevice()
                    ' Drawing resumes on the next paint after the reset.
                    Exit Sub
                Else
                    'just some unknown error, meh
                    Debug.Print("Unknown error code: " & status)
                End If

            End If

            If (isCooperativeLevelOk And Me.isDeviceReady) Then

                RunGameLoopAndDraw()
                _elapsedTime = 0F

            End If

        Catch ex1 As DeviceLostException
            'do nothing
        Catch ex2 As DeviceNotResetException
            'do nothing
        Catch exc As Exception
            ' Set before rethrowing so later paints skip drawing.
            ErrorInGameLoop = True
            Throw New Exception("Error in paint()", exc)
        End Try

    End Sub

    Private Sub ResetGraphicsDevice()

        ' Cleared first so no draw runs mid-reset. Direct3D 9 Reset fails while default-pool
        ' resources exist, so HandleLostDevice must release them first.
        isDeviceReady = False
        HandleLostDevice()
        graphicsdevice.Reset(New PresentParameters() {presentparams})
        'Being reset mode
        Dim status As Integer = 0
        ' If the device is still unusable, resources are not restored and the field stays False.
        If (graphicsdevice.CheckCooperativeLevel(status) = False) Then
            Exit Sub
        End If

        'Now that we know the device isn't being reset, restore all the textures and initial state
        HandleResetDevice()

        isDeviceReady = True

    End Sub

End Class
