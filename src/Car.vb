''' <summary>
''' A piece of rolling stock.
''' </summary>
Public NotInheritable Class Car
    Inherits Vehicle

#Region "Constructor method"

    ''' <summary>
    ''' Leaves CarType and CarLoad as Nothing until parsing or assignment sets them, while
    ''' LoadFraction starts at 1.0.
    ''' </summary>
    Public Sub New()
    End Sub

#End Region

#Region " Other Instance Methods "

    ''' <summary>
    ''' The base call runs first so the copy already carries the shared Vehicle state before these
    ''' fields are set. The LoadFraction and NumPassengers setters check the copy's own IsLoaded and
    ''' IsPassenger, so they store zero if the copy doesn't qualify. DirectCast throws if vehCopy is
    ''' not a Car.
    ''' </summary>
    Public Overrides Sub CopyPropertiesTo(ByVal vehCopy As Vehicle, Optional copyPositionData As Boolean = True)
        MyBase.CopyPropertiesTo(vehCopy, copyPositionData)
        With DirectCast(vehCopy, Car)
            .LoadFraction = Me.LoadFraction
            .NumPassengers = Me.NumPassengers
            .SortID = Me.SortID
            .HumpJobData = Me.HumpJobData
            .LastHumpedAs = Me.LastHumpedAs
            .PreviousSidingNumber = Me.PreviousSidingNumber
            .CarLoad = Me.CarLoad
        End With
    End Sub

#End Region

#Region "Instance Properties"

    Public Overrides ReadOnly Property TypeGroup As String = "F"

    ''' <summary>
    ''' The setter calls UpdateCachedData after storing the type, so assign through this property
    ''' rather than the field, or cached values keep the old type.
    ''' </summary>
    Public Overrides Property CarType As CarType
        Get
            Return _CarType
        End Get
        Set(ByVal value As CarType)
            Me._CarType = value
            Me.UpdateCachedData()
        End Set
    End Property
    Private _CarType As CarType = Nothing

    Public Property CarLoad As CarLoad
        Get
            Return _CarLoad
        End Get
        Set(ByVal value As CarLoad)
            ' Nothing is replaced by the null car load, so once any value has been assigned the
            ' getter never returns Nothing; before that it still returns Nothing.
            If IsNothing(value) Then value = GameData.CarLoads.GetNullCarLoad()
            Me._CarLoad = value
        End Set
    End Property
    Private _CarLoad As CarLoad = Nothing

    Public Property LoadFraction As Single
        Get
            Return Me._LoadFraction
        End Get
        Set(ByVal value As Single)
            'not loaded cars always have zero load fraction
            If Not Me.IsLoaded Then
                Me._LoadFraction = 0.0F
                Exit Property
            End If
            ' Clamped to 0..1, e.g. 1.3 gives 1.0 and -0.2 gives 0.0.
            Me._LoadFraction = CSng(Math.Max(0.0, Math.Min(value, 1.0)))
        End Set
    End Property
    Private _LoadFraction As Single = 1.0F

    Public ReadOnly Property LoadPercentage As Integer
        Get
            ' CInt rounds half to even, e.g. 0.125 gives 12.5 and then 12, while 0.455 gives 45.5
            ' and then 46.
            Return CInt(Me._LoadFraction * 100)
        End Get
    End Property

    ''' <summary>
    ''' Clearing the flag also zeroes LoadFraction, but setting it to True leaves the fraction at 0,
    ''' so callers assign LoadFraction afterwards.
    ''' </summary>
    Public Overrides Property IsLoaded As Boolean
        Get
            Return MyBase.IsLoaded
        End Get
        Set(ByVal value As Boolean)
            Me._IsLoaded = value
            If Not Me._IsLoaded Then Me.LoadFraction = 0.0F
        End Set
    End Property

    ''' <summary>
    ''' Requires CarType to be set; with Nothing this throws.
    ''' </summary>
    Public Overrides ReadOnly Property Length As Integer
        Get
            Return Me.CarType.Length
        End Get
    End Property
    ''' <summary>
    ''' Only the loaded share of LoadWeight is added, e.g. EmptyWeight 30, LoadWeight 70 and
    ''' fraction 0.5 give 30 + 35 = 65; when unloaded the fraction is ignored.
    ''' </summary>
    Public Overrides ReadOnly Property Weight As Integer
        Get
            If Me.IsLoaded Then
                Return CInt(Me.CarType.EmptyWeight + Me.CarType.LoadWeight * Me.LoadFraction)
            Else
                Return Me.CarType.EmptyWeight
            End If
        End Get
    End Property

    ''' <summary>
    ''' Non-passenger cars and negative values both store 0, so the count is only kept when
    ''' IsPassenger is already true at the time of the set.
    ''' </summary>
    Public Property NumPassengers As Integer
        Get
            Return Me._NumPassengers
        End Get
        Set(ByVal value As Integer)
            'if thecar is not passenger, no need to set any value
            If Not Me.IsPassenger Then
                value = 0
            ElseIf value < 0 Then
                value = 0
            End If
            Me._NumPassengers = value
        End Set
    End Property
    Private _NumPassengers As Integer = 0

    Public Property SortID As Integer = 0

    Public Property HumpJobData As Integer = 0

    Public Property LastHumpedAs As String
        Get
            Return Me._LastHumpedAs
        End Get
        Set(ByVal value As String)
            ' Colons become spaces, e.g. "A:B" is stored as "A B"; assigning Nothing throws
            ' because Replace is called on it.
            Me._LastHumpedAs = value.Replace(":", " ")
        End Set
    End Property
    Private _LastHumpedAs As String = ""

    ''' <summary>
    ''' Both siding properties read the current Destination, so they change whenever the car is
    ''' rerouted.
    ''' </summary>
    Public ReadOnly Property SidingNumber As Integer
        Get
            Return Me.Destination.SidingNumber
        End Get
    End Property
    Public ReadOnly Property SidingNumberToDisplay As Integer
        Get
            Return CInt(Me.Destination.SidingNumberToDisplay)
        End Get
    End Property

    Public Property PreviousSidingNumber As Integer = 0
#End Region

#Region "Other Instance Methods"

    ''' <summary>
    ''' Tries the exact siding first and falls back to any accepting siding on the same map when
    ''' that siding is unassigned or refuses this car; the fallback can itself come back unassigned.
    ''' </summary>
    Public Overrides Function ParseDestination(ByVal mapID As MapID, ByVal sidingNumber As Integer) As CarDestination
        Dim result As CarDestination = GameData.CarDestinations.TryGetDestination(mapID, sidingNumber)

        If result.IsUnassigned OrElse Not result.CanAccept(Me) Then result = GameData.CarDestinations.TryGetDestinationAnySiding(mapID, Me, -1)

        Return result
    End Function

    ''' <summary>
    ''' Parses and processes the vehicle-specific (subclass-specific) tokens of a destination info (DestID) line.
    ''' </summary>
    ''' <param name="tokens">All the tokens in the destination info (DestID) line.</param>
    ''' <param name="previousVehicle">Vehicle preceding this Vehicle (for articulated units), or nothing if none.</param>
    ''' <param name="isEnteringMap">Specifies if the Vehicle is entering at an ingress from off-map.</param>
    Public Overrides Function ParseDestinationIDLine(ByVal tokens() As String, ByVal previousVehicle As Vehicle, ByVal isEnteringMap As Boolean) As Boolean
        ' The base parse runs first and its result is passed back unchanged. Fields then come from
        ' tokens 4, 5, 11, 14, 15 and 18, and CInt throws on non-numeric text.
        Dim retVal As Boolean = MyBase.ParseDestinationIDLine(tokens, previousVehicle, isEnteringMap)
        '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
        Dim loadID As Integer = CInt(tokens(4))
        Me.CarLoad = GameData.CarLoads.GetCarLoad(Me, loadID)
        Dim sidingNum As Integer = CInt(tokens(5))
        ' Out-of-range sidings collapse to 0, e.g. 120 or -3 both become 0.
        If sidingNum < 0 OrElse sidingNum > 99 Then sidingNum = 0
        Me.PreviousSidingNumber = sidingNum
        ' Uses IsLoaded as it stands after the base parse to choose whether the load or the unload
        ' location gets the siding.
        If Me.IsLoaded Then
            Me.LastLoadLocation = Me.LastLoadLocation.ConvertToSpecificDestination(sidingNum)
        ElseIf Not Me.IsLoaded Then
            Me.LastUnloadLocation = Me.LastUnloadLocation.ConvertToSpecificDestination(sidingNum)
        End If
        ' A percentage, e.g. "75" gives 0.75; the setter forces 0 if the car is not loaded.
        Me.LoadFraction = CSng(CSng(tokens(11)) / 100.0)
        If IsPassenger Then
            Me.NumPassengers = CInt(tokens(14))
        End If
        ' Hump data and the last-humped name are read only for cars already on the map, so
        ' entering cars keep their current values; "0" in token 18 leaves LastHumpedAs unchanged.
        If Not isEnteringMap Then Me.HumpJobData = CInt(tokens(15))
        If Not isEnteringMap AndAlso tokens(18) <> "0" Then
            Me.LastHumpedAs = tokens(18)
        End If
        Return retVal
        '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    End Function

    Public Overrides Sub ParseTypeIDLine(ByVal line As String)
        MyBase.ParseTypeIDLine(line)
        ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
        'Line Syntax:  "TypeID:CarTypeCode"
        '                    0      1        
        Dim typeID As Integer = CInt(line.Remove(0, 7))
        ' Remove(0, 7) drops the seven-character "TypeID:" prefix, e.g. "TypeID:42" gives 42.
        ' Unknown IDs fall back to key 9, which must exist in CarTypes.
        If Not GameData.CarTypes.ContainsKey(typeID) Then
            typeID = 9 '"Unknown car type"
        End If
        Me.CarType = GameData.CarTypes(typeID)
        ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    End Sub

#End Region

#Region " Specialized Instance Methods "
    ''' <summary>
    ''' The car is marked empty before RouteCarOnUnload, so the router sees an unloaded car. The
    ''' pre-routing destination is kept as prevDest for LastUnloadLocation, PreviousSidingNumber and
    ''' the history entry. A random repair assignment may follow, and the activity event is raised
    ''' only when one is applied.
    ''' </summary>
    Public Sub UnloadCar(sidingid As Integer)

        Destination = GameData.CarDestinations.TryGetDestination(Destination, sidingid)
        Dim prevDest As CarDestination = Destination
        IsLoaded = False
        Dim nextDest As CarDestination = CarRouter.RouteCarOnUnload(Me)
        LastUnloadLocation = prevDest
        PreviousSidingNumber = prevDest.SidingNumber
        Destination = nextDest
        History.Add(New VehicleHistoryEntry(prevDest.Map, HistoryEntryType.Unloaded, "Unloaded", Nothing, Nothing, 1))

        If RepairAssigner.RandomlyApplyRepairAssignment(Me, prevDest.Map, RepairTrigger.Unloading, New RandomRepairParameters With {.milesTravelled = 0.0, .isShopPresent = False, .isTerminalYard = False, .carType = Me.CarType}) Then
            Me.OnActivityOccurred(New VehicleActivityEventArgs(VehicleActivity.RouteToShopAfterUnloading, prevDest.Map))
        End If
    End Sub

    ''' <summary>
    ''' Returns False without change when the car is already loaded, damaged, home for repair, or in
    ''' an articulated set that cannot load; later refusals happen after Destination has already
    ''' moved to the chosen siding.
    ''' </summary>
    Public Function LoadCar(sidingID As Integer) As Boolean
        If Me.IsLoaded Then Return False
        '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
        If Me.IsDamaged Then
            Return False
        ElseIf Me.IsHomeForRepair Then
            Return False
        ElseIf Me.IsArticulated AndAlso Not Me.ArticCarset.CanLoad Then
            Return False
        End If
        '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''

        Destination = GameData.CarDestinations.TryGetDestinationAnySiding(Destination.Map.ID, Me, sidingID)
        ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
        Dim CarsToLoad As New List(Of Vehicle)
        ' Repair checks cover every car of an articulated set only when none is loaded; if any is
        ' loaded the list stays empty and no check is made.
        If Me.IsArticulated Then
            If Not Me.ArticCarset.AreAnyLoaded Then
                CarsToLoad.AddRange(Me.ArticCarset.Vehicles)
            End If
        Else
            CarsToLoad.Add(Me)
        End If
        For Each CTL As Vehicle In CarsToLoad
            Dim damaged As Boolean = False
            If RepairAssigner.RandomlyApplyRepairAssignment(CTL, Me.Destination.Map, RepairTrigger.Loading, New RandomRepairParameters With {.milesTravelled = 0.0, .isShopPresent = False, .isTerminalYard = False, .carType = CTL.CarType}) Then
                CTL.OnActivityOccurred(New VehicleActivityEventArgs(VehicleActivity.RefusedForLoading, CTL.Destination.Map))
                damaged = True
            End If
            ' The first car that draws a repair ends the attempt with False, so cars later in the
            ' list are not checked.
            If damaged Then Return False
        Next
        Dim loadName As String
        Dim currentDestination As CarDestination = Destination
        Me.IsLoaded = True
        Dim prevDest As CarDestination = LastLoadLocation
        LastLoadLocation = currentDestination
        ' The router gets the previous load location because LastLoadLocation has already been
        ' overwritten with this siding.
        Dim newDest As CarDestination = CarRouter.RouteCarOnLoad(Me, prevDest)
        PreviousSidingNumber = currentDestination.SidingNumber
        Destination = newDest
        ' When there is no route for the load, the unassigned destination has emptied the car; it is
        ' left at this siding, LastLoadLocation is restored and False is returned.
        If Me.Destination.IsUnassigned Then
            LastLoadLocation = prevDest
            Destination = currentDestination
            Return False
        Else
            Me.OriginatingUser = GameData.Options.StringOption("Username")
            ' Set after IsLoaded is True so the setter keeps it, e.g. MinLoadPercent 60 and a draw
            ' of 85 give 0.85.
            Me.LoadFraction = CSng(RNG.RandomInt(Me.CarType.MinLoadPercent, 100) / 100)
            If Me.IsPassenger Then
                loadName = "Station of Origin"
            Else
                loadName = "Loaded"
            End If
            Me.History.Add(New VehicleHistoryEntry(LastLoadLocation.Map, HistoryEntryType.Loaded, loadName, Nothing, Nothing, 1))
            If Me.IsPassenger Then
                ' Passenger cars get a random count and a second history entry reporting it.
                Me.NumPassengers = RNG.RandomInt(36, 74)
                Me.History.Add(New VehicleHistoryEntry(Me.LastLoadLocation.Map, HistoryEntryType.PassengerReport, (Me.NumPassengers & " Passengers Boarded."), Nothing, Nothing, 1))
            End If
            Return True
        End If
    End Function

    ''' <summary>
    ''' Only acts when the base repair leaves the car home for repair. Each other loaded car in its
    ''' articulated set is unloaded first (the loop casts each to Car). If this car is loaded, it is
    ''' then unloaded and OriginalDestination is chosen.
    ''' </summary>
    Public Overrides Sub RepairAtRIPTrack(ByVal location As MapData)
        MyBase.RepairAtRIPTrack(location)
        If Me.IsHomeForRepair Then
            If Me.IsArticulated Then
                For Each C As Car In Me.ArticCarset.Vehicles
                    If C Is Me Then
                    Else
                        If C.IsLoaded Then C.UnloadForDamagedCar(location)
                    End If
                Next
            End If
            If Me.IsLoaded Then
                Me.UnloadForDamagedCar(location)
                ' Dedicated service swaps OriginalDestination with the pool destination, and a
                ' shipper pool copies the pool destination. Otherwise the last load location is
                ' used if assigned, else the unassigned destination.
                If Me.PoolAssignment.IsAssigned AndAlso (Me.PoolAssignment.PoolType = PoolType.DedicatedService OrElse
                                                         Me.PoolAssignment.PoolType = PoolType.ShipperPool) Then
                    If Me.PoolAssignment.PoolType = PoolType.DedicatedService Then
                        Dim temp As CarDestination = Me.OriginalDestination
                        Me.OriginalDestination = Me.PoolAssignment.Destination
                        Me.PoolAssignment.Destination = temp
                    Else
                        Me.OriginalDestination = Me.PoolAssignment.Destination
                    End If
                ElseIf Me.LastLoadLocation.IsAssigned Then
                    Me.OriginalDestination = Me.LastLoadLocation
                Else
                    Me.OriginalDestination = GameData.CarDestinations.UnassignedDestination
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Cars home for repair keep their destination; any other car is left unassigned after its load
    ''' is removed.
    ''' </summary>
    Public Sub UnloadForDamagedCar(ByVal location As MapData)
        Me.History.Add(New VehicleHistoryEntry(location, HistoryEntryType.Unloaded, "Load transferred from damaged car", Nothing, Nothing, 1))
        Me.IsLoaded = False
        If Not Me.IsHomeForRepair Then Me.Destination = GameData.CarDestinations.UnassignedDestination
    End Sub

#End Region
End Class
