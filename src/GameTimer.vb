''' <summary>
''' Keeps registered activities sorted by completion time and, as Tick advances game time, completes
''' each one that is due, earliest first.
''' </summary>
Public Class GameTimer
    Private _registeredActivities As SortedSet(Of ITimedActivity) = New SortedSet(Of ITimedActivity)(New ByCompletionTime)
    Private _elapsed As Single

    Public ReadOnly Property Elapsed As Single
        Get
            Return _elapsed
        End Get
    End Property

    Public Sub Tick(ByVal elapsed As Single)
        _elapsed += elapsed

        ' Complete all activities whose time has elapsed
        While _registeredActivities.Count > 0
            ' The first element is the earliest; e.g. at 105 elapsed, one due at 103 completes and
            ' one due at 110 ends the loop.
            If _registeredActivities(0).CompletionTime > _elapsed Then
                Exit While     ' Everything else is a later time
            End If
            Dim nextActivity As ITimedActivity = _registeredActivities(0)
            ' complete the activity
            _registeredActivities.Remove(nextActivity)
            nextActivity.CompleteActivity()
        End While
    End Sub

    Public Sub Register(ByVal activity As ITimedActivity)
        If activity Is Nothing Then
            Throw New ArgumentNullException("activity")
        End If
        ' Set before Add because the set places items by it: at 50 elapsed, a duration of 300
        ' gives 350.
        activity.CompletionTime = _elapsed + activity.Duration
        _registeredActivities.Add(activity)
    End Sub

    Public Sub UnRegister(ByVal activity As ITimedActivity)
        If activity Is Nothing Then
            Throw New ArgumentNullException("activity")
        End If
        _registeredActivities.Remove(activity)
    End Sub

    Public Function GetSecondsUntilActivityComplete(ByVal activity As ITimedActivity) As Integer
        ' CInt rounds to whole seconds, e.g. 350 minus 229.6 gives 120; overdue activities give
        ' negative values.
        Return CInt(activity.CompletionTime - Me.Elapsed)
    End Function

End Class
