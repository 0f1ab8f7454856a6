''' <summary>
''' Finds, exports and imports a vehicle's timed activities. Export joins each activity's own text
''' with semicolons, and import splits it back, handing each piece to the importer picked by its
''' leading type code.
''' </summary>
Public NotInheritable Class TimedActivityHelper

    Public Shared Function GetSecondsUntilActivityComplete(Of T)(ByVal activities As IEnumerable(Of ITimedActivity)) As Integer
        ' GetActivity returns T, so the value goes through Object to reach ITimedActivity; -1
        ' means no activity of that type.
        Dim activity As ITimedActivity = CType(CObj(GetActivity(Of T)(activities)), ITimedActivity)
        If activity IsNot Nothing Then
            Return activity.GetSecondsUntilComplete()
        Else
            Return -1
        End If
    End Function

    Public Shared Function GetActivity(Of T)(ByVal activities As IEnumerable(Of ITimedActivity)) As T
        If activities Is Nothing Then
            Return Nothing
        End If
        For Each tia In activities
            ' Returns the first match in enumeration order, or Nothing when the list is Nothing or
            ' none matches.
            If TypeOf tia Is T Then
                Return CType(CObj(tia), T)
            End If
        Next
        Return Nothing
    End Function

    Public Shared Function HasActivity(Of t)(ByVal activities As IEnumerable(Of ITimedActivity)) As Boolean
        Return GetActivity(Of t)(activities) IsNot Nothing
    End Function

    Public Shared Function ExportToString(ByVal activities As IEnumerable(Of ITimedActivity)) As String
        If activities.Count = 0 Then
            ' '0' marks an empty list and ImportFromString skips it; otherwise pieces are joined,
            ' e.g. '1,57,120;1,60,30'.
            Return "0"
        End If
        Dim exports As List(Of String) = New List(Of String)
        For Each tim As ITimedActivity In activities
            exports.Add(tim.ExportToString())
        Next
        Return String.Join(";", exports)
    End Function

    Public Shared Sub ImportFromString(ByVal s As String, ByVal veh As Vehicle, ByVal timer As GameTimer)
        If String.IsNullOrEmpty(s) Then
            Exit Sub
        End If
        If s = "0" Then
            Exit Sub     ' Empty collection
        End If
        ' A single activity has commas but no semicolon, e.g. '1,57,120', and still gets through.
        If Not s.Contains(";") AndAlso Not s.Contains(",") Then
            Exit Sub
        End If

        Dim actsSplit = s.Split(";"c)
        For Each act In actsSplit
            Dim typeCheck As TimedActivityID = CType(CInt(act.Split(","c)(0)), TimedActivityID)
            If typeCheck = TimedActivityID.TimedRepairActivity Then
                TimedRepairActivity.ImportFromString(act, veh, timer)
            Else
                ' Pieces before an unknown type have already been imported and registered when
                ' this throws.
                Throw New Exception("Unknown activity type: " & CStr(CInt(typeCheck)))
            End If
        Next
    End Sub

End Class
