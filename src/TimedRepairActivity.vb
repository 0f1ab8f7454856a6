''' <summary>
''' A repair of one vehicle at a map location that finishes when the GameTimer reaches its
''' completion time. Creating one attaches it to the vehicle but not to the timer, so callers
''' register it; on completion the activity repairs the vehicle and detaches itself.
''' </summary>
Public Class TimedRepairActivity : Implements ITimedActivity

    Private _gameTimer As GameTimer

    Public ReadOnly Property RepairLocation As MapData
    Private _vehicle As Vehicle
    Public Property Vehicle As Vehicle Implements ITimedActivity.Vehicle
        Get
            Return _vehicle
        End Get
        Set(value As Vehicle)
            _vehicle = value
            ' Setting Vehicle also registers this activity with that vehicle, so the constructor
            ' attaches it at once.
            _vehicle.RegisterTimedActivity(Me)
        End Set
    End Property
    ''' <summary>
    ''' Default length of 300; CopyTo and ImportFromString replace it with the seconds remaining
    ''' before registering.
    ''' </summary>
    Public Property Duration As Single = 300 Implements ITimedActivity.Duration
    Public Property CompletionTime As Single Implements ITimedActivity.CompletionTime

    Public Sub New(ByVal veh As Vehicle, ByVal location As MapData, ByVal timer As GameTimer)
        Vehicle = veh
        RepairLocation = location
        _gameTimer = timer
    End Sub

    Public Sub CompleteActivity() Implements ITimedActivity.CompleteActivity
        Vehicle.RepairAtRIPTrack(RepairLocation)
        ' Only detaches from the vehicle: GameTimer.Tick has already removed the activity from its
        ' set before calling this.
        Vehicle.UnregisterTimedActivity(Me)
    End Sub

    Public Sub Cancel() Implements ITimedActivity.Cancel
        Vehicle.UnregisterTimedActivity(Me)
        _gameTimer.UnRegister(Me)
    End Sub

    ''' <summary>
    ''' The copy keeps the same finish time up to whole-second rounding: at 230 elapsed with
    ''' completion at 350, Duration becomes 120 and Register sets 230 plus 120, which is 350. The
    ''' original stays attached and registered.
    ''' </summary>
    Public Sub CopyTo(ByVal veh As Vehicle) Implements ITimedActivity.CopyTo
        Dim activity As TimedRepairActivity = New TimedRepairActivity(veh, RepairLocation, _gameTimer)
        With activity
            .Duration = GetSecondsUntilComplete()
            _gameTimer.Register(activity)
        End With
    End Sub

    Public Function GetSecondsUntilComplete() As Integer Implements ITimedActivity.GetSecondsUntilComplete
        Return _gameTimer.GetSecondsUntilActivityComplete(Me)
    End Function

    Public Function ExportToString() As String Implements ITimedActivity.ExportToString
        ' Format is "type,locationID,secondsRemaining", for example "1,57,120". The leading 1 is
        ' TimedActivityID.TimedRepairActivity, the type code read back by
        ' TimedActivityHelper.ImportFromString.
        Return String.Format("{0},{1},{2}", CInt(TimedActivityID.TimedRepairActivity), RepairLocation.ID, _gameTimer.GetSecondsUntilActivityComplete(Me))
    End Function

    Public Shared Sub ImportFromString(ByVal s As String, ByVal veh As Vehicle, ByVal timer As GameTimer)
        Dim splitStr As IEnumerable(Of String) = s.Split(","c)
        Dim location As MapData = GameData.Maps(CInt(splitStr(1)))
        Dim secondsUntilComplete As Integer = CInt(splitStr(2))
        ' A vehicle that already has a repair activity keeps it, and the imported one is dropped.
        If veh.HasActivityOfType(GetType(TimedRepairActivity)) Then
            Exit Sub
        End If
        Dim activity As TimedRepairActivity = New TimedRepairActivity(veh, location, timer)
        activity.Duration = secondsUntilComplete
        timer.Register(activity)
    End Sub

End Class
