''' <summary>
''' Represents one line of a vehicle's history (map, entry type, date, message, player and exit
''' number), parsed from saved text and formatted back into it. FromString splits a hash-separated
''' record, lets any field be "^" to reuse the value of the previous entry, and sends text with no
''' hash to FromCustomString. Dates are written and read as MM/dd/yyyy under en-US formatting, so
''' parsing does not depend on the machine's culture. The Message setter removes '#' so a message
''' cannot break the hash-separated layout.
''' </summary>
Public Class VehicleHistoryEntry
    Public Property Map As MapData
    Public Property EntryType As HistoryEntryType
    Public Property EntryDate As Date
    Private _Message As String
    Public Property Message As String
        Get
            Return _Message
        End Get
        Set(value As String)
            ' Replacing '#' with spaces stops a message from creating extra fields when the record
            ' is split on '#'; assigning Nothing here throws NullReferenceException.
            _Message = value.Replace("#"c, " "c)
        End Set
    End Property
    Public Property Player As String
    Public Property ExitNumber As Integer

    ''' <summary>
    ''' A fixed en-US format keeps the ParseExact call in FromString independent of the current
    ''' culture.
    ''' </summary>
    Private Shared ReadOnly dtfi As Globalization.DateTimeFormatInfo = _
        Globalization.CultureInfo.GetCultureInfo("en-us").DateTimeFormat

    Public Sub New(ByVal map As MapData, ByVal entryType As HistoryEntryType, ByVal message As String, Optional ByVal entryDate As Date = Nothing, Optional ByVal player As String = Nothing, Optional ByVal ExitNumber As Integer = 1)
        ' Comparing to Nothing means comparing to Date.MinValue, so an explicitly passed MinValue
        ' is also replaced by today.
        If entryDate = Nothing Then
            entryDate = Date.Today
        End If
        If IsNothing(player) Then
            player = GameData.Options.StringOption("Username") ' since options might not be loaded yet at the time of static data load :/
        End If
        Me.Map = map
        Me.EntryType = entryType
        Me.Message = message
        Me.EntryDate = entryDate
        Me.Player = player
        Me.ExitNumber = ExitNumber
    End Sub

    ''' <summary>
    ''' Gives the enum's stored integer; for example, Unloaded gives 41.
    ''' </summary>
    Public ReadOnly Property EntryTypeValue As Integer
        Get
            Return CType(Me.EntryType, Integer)
        End Get
    End Property

    ''' <summary>
    ''' Pads month and day to two digits, so month 3, day 5 produces "03/05/" followed by the year,
    ''' which is the shape FromString parses.
    ''' </summary>
    Public Function DateToString() As String
        Dim sa As New List(Of String)
        sa.Add(EntryDate.Month.ToString("D2"))
        sa.Add(EntryDate.Day.ToString("D2"))
        sa.Add(EntryDate.Year.ToString)

        Return String.Join("/", sa.ToArray())
    End Function

    Public Shared Function FromString(ByVal s As String, Optional prevEntry As VehicleHistoryEntry = Nothing) As VehicleHistoryEntry
        ' The second piece of the split is kept as the record and the header before it is dropped.
        If s.StartsWith("History") Then
            s = SplitString.SplitEquals(s, 2)(1) ' strip out the header
        End If

        ' Text without '#' is not a field record, so it goes to the free-text parser.
        If Not s.Contains("#") Then ' custom strings
            Return FromCustomString(s)
        End If

        Dim sa As String() = SplitString.SplitHash(s)
        Dim prefixAddition As Integer = 0 ' for some reason this got extraneously introduced in a few cases, not sure why -- this is temp
        ' When more than six fields arrive and the first one is blank, every index below shifts by
        ' one to skip it.
        If sa.Length > 6 And String.IsNullOrWhiteSpace(sa(0)) Then
            prefixAddition = 1
        End If

        ' A "^" anywhere needs a previous entry to copy from; without one, the record is logged
        ' and rejected before any field is read.
        For Each ss As String In sa
            If ss = "^" AndAlso prevEntry Is Nothing Then
                GameData.Logger.Log(Nothing, "History entry refers to nonexistent previous entry: " & s)
                Return Nothing
            End If
        Next

        Dim mapid As Integer
        ' Each field below either copies the matching property of prevEntry on "^" or parses its
        ' own text.
        If sa(0 + prefixAddition) = "^" Then
            mapid = prevEntry.Map.ID
        Else
            ' A non-numeric map ID makes the whole entry Nothing instead of throwing.
            Try
                mapid = CInt(sa(0 + prefixAddition))
            Catch ex As InvalidCastException
                Return Nothing
            End Try
        End If

        Dim entryType As HistoryEntryType
        If sa(1 + prefixAddition) = "^" Then
            entryType = prevEntry.EntryType
        Else
            ' The integer becomes the enum directly; for example, "40" gives Loaded.
            entryType = CInt(sa(1 + prefixAddition))
        End If


        Dim theDate As Date
        If sa(2 + prefixAddition) = "^" Then
            theDate = prevEntry.EntryDate
        Else
            ' The text must have a two-digit month and day and a four-digit year, which is the
            ' form DateToString writes.
            theDate = Date.ParseExact(sa(2 + prefixAddition), "MM/dd/yyyy", dtfi)
        End If

        Dim msg As String
        If sa(3 + prefixAddition) = "^" Then
            msg = prevEntry.Message
        Else
            msg = sa(3 + prefixAddition)
        End If

        Dim player As String
        If sa(4 + prefixAddition) = "^" Then
            player = prevEntry.Player
        Else
            player = sa(4 + prefixAddition)
        End If

        ' The exit number is optional and stays -1 when absent; with no prefix, six fields means
        ' index 5 exists and is read, while five fields leave -1.
        Dim exitNum As Integer = -1
        If sa.Length >= 5 + prefixAddition + 1 Then
            exitNum = CInt(sa(5 + prefixAddition))
        End If

        Return New VehicleHistoryEntry(GameData.Maps(mapid), entryType, msg, theDate, player, exitNum)
    End Function

    ''' <summary>
    ''' Text without "Passenger" becomes a Created entry on the unassigned map; otherwise the text
    ''' is split at its first space into a map ID and a message, giving a PassengerReport.
    ''' </summary>
    Private Shared Function FromCustomString(ByVal s As String) As VehicleHistoryEntry
        If Not s.Contains("Passenger") Then
            ' Passing Nothing as the date makes the constructor use today, and the empty player
            ' string is kept because it is not Nothing.
            Return New VehicleHistoryEntry(GameData.Maps(GameData.UNASSIGNED_MAP_ID), HistoryEntryType.Created, s.Trim, Nothing, "", 1)
        End If

        ' The split makes at most two pieces, so "12 Passenger text" gives map ID 12 and keeps the
        ' rest of the message intact.
        Dim sa As String() = s.Split(New Char() {" "c}, 2)
        Dim mapid As Integer = CInt(sa(0))
        Dim msg As String = sa(1).Trim()

        Return New VehicleHistoryEntry(GameData.Maps(mapid), HistoryEntryType.PassengerReport, msg, Nothing, "", 1)
    End Function

End Class
