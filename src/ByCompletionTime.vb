''' <summary>
''' Orders timed activities by completion time, earliest first, for GameTimer's sorted set; null
''' arguments throw.
''' </summary>
Public Class ByCompletionTime
    Implements IComparer(Of ITimedActivity)

    Public Function Compare(ByVal x As ITimedActivity, ByVal y As ITimedActivity) As Integer Implements IComparer(Of ITimedActivity).Compare
        If x Is Nothing Then
            Throw New ArgumentNullException("x")
        End If
        If y Is Nothing Then
            Throw New ArgumentNullException("y")
        End If

        Dim cmp As Integer = x.CompletionTime.CompareTo(y.CompletionTime)
        ' Equal times fall back to hash codes, since a SortedSet treats a comparison of 0 as a
        ' duplicate and would not add the second item.
        If cmp = 0 Then      ' Items with same completion time
            cmp = x.GetHashCode().CompareTo(y.GetHashCode())  ' Comparison from hashcodes
        End If
        Return cmp
    End Function

End Class
