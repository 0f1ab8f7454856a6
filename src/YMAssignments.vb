''' <summary>
''' Maps each MapID to a YM string, where a reserved marker value locks child IDs against
''' reassignment. It can also compare itself with another instance to list which maps changed.
''' </summary>
Public Class YMAssignments
    Private Const CHILD_ID_MARKER As String = "ChildID"

    Private _Assignments As New Dictionary(Of MapID, String)

    Default Public Property Item(mapid As MapID) As String
        Get
            ' Reading a missing key throws KeyNotFoundException, so call ContainsKey first.
            Return _Assignments(mapid)
        End Get
        Set(value As String)
            ' Setting the marker the first time is allowed, but once a map holds it, every later
            ' set throws, including setting the marker again.
            If _Assignments.ContainsKey(mapid) AndAlso _Assignments(mapid) = CHILD_ID_MARKER Then
                Throw New Exception("Cannot set YM at a child ID")
            End If

            _Assignments(mapid) = value
        End Set
    End Property

    Public Function ContainsKey(key As MapID) As Boolean
        Return _Assignments.ContainsKey(key)
    End Function

    ''' <summary>
    ''' Compares from this side only: each key here whose value differs from other's yields a
    ''' change, with other's value as old and this value as new. A key missing from other counts as
    ''' "", so this "A" against no entry gives "" to "A". Keys that exist only in other are not
    ''' reported.
    ''' </summary>
    Public Function GetYMChanges(ByVal other As YMAssignments) As Dictionary(Of MapID, YMChange)
        Dim d As New Dictionary(Of MapID, YMChange)
        For Each mapid As MapID In _Assignments.Keys
            Dim thisYM As String = Me(mapid)
            Dim otherYM As String = ""
            If other.ContainsKey(mapid) Then
                otherYM = other(mapid)
            End If

            If thisYM = otherYM Then
                Continue For
            End If

            Dim ym As New YMChange
            ym.mapid = mapid
            ym.oldYM = otherYM
            ym.newYM = thisYM

            d(mapid) = ym
        Next

        Return d
    End Function

End Class
