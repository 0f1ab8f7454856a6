Imports ElroBex.SplitString

''' <summary>
''' One scheduled route read from a TSAR file or built directly. Its = and &lt;&gt; operators
''' compare only the route ID.
''' </summary>
Public Class TSARRoute
    Implements IComparable
    Public ReadOnly Property Symbol As String
    Public ReadOnly Property TrainName As String
    Public ReadOnly Property OriginYardID As MapID
    Public ReadOnly Property DestinationYardID As MapID
    Public ReadOnly Property RouteYardIDs As MapID()
    Public ReadOnly Property Notes As String
    Public ReadOnly Property TSARType As TSARType
    Public ReadOnly Property ID As Integer

    Public ReadOnly Property EffectiveDate As Date
    Public ReadOnly Property ExpirationDate As Date

    Public ReadOnly Property FullID As String
        Get
            ' Gives "database-type-route", for example "2-3-12". TSARUtil.GetTSAR accepts this
            ' form because Enum.Parse also takes the numeric value.
            Return String.Format("{0}-{1}-{2}", CInt(TSARType.TSARDB.ID), TSARType.ID, Me.ID)
        End Get
    End Property

    Private logger As SOLVONEXLogger

    ''' <summary>
    ''' TSARRoutes can be generated in two ways. Either from instantiating them by themselves, or from constructing them from a file.
    ''' This constructor is for the first case. All of the route information is passed in directly.
    ''' </summary>
    Public Sub New(ByVal id As Integer, ByVal tsarType As TSARType, ByVal symbol As String, ByVal trainName As String,
                   ByVal originYardID As MapID, ByVal destinationYardID As MapID, ByVal routeYardIDs As MapID(),
                   ByVal notes As String, ByVal effectiveDate As Date, ByVal expirationDate As Date, ByVal logger As SOLVONEXLogger)
        Me._TSARType = tsarType
        Me._ID = id

        Me.logger = logger

        ' Shortline and Passenger put a space after the prefix ("AB 12"), while all others join
        ' them directly ("AB12").
        If tsarType.TSARDB.ID = TSARID.Shortline OrElse tsarType.TSARDB.ID = TSARID.Passenger Then
            Me._Symbol = tsarType.SymbolPrefix & " " & symbol
        Else
            Me._Symbol = tsarType.SymbolPrefix & symbol
        End If
        Me._TrainName = trainName
        Me._OriginYardID = originYardID
        Me._DestinationYardID = destinationYardID
        ' The array is copied, so later changes to the caller's array do not reach the route.
        ' routeYardIDs must not be Nothing.
        Me._RouteYardIDs = DirectCast(routeYardIDs.Clone(), MapID())
        Me._Notes = notes
        Me._EffectiveDate = effectiveDate
        Me._ExpirationDate = expirationDate
    End Sub

    ''' <summary>
    ''' TSARRoutes can be generated in two ways. Either from instantiating them by themselves, or from constructing them from a file.
    ''' This constructor is for the second case. A set of file lines is passed in to the constructor, which reads them and determines
    ''' the route information from there.
    ''' </summary>
    ''' <param name="fileLines"></param>
    ''' <param name="id"></param>
    Public Sub New(ByVal fileLines As IEnumerable(Of String), ByVal id As Integer, ByVal tsarType As TSARType, ByVal logger As SOLVONEXLogger)
        Me._TSARType = tsarType
        Me._id = id

        Me.logger = logger

        ' These lines set the default for a TSARRoute if no values are given in the file.
        ' These defaults are used when TSARRoutes are created in code and have no values really.
        Dim timeString As String = "-09-00"
        Me._EffectiveDate = DateTime.ParseExact("2000-01-01" + timeString, "yyyy-MM-dd-hh-mm", Nothing)
        Me._ExpirationDate = DateTime.ParseExact("2099-12-31" + timeString, "yyyy-MM-dd-hh-mm", Nothing)

        ' We should now have train constructor lines, so parse all of the data from them
        For Each line As String In fileLines
            Dim split As String() = SplitEquals(line, 2)
            Dim key As String = split(0)

            ' Unknown keys are ignored, and a repeated key overwrites the earlier value. Without
            ' an "S" line, Symbol stays Nothing.
            Select Case key
                Case "S"
                    ' Parse Symbol - The prefix of the TSARType is added to the symbol at the time of route parsing.
                    If tsarType.TSARDB.ID = TSARID.Shortline OrElse tsarType.TSARDB.ID = TSARID.Passenger Then
                        Me._Symbol = tsarType.SymbolPrefix & " " & split(1)
                    Else
                        Me._Symbol = tsarType.SymbolPrefix & split(1)
                    End If
                Case "N"
                    ' Parse Train Name
                    If split(1).Trim().Length > 0 Then Me._TrainName = split(1)
                Case "O"
                    ' Parse Yard ID
                    Me._OriginYardID = MapID.FromInt(CInt(split(1)))
                Case "D"
                    ' Parse Yard ID
                    Me._DestinationYardID = MapID.FromInt(CInt(split(1)))
                ' Blank entries are skipped. If none remain, the route falls back to the origin
                ' yard as it stands at this point, so an "O" line must come before the "R" line.
                ' With no "R" line at all, RouteYardIDs stays Nothing.
                Case "R"
                    Dim yardList As New List(Of MapID)
                    For Each strYardID As String In SplitComma(split(1))
                        If String.IsNullOrWhiteSpace(strYardID) Then
                            Continue For
                        End If
                        yardList.Add(MapID.FromInt(CInt(strYardID)))
                    Next
                    If yardList.Count = 0 Then
                        yardList.Add(MapID.FromInt(CInt(Me.OriginYardID)))
                    End If
                    Me._RouteYardIDs = yardList.ToArray()
                Case "F"
                    ' Effective Date
                    If split(1).Trim().Length > 0 Then Me._EffectiveDate = DateTime.ParseExact(split(1).Trim() + timeString, "yyyy-MM-dd-hh-mm", Nothing)
                Case "X"
                    If split(1).Trim().Length > 0 Then Me._ExpirationDate = DateTime.ParseExact(split(1).Trim() + timeString, "yyyy-MM-dd-hh-mm", Nothing)
                Case "T"
                    ' Parse Notes/Description
                    ' Notes is what goes into the comments section of the desc= line of the train constructor.
                    Me._Notes = split(1).Replace("~", Environment.NewLine)
            End Select
        Next

    End Sub

    ''' <summary>
    ''' Generates a TSAR symbol string that can be used in menus and lineups.
    ''' </summary>
    ''' <returns></returns>
    Public Function GenerateTrainSymbol(Optional applyCurrentDay As Boolean = True, Optional addName As Boolean = True) As String
        Dim results As String = ""
        ' Adds the TSAR prefix and type ONLY if the user is playing off-TSAR during implementation.
        ' We check this by seeing if the train would translate to actual TSARs.
        If TSARType.TSARDB.ID <> TSARID.Default AndAlso TSARType.TSARDB.ID <> TSARID.Shortline Then
            results = [Enum].GetName(GetType(TSARID), TSARType.TSARDB.ID) & " "
        End If

        results &= Symbol

        If applyCurrentDay Then
            ' there may a 00 that indicates that the actual day of the year should be inserted
            If results.Contains("0-00") Then
                Dim doy As String = (DateTime.Now.DayOfYear Mod 100).ToString("D2")
                Dim replacement As String = "0-" & doy

                results = results.Replace("0-00", replacement)
            End If

            ' Uses the day of the month padded to two digits, for example 7 becomes "07".
            If results.Contains("##") Then
                Dim dayOfMonth As String = (DateTime.Now.Day).ToString("D2")
                results = results.Replace("##", dayOfMonth)
            End If

            ' DayOfWeek starts at 0 (Sunday) in .NET. Since our days start on 1, but Sunday is 7,
            ' we turn a 0 into 7
            If results.Contains("%") Then
                ' This gives Monday 1 through Sunday 7.
                Dim weekdayNumber As Integer = CInt(DateTime.Now.DayOfWeek)
                If weekdayNumber = 0 Then
                    weekdayNumber = 7
                End If
                Dim replacement As String = weekdayNumber.ToString("D1")
                results = results.Replace("%", replacement)
            End If
        End If

        ' For example, AB12 'Night Freight'.
        If addName AndAlso Not IsNothing(Me.TrainName) Then
            results += String.Format(" '{0}'", TrainName)
        End If

        Return results
    End Function

    ''' <summary>
    ''' Implements the Icomparable interface so that TSARRoutes can be sorted and compared.
    ''' </summary>
    ''' <param name="obj"></param>
    ''' <returns></returns>
    Public Function CompareTo(obj As Object) As Integer Implements IComparable.CompareTo
        ' Nothing sorts before every route. Routes sort by Symbol using culture-sensitive string
        ' comparison.
        If IsNothing(obj) Then Return 1

        Dim other As TSARRoute = TryCast(obj, TSARRoute)
        If Not IsNothing(other) Then
            Return Me.Symbol.CompareTo(other.Symbol)
        Else
            Throw New ArgumentException("Other object is not a TSARRoute")
        End If
    End Function

    ''' <summary>
    ''' Needed for TSARUtil to setup TSARTypes.
    ''' It is called on initial TSARDB creation to set the TSARType object to the TSARROute object.
    ''' </summary>
    ''' <param name="tt"></param>
    Public Sub SetTSARType(tt As TSARType)
        ' FullID and the database key both depend on this, so set it before the route is stored.
        Me._TSARType = tt
    End Sub

    Public Shared Operator =(a As TSARRoute, b As TSARRoute) As Boolean
        ' Routes with the same ID in different types or databases compare equal. When either side
        ' is Nothing, both = and <> return False.
        If a Is Nothing OrElse b Is Nothing Then Return False
        Return a.ID = b.ID
    End Operator

    Public Shared Operator <>(a As TSARRoute, b As TSARRoute) As Boolean
        If a Is Nothing OrElse b Is Nothing Then Return False
        Return a.ID <> b.ID
    End Operator
End Class
