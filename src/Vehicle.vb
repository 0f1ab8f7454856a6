' Models one rail vehicle: its identity and the reporting mark derived from its name, its load and
' repair flags, its destination and pool assignment, the track position of its two axles, its
' coupled neighbours, its articulation role and a history log. Assignments to Destination pass
' through a setter that enforces home-shop, acceptance and unloading rules and forwards to an
' attached articulated carset. Because of that setter, the repair methods and the save-line parser
' change IsHomeForRepair before they assign Destination. UpdateCachedData must run after CarType
' is set, so that the car-type flags read during parsing are current. The TS1/TS2 and X/Y fields
' feed the direction, off-map and drawing-orientation calculations, and the equality operators
' compare vehicles by ID.
Option Strict On
Option Explicit On

Imports System.Collections.ObjectModel
Imports ElroBex.CarDestinationManager

Public MustInherit Class Vehicle

    'Note: axle 1 is the left axle, and axle 2 is the right axle
    'Timed Activities will explicitly handle axles, and how they effect the car's overall coupledness

    Public MustOverride ReadOnly Property TypeGroup As String
    ''' <summary>
    ''' Derived classes supply the car type, the length and the weight. The router choice in
    ''' CarRouter and the cached flags in UpdateCachedData both read CarType.
    ''' </summary>
    Public MustOverride Property CarType As CarType
    Public MustOverride ReadOnly Property Length As Integer
    Public MustOverride ReadOnly Property Weight As Integer

    ''' <summary>
    ''' Backing counter for nextVehicleID. It is shared by every vehicle, and ResetUniqueIDs sets it
    ''' back to 1.
    ''' </summary>
    Private Shared _nextVehicleID As Integer = 1

    'Copies all properties from this instance to another
    Public Overridable Sub CopyPropertiesTo(ByVal vehCopy As Vehicle, Optional copyPositionData As Boolean = True)
        'copy name
        vehCopy.Name = Me.Name

        vehCopy.CarType = Me.CarType

        'copy MilesTravelled
        vehCopy.MilesTravelled = Me.MilesTravelled

        vehCopy.IsDamaged = Me.IsDamaged
        vehCopy.IsHomeForRepair = Me.IsHomeForRepair
        vehCopy.IsContaminated = Me.IsContaminated
        vehCopy.IsLoaded = Me.IsLoaded


        ' Copies element by element into the target's own array, so the two vehicles do not share
        ' RouteMiles afterwards. The target's array must be at least 3 by 10, as the constructor
        ' allocates it.
        For j As Integer = 0 To MaxRouteMilesValueIndex
            For i As Integer = 0 To MaxRouteMilesCategoryIndex
                vehCopy.RouteMiles(j, i) = Me.RouteMiles(j, i)
            Next
        Next
        vehCopy.ID = Me.ID

        If copyPositionData Then
            vehCopy.TS1 = Me.TS1
            vehCopy.TS2 = Me.TS2
            vehCopy.X1 = Me.X1
            vehCopy.Y1 = Me.Y1
            vehCopy.X2 = Me.X2
            vehCopy.Y2 = Me.Y2
            vehCopy.IsAxle1DirForward = Me.IsAxle1DirForward
            vehCopy.IsAxle2DirForward = Me.IsAxle2DirForward
            vehCopy.HasLeftMap = Me.HasLeftMap
            vehCopy.IsReversedInTrain = Me.IsReversedInTrain
            vehCopy.GraphicsPixelOffsetIndex = Me.GraphicsPixelOffsetIndex
            vehCopy.GraphicsPixelOffsetIndex2 = Me.GraphicsPixelOffsetIndex2
            vehCopy.DoSwapLocoDisplay = Me.DoSwapLocoDisplay
        End If
        vehCopy.TrainID = Me.TrainID
        vehCopy.ArticType = Me.ArticType
        vehCopy.UncoupleTimeout = Me.UncoupleTimeout

        ' The unqualified BlockData on the right is this vehicle's value, so the target refers to
        ' the same block object.
        vehCopy.BlockData = BlockData

        ' An articulated target takes the destination through ArticUnitDestMap, which writes the
        ' field directly and skips the home-shop, acceptance and carset handling in the
        ' Destination setter.
        If Me.IsArticulated Then
            vehCopy.ArticUnitDestMap = Me.Destination
        Else
            vehCopy.Destination = Me.Destination
        End If
        vehCopy.LastLoadLocation = Me.LastLoadLocation
        vehCopy.LastUnloadLocation = Me.LastUnloadLocation
        vehCopy.PoolAssignment = Me.PoolAssignment
        vehCopy.OriginalDestination = Me.OriginalDestination
        vehCopy.OriginatingUser = Me.OriginatingUser

        ' The target's history is cleared first so that it ends up with exactly this vehicle's
        ' entries, not its own entries followed by these.
        vehCopy.History.Clear()
        vehCopy.History.AddRange(Me.History)
        ' Each ongoing timed activity copies itself onto the target through its own CopyTo.
        CopyActivitiesTo(vehCopy)
    End Sub
    ''' <summary>
    ''' Hands the target vehicle to every activity in this vehicle's ongoing list. What each
    ''' activity copies is decided by its CopyTo implementation.
    ''' </summary>
    Public Sub CopyActivitiesTo(other As Vehicle)
        For Each activity In _ongoingTimedActivities
            activity.CopyTo(other)
        Next
    End Sub
    ''' <summary>
    ''' MemberwiseClone is shallow, so the clone shares the History list, the RouteMiles array and
    ''' the timed-activity list with this vehicle. CopyPropertiesTo is the way to get separate
    ''' History and RouteMiles storage.
    ''' </summary>
    Public Function CloneVehicle() As Vehicle
        Return DirectCast(Me.MemberwiseClone(), Vehicle)
    End Function

    Private _name As String
    Private _reportingMark As ReportingMark
    Public Overridable Property Name() As String
        Get
            Return _name
        End Get
        Set(value As String)
            _name = value
            ' The reporting mark is recomputed on every assignment, so ReportingMark tracks the
            ' last name set through this setter. Until Name is first set, the mark keeps its
            ' default of Nothing.
            _reportingMark = ReportingMark.ExtractReportingMark(Name)
        End Set
    End Property
    Public ReadOnly Property ReportingMark As ReportingMark
        Get
            Return _reportingMark
        End Get
    End Property


    ''' <summary>
    ''' These bounds are inclusive, so RouteMiles has 3 rows (indices 0 to 2) and 10 columns
    ''' (indices 0 to 9).
    ''' </summary>
    Public Const MaxRouteMilesValueIndex As Integer = 2
    Public Const MaxRouteMilesCategoryIndex As Integer = 9


    Public Overridable ReadOnly Property HP As Integer

    ''' <summary>
    ''' The routing type looked up for the reporting mark picks one of the car type's routers. Any
    ''' routing type other than Railroad, Pool or Leasor falls through to the private-owner router.
    ''' </summary>
    Public ReadOnly Property CarRouter As ICarRouter
        Get
            'The routing type of the reporting mark selects which of the car type's routers is used

            Select Case GameData.CarOwnerLookup.GetRoutingType(ReportingMark)
                Case RoutingType.Railroad
                    Return CarType.RailroadCarRouter
                Case RoutingType.Pool
                    Return CarType.PoolCarRouter
                Case RoutingType.Leasor
                    Return CarType.LeasorCarRouter
                Case Else
                    Return CarType.PrivateOwnerCarRouter
            End Select
        End Get
    End Property


    'Timed Activity will explicitly handle Miles Travelled
    Public Property MilesTravelled() As Single
    Public Property BlockData() As BlockData
    ''' <summary>
    ''' Gives the 1-based position of this vehicle's block in its train's block list, or 0 when
    ''' there is no block or no train. For example, a block at index 2 gives 3, and a block missing
    ''' from the list gives IndexOf's -1 plus 1, which is 0.
    ''' </summary>
    Public ReadOnly Property BlockID() As Integer
        Get
            If BlockData Is Nothing OrElse Train Is Nothing Then
                Return 0
            Else
                Return 1 + Train.Blocks.IndexOf(BlockData)
            End If
        End Get
    End Property

    Public ReadOnly History As New List(Of VehicleHistoryEntry)

    ''' <summary>
    ''' With empty history, the map passed in is returned. Otherwise the result is the map of the
    ''' last Arrived, Loaded or Unloaded entry, or the last entry's map when no entry of those kinds
    ''' exists.
    ''' </summary>
    Public Function GetLikelyCurrentMap(currentOpenMap As MapData) As MapData
        If History.Count = 0 Then Return currentOpenMap

        Dim lastMap = LastHistoryEntry.Map
        For Each entry As VehicleHistoryEntry In History
            If entry.EntryType = HistoryEntryType.Arrived OrElse entry.EntryType = HistoryEntryType.Loaded OrElse entry.EntryType = HistoryEntryType.Unloaded Then lastMap = entry.Map
        Next

        Return lastMap
    End Function

    'Timed activity will explicitly handle route milage for the incoming and loaded miles
    Public Property RouteMiles() As Integer(,)
    Private _IsDamaged As Boolean
    Public Property IsDamaged() As Boolean
        Get
            Return _IsDamaged
        End Get
        Set(ByVal Value As Boolean)
            _IsDamaged = Value
        End Set
    End Property
    Public Property IsHomeForRepair() As Boolean
    Public Property IsContaminated() As Boolean
    ''' <summary>
    ''' Protected so that derived classes and the constructor can set the load state without going
    ''' through the overridable IsLoaded setter.
    ''' </summary>
    Protected _IsLoaded As Boolean=False
    Public Overridable Property IsLoaded() As Boolean
        Get
            Return _IsLoaded
        End Get
        Set(value As Boolean)
            _IsLoaded = value
        End Set
    End Property
    Public Property CarCoupledEnd1() As Vehicle
    Public Property CarCoupledEnd2() As Vehicle
    Public Property ID() As Integer
    ''' <summary>
    ''' Each read hands out the current counter value and then increments it, so reading this
    ''' property twice uses up two IDs. For example, after a reset the first read returns 1 and the
    ''' next returns 2.
    ''' </summary>
    Public Shared ReadOnly Property nextVehicleID As Integer
        Get
            Dim newID = _nextVehicleID
            _nextVehicleID += 1
            Return newID
        End Get
    End Property

    Public Shared Sub ResetUniqueIDs()
        _nextVehicleID = 1
    End Sub
    Public Property TS1() As TrackSection
    Public Property TS2() As TrackSection
    Public Property X1() As Single
    Public Property Y1() As Single
    Public Property X2() As Single
    Public Property Y2() As Single
    Public Property IsAxle1DirForward() As Boolean
    Public Property IsAxle2DirForward() As Boolean
    Public Property TrainID() As Integer
    Public Property Train() As Train
    Public Property ArticType() As VehicleUtilities.ArticType
    Public Property ArticCarset() As ArticulatedCarset

    Public Property HasLeftMap() As Boolean 'If the unit exits a map, we mark it here
    Public Property IsReversedInTrain() As Boolean

    Private _UncoupleTimeout As Double = 0

    ''' <summary>
    ''' Negative values are clamped to 0, so setting -3 stores 0.
    ''' </summary>
    Public Property UncoupleTimeout As Double
        Get
            Return _UncoupleTimeout
        End Get
        Set(value As Double)
            _UncoupleTimeout = System.Math.Max(value, 0)
        End Set
    End Property

    ''' <summary>
    ''' Compares the direction of the line from axle 1 to axle 2 with TS1's direction, taken the way
    ''' axle 1 is travelling. TS1 must not be Nothing.
    ''' </summary>
    Public ReadOnly Property IsAxle1MovingTowardsAxle2 As Boolean
        Get
            Dim tsAngle As Double
            If IsAxle1DirForward Then
                tsAngle = System.Math.Atan2(TS1.Y2 - TS1.Y1, TS1.X2 - TS1.X1)
            Else
                tsAngle = System.Math.Atan2(TS1.Y1 - TS1.Y2, TS1.X1 - TS1.X2)
            End If
            Dim carMotionAngle As Double = System.Math.Atan2(Y2 - Y1, X2 - X1)
            'angle between motion and track line angle right now
            Dim relativeAngle As Double = carMotionAngle - tsAngle
            'normalize relativeAngle between -pi and pi
            While relativeAngle > Math.PI
                relativeAngle = relativeAngle - 2 * Math.PI
            End While
            While relativeAngle < -Math.PI
                relativeAngle = relativeAngle + 2 * Math.PI
            End While
            'relativeAngle in 1st or 4th quadrant (relative to tsAngle means between -pi/2 and pi/2 -> axle 1 moving with axle 2 end (position in train)
            'relativeAngle in 2nd or 3rd quadrant means reversed (axle 1 at position 2 in train)
            If System.Math.Abs(relativeAngle) < Math.PI / 2 Then
                Return True
            Else
                Return False
            End If
        End Get
    End Property

    Private _ongoingTimedActivities As New List(Of ITimedActivity)

    ''' <summary>
    ''' A new read-only wrapper over the live list is returned on each call. Callers cannot add or
    ''' remove items through it, but it reflects later Register and Unregister calls.
    ''' </summary>
    Public ReadOnly Property OngoingTimedActivities As ReadOnlyCollection(Of ITimedActivity)
        Get
            Return New ReadOnlyCollection(Of ITimedActivity)(_ongoingTimedActivities)
        End Get
    End Property
    Private _Destination As CarDestination
    ''' <summary>
    ''' Car's internal assigned destination. Articulated units pass the destination on to their carset.
    ''' </summary>
    Public Overridable Property Destination() As CarDestination
        Get
            Return _Destination
        End Get
        Set(ByVal Value As CarDestination)
            'Home shop for repair cars must preserve their original destination
            'Should only be changed when the vehicle is repaired at the shop
            If Me.IsHomeForRepair Then
                'Don't change destination to just any destination
                If Value.IsUnassigned Then
                    Exit Property
                ElseIf TypeOf Value Is HomeShopForRepairDestination Then
                    'Also, home shop won't be changed to a service track
                Else
                    Exit Property
                End If
            End If
            ' A destination that refuses this vehicle is replaced by the unassigned destination
            ' rather than rejected. The unassigned rule below then unloads the car.
            If Not Value.CanAccept(Me) Then
                Value = GameData.CarDestinations.UnassignedDestination
            End If

            If Value.IsUnassigned Then
                'Car must be unloaded to be unassigned
                IsLoaded = False
            End If
            ' When the vehicle belongs to an articulated carset, the carset receives the
            ' destination and this vehicle's field is not written here.
            If Not IsNothing(ArticCarset) Then
                ArticCarset.SetDestination(Me, Value)
            Else
                _Destination = Value
            End If

        End Set
    End Property

    Public Property LastLoadLocation As LoadOrUnloadDestination
    Public Property LastUnloadLocation As LoadOrUnloadDestination

    Public Property PoolAssignment As PoolAssignment

    Public Property OriginalDestination As CarDestination

    Public Property OriginatingUser As String

    ''' <summary>
    ''' Both of these read Destination directly, so they need a non-Nothing destination.
    ''' </summary>
    Public ReadOnly Property IsUnassigned As Boolean
        Get
            Return Destination.IsUnassigned
        End Get
    End Property
    Public ReadOnly Property IsAssigned As Boolean
        Get
            Return Destination.IsAssigned
        End Get
    End Property

    ''' <summary>
    ''' Recomputes the car-type flags that the Is... properties below return. Those flags are plain
    ''' fields, so they stay False until the first call and go stale if CarType changes without
    ''' another call.
    ''' </summary>
    Public Sub UpdateCachedData()
        _IsIMCar = CarType.IsIMCar
        _IsAutorack = CarType.IsAutorackCar
        _IsIMOrAutorack = _IsIMCar Or _IsAutorack
        _IsRoadrailer = CarType.IsRoadrailerCar
        _IsIMAutorackRR = _IsIMOrAutorack Or _IsRoadrailer
        _IsPassenger = CarType.IsPassengerCar
        _IsFreightCar = CarType.IsFreightCarType
    End Sub

    Private _IsIMCar As Boolean
    Public ReadOnly Property IsIMCar As Boolean
        Get
            Return _IsIMCar
        End Get
    End Property

    Private _IsAutorack As Boolean
    Public ReadOnly Property IsAutorack As Boolean
        Get
            Return _IsAutorack
        End Get
    End Property

    Private _IsIMOrAutorack As Boolean
    Public ReadOnly Property IsIMOrAutorack As Boolean
        Get
            Return _IsIMOrAutorack
        End Get
    End Property

    Private _IsRoadrailer As Boolean
    Public ReadOnly Property IsRoadrailer As Boolean
        Get
            Return _IsRoadrailer
        End Get
    End Property

    Private _IsIMAutorackRR As Boolean
    Public ReadOnly Property IsIMAutorackRR As Boolean
        Get
            Return _IsIMAutorackRR
        End Get
    End Property

    Private _IsPassenger As Boolean
    Public ReadOnly Property IsPassenger As Boolean
        Get
            Return _IsPassenger
        End Get
    End Property

    Private _IsFreightCar As Boolean
    Public ReadOnly Property IsFreightCar As Boolean
        Get
            Return _IsFreightCar
        End Get
    End Property

    ''' <summary>
    ''' Writes the destination field directly, with none of the checks in the Destination setter.
    ''' CopyPropertiesTo uses it for articulated units.
    ''' </summary>
    Public WriteOnly Property ArticUnitDestMap As CarDestination
        Set(ByVal value As CarDestination)
            _Destination = value
        End Set
    End Property

    Public ReadOnly Property IsArticulated As Boolean
        Get
            Return (ArticType <> VehicleUtilities.ArticType.Unarticulated)
        End Get
    End Property
    ''' <summary>
    ''' Only the first (A) and last (B) units of 2-, 3- and 5-unit sets count as ends. A middle unit
    ''' such as Artic3_Unit2of3_C returns False.
    ''' </summary>
    Public ReadOnly Property IsArticEndUnit As Boolean
        Get
            If Not IsArticulated Then
                Return False
            Else
                If ArticType = VehicleUtilities.ArticType.Artic2_Unit1of2_A Then
                    Return True
                ElseIf ArticType = VehicleUtilities.ArticType.Artic2_Unit2of2_B Then
                    Return True
                ElseIf ArticType = VehicleUtilities.ArticType.Artic3_Unit1of3_A Then
                    Return True
                ElseIf ArticType = VehicleUtilities.ArticType.Artic3_Unit3of3_B Then
                    Return True
                ElseIf ArticType = VehicleUtilities.ArticType.Artic5_Unit1of5_A Then
                    Return True
                ElseIf ArticType = VehicleUtilities.ArticType.Artic5_Unit5of5_B Then
                    Return True
                Else
                    Return False
                End If
            End If
        End Get
    End Property
    ''' <summary>
    ''' Gives the number of units in the vehicle's set. Unarticulated gives 1, and any articulated
    ''' type not matched in the 2-unit or 3-unit groups gives 5.
    ''' </summary>
    Public ReadOnly Property ArticUnitLength As Integer
        Get
            If Not IsArticulated Then
                Return 1
            ElseIf ArticType = VehicleUtilities.ArticType.Artic2_Unit1of2_A OrElse ArticType = VehicleUtilities.ArticType.Artic2_Unit2of2_B Then
                Return 2
            ElseIf ArticType = VehicleUtilities.ArticType.Artic3_Unit1of3_A OrElse ArticType = VehicleUtilities.ArticType.Artic3_Unit2of3_C OrElse
                ArticType = VehicleUtilities.ArticType.Artic3_Unit3of3_B Then
                Return 3
            Else
                Return 5
            End If
        End Get
    End Property
    Public ReadOnly Property IsArticAUnit As Boolean
        Get
            If ArticType = VehicleUtilities.ArticType.Artic2_Unit1of2_A OrElse ArticType = VehicleUtilities.ArticType.Artic3_Unit1of3_A _
            OrElse ArticType = VehicleUtilities.ArticType.Artic5_Unit1of5_A Then
                Return True
            Else
                Return False
            End If
        End Get
    End Property
    Public ReadOnly Property IsArticBUnit As Boolean
        Get
            If ArticType = VehicleUtilities.ArticType.Artic2_Unit2of2_B OrElse ArticType = VehicleUtilities.ArticType.Artic3_Unit3of3_B _
            OrElse ArticType = VehicleUtilities.ArticType.Artic5_Unit5of5_B Then
                Return True
            Else
                Return False
            End If
        End Get
    End Property

    Public Property GraphicsPixelOffsetIndex() As Integer
    Public Property GraphicsPixelOffsetIndex2() As Integer
    Public Property DoSwapLocoDisplay() As Boolean
    ''' <summary>
    ''' Slope breakpoints that UpdateGraphicsData compares against GetSlope. Entries 0 to 5 step
    ''' down through negative slopes, and entries 6 to 11 step down through positive slopes.
    ''' </summary>
    Private ReadOnly drawangles() As Single = {0, -0.27, -0.575, -0.8, -1.7, -3.8, 3.8, 1.7, 1.1, 0.9, 0.5, 0.2}

    Public Event ActivityOccurred As EventHandler(Of VehicleActivityEventArgs)

    ''' <summary>
    ''' ID starts at -1 and is not drawn from nextVehicleID. Name is left unset, so ReportingMark
    ''' stays Nothing until a name is assigned.
    ''' </summary>
    Public Sub New()
        _HP = 0
        MilesTravelled = 0.0F
        BlockData = Nothing
        _IsLoaded = False
        CarCoupledEnd1 = Nothing
        CarCoupledEnd2 = Nothing
        ID = -1
        TS1 = Nothing
        TS2 = Nothing
        X1 = 0
        Y1 = 0
        X2 = 0
        Y2 = 0
        IsAxle1DirForward = True
        IsAxle2DirForward = True
        TrainID = 0
        Train = Nothing
        ArticType = VehicleUtilities.ArticType.Unarticulated
        ArticCarset = Nothing
        HasLeftMap = False
        IsReversedInTrain = False
        OriginatingUser = ""
        GraphicsPixelOffsetIndex = 0
        GraphicsPixelOffsetIndex2 = 0
        DoSwapLocoDisplay = False
        ' Allocates the 3 by 10 RouteMiles array that CopyPropertiesTo and the timed activities
        ' index into.
        ReDim RouteMiles(MaxRouteMilesValueIndex, MaxRouteMilesCategoryIndex)
    End Sub

    ''' <summary>
    ''' Bits 1 and 8 are set when their flag is true, while bits 2 and 4 are set when their flag is
    ''' false. For example, state 5 gives loaded, home for repair, not damaged and not contaminated.
    ''' GetStateInteger turns those flags back into 5.
    ''' </summary>
    Public Sub ParseStateInteger(ByVal state As Integer)
        IsLoaded = ((state And &H1) <> 0)
        IsHomeForRepair = ((state And &H2) = 0)
        IsDamaged = ((state And &H4) = 0)
        IsContaminated = ((state And &H8) <> 0)
    End Sub
    Public Function GetStateInteger() As Integer
        Dim state As Integer = 0
        If IsLoaded Then state += 1
        If Not IsHomeForRepair Then state += 2
        If Not IsDamaged Then state += 4
        If IsContaminated Then state += 8
        Return state
    End Function

    ''' <summary>
    ''' The base version ignores sidingNumber and asks for the map-level destination with -1.
    ''' Derived vehicles can override this to use the siding.
    ''' </summary>
    Public Overridable Function ParseDestination(mapID As MapID, sidingNumber As Integer) As CarDestination
        Return GameData.CarDestinations.TryGetDestination(mapID, -1)
    End Function

    ''' <summary>
    ''' Reads the token array of a saved destination line. Token 0 is the shown map, 1 the miles, 2
    ''' the siding, 3 the loaded flag, 6 and 8 the original map and siding, 7 the pool map, 9 and 10
    ''' the last load and unload maps, 12 the articulation type and 16 the pool type.
    ''' </summary>
    Public Overridable Function ParseDestinationIDLine(tokens() As String, previousVehicle As Vehicle, isEnteringMap As Boolean) As Boolean
        Dim ld As CarDestinationManager = GameData.CarDestinations

        Dim shownDest As CarDestination = ParseDestination(MapID.FromInt(CInt(tokens(0))), CInt(tokens(2)))
        Dim restoreOriginalDestination As Boolean = False
        ' The home-for-repair flag is cleared before Destination is assigned below. With the flag
        ' still set, the setter would silently discard any destination that is not a home shop.
        If (shownDest.IsUnassigned OrElse Not TypeOf shownDest Is HomeShopForRepairDestination) _
            AndAlso Me.IsHomeForRepair Then
            Me.IsHomeForRepair = False
            restoreOriginalDestination = True
        End If
        MilesTravelled = CSng(tokens(1))
        ' The loaded flag read from the line is returned to the caller rather than applied to
        ' IsLoaded here.
        Dim shownLoaded As Boolean = CInt(tokens(3)) = 1

        OriginalDestination = ld.TryGetDestination(MapID.FromInt(CInt(tokens(6))), CInt(tokens(8)))
        If restoreOriginalDestination Then
            Destination = OriginalDestination
        Else
            Destination = shownDest
        End If
        If Destination.IsUnassigned Then
            IsLoaded = False
        End If

        ' This relies on UpdateCachedData having run. Otherwise the flag reads False and a pool
        ' assignment is parsed for every car.
        If IsIMAutorackRR Then
            'PoolAssignments none for IM/Autorack
            PoolAssignment = ElroBex.PoolAssignment.GetUnassigned()
        Else
            Dim pooledDest As CarDestination = ld.TryGetDestination(MapID.FromInt(CInt(tokens(7))), -1)
            If pooledDest.IsUnassigned OrElse Not pooledDest.Reassignable Then
                PoolAssignment = ElroBex.PoolAssignment.GetUnassigned()
            Else
                PoolAssignment = DirectCast(ElroBex.PoolAssignment.Parse(pooledDest, CType(CInt(tokens(16)), PoolType)), PoolAssignment)
            End If
        End If
        
        ' DirectCast throws if the looked-up destination is not a LoadOrUnloadDestination.
        LastLoadLocation = DirectCast(ld.TryGetDestination(MapID.FromInt(CInt(tokens(9))), -1), LoadOrUnloadDestination)
        LastUnloadLocation = DirectCast(ld.TryGetDestination(MapID.FromInt(CInt(tokens(10))), -1), LoadOrUnloadDestination)

        ' The articulation type is read only for autorack and intermodal cars. The vehicle is then
        ' joined to the carset that previousVehicle belongs to.
        If IsAutorack OrElse IsIMCar Then
            ArticType = CType(CInt(tokens(12)), VehicleUtilities.ArticType)
            VehicleUtilities.AddCarToArticCarset(Me, previousVehicle)
        End If

        Return shownLoaded
    End Function

    Public Overridable Sub ParseTypeIDLine(line As String)

    End Sub

    ''' <summary>
    ''' Returns Nothing when the history is empty. SecondLastHistoryEntry likewise needs at least
    ''' two entries.
    ''' </summary>
    Public ReadOnly Property LastHistoryEntry As VehicleHistoryEntry
        Get
            If History.Count > 0 Then
                Return History.Item(History.Count - 1)
            Else
                Return Nothing
            End If
        End Get
    End Property

    Public ReadOnly Property SecondLastHistoryEntry As VehicleHistoryEntry
        Get
            If History.Count > 1 Then
                Return History.Item(History.Count - 2)
            Else
                Return Nothing
            End If
        End Get
    End Property
    ''' <summary>
    ''' Builds the key=value lines that the saved data uses for type group and type ID.
    ''' </summary>
    Public Overridable Function GetTypeGroupLine() As String
        Return ("TypeGroup=" & TypeGroup)
    End Function

    Public Overridable Function GetTypeIDLine() As String
        Return ("TypeID=" & CarType.TypeID)
    End Function

    Public Overridable Function GetDescription() As String
        Return CarType.Name
    End Function

    ''' <summary>
    ''' The loaded or empty word is added only for Car instances. Coordinates are shown to one
    ''' decimal place.
    ''' </summary>
    Public Overrides Function ToString() As String
        Dim isLoadedStr As String = ""
        If TypeOf Me Is Car Then
            If IsLoaded Then
                isLoadedStr = "loaded "
            Else
                isLoadedStr = "empty "
            End If
        End If
        Return String.Format("{0} (id {1}) - {2}{3} at {4},{5} {6},{7}",
                Name, ID, isLoadedStr, GetDescription, X1.ToString("0.0"), Y1.ToString("0.0"), X2.ToString("0.0"), Y2.ToString("0.0"))
    End Function

    ''' <summary>
    ''' True when the track section's mask shares any bit with the car type's own mask or its parent
    ''' mask. For example, a ulMask of &amp;H6 and a BitMask of &amp;H2 give True.
    ''' </summary>
    Public Function MatchesUL(ts As TrackSection) As Boolean
        Return ((ts.ulMask And CarType.BitMask) <> 0 Or (ts.ulMask And CarType.ParentBitMask) <> 0)
    End Function

    Public Sub SetUnassigned()
        Me.Destination = GameData.CarDestinations.UnassignedDestination
    End Sub

    Public Sub OnActivityOccurred(ByVal e As VehicleActivityEventArgs)
        RaiseEvent ActivityOccurred(Me, e)
    End Sub

    ''' <summary>
    ''' Damage takes priority over a home-shop return, and plain servicing happens only when neither
    ''' applies.
    ''' </summary>
    Public Overridable Sub HandleRepairTrack(ByVal location As MapData)
        If Me.IsDamaged Then
            RepairAtRIPTrack(location)
        ElseIf Me.IsHomeForRepair Then
            RepairAtHomeShop(location)
        Else
            ServiceVehicle(location)
        End If
    End Sub

    ''' <summary>
    ''' Clears damage, records the repair, notifies listeners and then resets the miles counter
    ''' through an overridable hook.
    ''' </summary>
    Public Overridable Sub RepairAtRIPTrack(location As MapData)
        IsDamaged = False
        History.Add(New VehicleHistoryEntry(location, HistoryEntryType.Repaired, "Repaired", DateTime.MinValue, Nothing, 1))
        OnActivityOccurred(New VehicleActivityEventArgs(VehicleActivity.Repaired, location))
        ResetMilesTravelledOnService()
    End Sub

    Protected Overridable Sub ResetMilesTravelledOnService()
        MilesTravelled = 0.0F
    End Sub

    ''' <summary>
    ''' Does nothing when the car has an assigned destination whose map is neither this location nor
    ''' its parent. With an unassigned destination, the repair goes ahead anywhere.
    ''' </summary>
    Public Overridable Sub RepairAtHomeShop(location As MapData)
        'Check if location is HomeShop, if not do nothing
        If Me.Destination.IsAssigned AndAlso Not location.IsSelfOrChild(Me.Destination.Map) Then Return

        ' The flag is cleared before OriginalDestination is assigned, because the Destination
        ' setter discards non-home-shop values while the flag is set. The history entry captures
        ' the shop map before the destination changes.
        IsHomeForRepair = False
        History.Add(New VehicleHistoryEntry(Destination.Map, HistoryEntryType.Repaired, "Repaired at Home Shop", DateTime.MinValue, Nothing, 1))
        Me.Destination = Me.OriginalDestination
        OnActivityOccurred(New VehicleActivityEventArgs(VehicleActivity.HomeShopped, location))
    End Sub

    ''' <summary>
    ''' The base version does nothing. Derived vehicles can override it to service the vehicle at a
    ''' repair track.
    ''' </summary>
    Public Overridable Sub ServiceVehicle(ByVal location As MapData)

    End Sub

    Public Sub BadOrderVehicle()
        'Car damage is handled immediately at arrival
        IsDamaged = True
    End Sub

    ''' <summary>
    ''' Returns True without changes if a home shop is already the destination. If no shop is found,
    ''' the flag is restored and the current destination is kept. On success, the current
    ''' destination is saved for RepairAtHomeShop to restore.
    ''' </summary>
    Public Function RouteToHomeShop(location As MapData, repairAssignment As RepairAssignment) As Boolean
        'already has home shop as current destination
        If TypeOf Me.Destination Is HomeShopForRepairDestination Then Return True

        IsHomeForRepair = True
        Dim dest = GameData.CarDestinations.GetRandomShopDestination(Me, location, repairAssignment)
        If dest.IsUnassigned Then
            IsHomeForRepair = False
            Return False
        Else
            OriginalDestination = Me.Destination
            Me.Destination = dest
            Return True
        End If
    End Function

    ''' <summary>
    ''' Matches the exact runtime type only, so an activity of a derived type does not count as T.
    ''' </summary>
    Public Function HasActivityOfType(T As Type) As Boolean
        For Each activity In _ongoingTimedActivities
            If activity.GetType Is T Then
                Return True
            End If
        Next
        Return False
    End Function

    ''' <summary>
    ''' Nothing stops the same activity being registered twice. Unregister removes only the first
    ''' matching occurrence.
    ''' </summary>
    Public Sub RegisterTimedActivity(activity As ITimedActivity)
        _ongoingTimedActivities.Add(activity)
    End Sub
    Public Sub UnregisterTimedActivity(activity As ITimedActivity)
        _ongoingTimedActivities.Remove(activity)
    End Sub
    ''' <summary>
    ''' Walks a coupled chain. Given the neighbour you came from, this returns the other neighbour,
    ''' or an end neighbour when starting with Nothing or Me. For example, in A-B-C, calling on B
    ''' with A returns C.
    ''' </summary>
    Public Function GetNextCoupledVehicle(prevVehicle As Vehicle) As Vehicle
        If prevVehicle = Me Then prevVehicle = Nothing
        If IsNothing(CarCoupledEnd1) AndAlso IsNothing(CarCoupledEnd2) Then
            If Not IsNothing(prevVehicle) Then Throw New Exception("Car is not coupled, but prevVehicle is set")
            Return Nothing
        ElseIf IsNothing(prevVehicle) Then
            If Not IsNothing(CarCoupledEnd1) Then
                Return CarCoupledEnd1
            Else
                Return CarCoupledEnd2
            End If
        Else
            If prevVehicle <> CarCoupledEnd1 AndAlso prevVehicle <> CarCoupledEnd2 Then Throw New Exception("Car is coupled, but prevVehicle does not match either")

            If prevVehicle = CarCoupledEnd2 Then
                Return CarCoupledEnd1
            Else
                Return CarCoupledEnd2
            End If
        End If

    End Function

    Public Sub ValidateAxleDirections()
        ' Does nothing when the two sections differ and are not connected. Both sections must be
        ' set.
        If TS1 <> TS2 AndAlso Not TS1.IsConnectedTo(TS2) Then
            'Something wrong here...if tracks aren't connected, what are they doing next to each other in a train?
            Exit Sub
        End If

        Dim areSectionsSameDirection As Boolean
        If TS1 = TS2 Then
            'Same track section, therefore cars are in the same direction if both axles are traveling in the track section's marked direction
            areSectionsSameDirection = True
        ElseIf TS1.AreSectionsInSameDirection(TS2) Then
            areSectionsSameDirection = True
        Else
            areSectionsSameDirection = False
        End If

        ' Axle flags should be equal when the sections run the same way and differ when they run
        ' opposite ways. A mismatch is resolved by flipping axle 2 only.
        Dim areAxleDirsEqual As Boolean = (IsAxle1DirForward = IsAxle2DirForward)
        If areSectionsSameDirection <> areAxleDirsEqual Then
            IsAxle2DirForward = Not IsAxle2DirForward
        End If
    End Sub

    ''' <summary>
    ''' A vertical vehicle gets 1000 times the Y difference in place of a division by zero, keeping
    ''' its sign. For example, Y1 of 10 and Y2 of 12 give -2000.
    ''' </summary>
    Public Function GetSlope() As Single
        If X1 = X2 Then
            Return CSng(1000.0 * (Y1 - Y2))
        Else
            Return ((Y1 - Y2) / (X1 - X2))
        End If
    End Function

    ''' <summary>
    ''' Finds the slope band the vehicle falls in. GraphicsPixelOffsetIndex2 is the band number,
    ''' while GraphicsPixelOffsetIndex and DoSwapLocoDisplay also depend on which end is further
    ''' left. For example, slope -0.4 is in band 1, giving index 12 when X1 is less than X2,
    ''' otherwise index 1 with the swap set.
    ''' </summary>
    Public Sub UpdateGraphicsData()
        DoSwapLocoDisplay = False

        If GetSlope() <= drawangles(0) And GetSlope() > drawangles(1) Then
            If X1 < X2 Then
                GraphicsPixelOffsetIndex = 11
            Else
                GraphicsPixelOffsetIndex = 0
                DoSwapLocoDisplay = True
            End If
            GraphicsPixelOffsetIndex2 = 0
        ElseIf GetSlope() <= drawangles(1) And GetSlope() > drawangles(2) Then
            If X1 < X2 Then
                GraphicsPixelOffsetIndex = 12
            Else
                GraphicsPixelOffsetIndex = 1
                DoSwapLocoDisplay = True
            End If
            GraphicsPixelOffsetIndex2 = 1
        ElseIf GetSlope() <= drawangles(2) And GetSlope() > drawangles(3) Then
            If X1 < X2 Then
                GraphicsPixelOffsetIndex = 13
            Else
                GraphicsPixelOffsetIndex = 2
                DoSwapLocoDisplay = True
            End If
            GraphicsPixelOffsetIndex2 = 2
        ElseIf GetSlope() <= drawangles(3) And GetSlope() > drawangles(4) Then
            If X1 < X2 Then
                GraphicsPixelOffsetIndex = 14
            Else
                GraphicsPixelOffsetIndex = 3
                DoSwapLocoDisplay = True
            End If
            GraphicsPixelOffsetIndex2 = 3
        ElseIf GetSlope() <= drawangles(4) And GetSlope() > drawangles(5) Then
            If X1 < X2 Then
                GraphicsPixelOffsetIndex = 15
            Else
                GraphicsPixelOffsetIndex = 4
                DoSwapLocoDisplay = True
            End If
            GraphicsPixelOffsetIndex2 = 4
        ElseIf GetSlope() <= drawangles(5) Then
            If Y1 < Y2 Then
                GraphicsPixelOffsetIndex = 5
                DoSwapLocoDisplay = True
            Else
                GraphicsPixelOffsetIndex = 16
            End If
            GraphicsPixelOffsetIndex2 = 5
        ElseIf GetSlope() >= drawangles(6) Then
            If Y1 > Y2 Then
                GraphicsPixelOffsetIndex = 16
            Else
                DoSwapLocoDisplay = True
                GraphicsPixelOffsetIndex = 5
            End If
            GraphicsPixelOffsetIndex2 = 6
        ElseIf GetSlope() >= drawangles(7) And GetSlope() < drawangles(6) Then
            If X1 < X2 Then
                GraphicsPixelOffsetIndex = 6
                DoSwapLocoDisplay = True
            Else
                GraphicsPixelOffsetIndex = 17
            End If
            GraphicsPixelOffsetIndex2 = 7
        ElseIf GetSlope() >= drawangles(8) And GetSlope() < drawangles(7) Then
            If X1 < X2 Then
                GraphicsPixelOffsetIndex = 7
                DoSwapLocoDisplay = True
            Else
                GraphicsPixelOffsetIndex = 18
            End If
            GraphicsPixelOffsetIndex2 = 8
        ElseIf GetSlope() >= drawangles(9) And GetSlope() < drawangles(8) Then
            If X1 < X2 Then
                GraphicsPixelOffsetIndex = 8
                DoSwapLocoDisplay = True
            Else
                GraphicsPixelOffsetIndex = 19
            End If
            GraphicsPixelOffsetIndex2 = 9
        ElseIf GetSlope() >= drawangles(10) And GetSlope() < drawangles(9) Then
            If X1 < X2 Then
                GraphicsPixelOffsetIndex = 9
                DoSwapLocoDisplay = True
            Else
                GraphicsPixelOffsetIndex = 20
            End If
            GraphicsPixelOffsetIndex2 = 10
        ElseIf GetSlope() >= drawangles(11) And GetSlope() < drawangles(10) Then
            If X1 < X2 Then
                GraphicsPixelOffsetIndex = 10
                DoSwapLocoDisplay = True
            Else
                GraphicsPixelOffsetIndex = 21
            End If
            GraphicsPixelOffsetIndex2 = 11
        ElseIf GetSlope() > drawangles(0) And GetSlope() < drawangles(11) Then
            If X1 < X2 Then
                GraphicsPixelOffsetIndex = 11
            Else
                GraphicsPixelOffsetIndex = 0
                DoSwapLocoDisplay = True
            End If
            GraphicsPixelOffsetIndex2 = 0
        End If
    End Sub

    ''' <summary>
    ''' An axle with no section counts as off the map, and one on a non-exit section does not. On an
    ''' exit section, the axle is off the map once it lies beyond both ends along X, or along Y for
    ''' a vertical section. For example, xpos 105 on a section spanning 0 to 100 is off the map.
    ''' </summary>
    Private Function CheckIsAxleOffMap(axleID As Integer) As Boolean
        Dim ts As TrackSection
        Dim xpos As Double
        Dim ypos As Double
        If axleID = 1 Then
            ts = TS1
            xpos = X1
            ypos = Y1
        Else
            ts = TS2
            xpos = X2
            ypos = Y2
        End If
        If ts Is Nothing Then
            Return True
        Else
            If Not ts.IsExit() Then
                Return False
            Else
                If ts.X2 <> ts.X1 Then
                    If (xpos > ts.X2 And xpos > ts.X1) Then Return True
                    If (xpos < ts.X2 And xpos < ts.X1) Then Return True
                Else
                    If (ypos > ts.Y2 And ypos > ts.Y1) Then Return True
                    If (ypos < ts.Y2 And ypos < ts.Y1) Then Return True
                End If
                Return False
            End If
        End If
    End Function

    Public ReadOnly Property IsAxle1OffMap As Boolean
        Get
            Return CheckIsAxleOffMap(1)
        End Get
    End Property

    Public ReadOnly Property IsAxle2OffMap As Boolean
        Get
            Return CheckIsAxleOffMap(2)
        End Get
    End Property

    ''' <summary>
    ''' The vehicle counts as off the map only when both axles are.
    ''' </summary>
    Public ReadOnly Property IsVehicleOffMap As Boolean
        Get
            Return IsAxle1OffMap AndAlso IsAxle2OffMap
        End Get
    End Property

    ''' <summary>
    ''' Vehicles compare by ID. Both = and &lt;&gt; return False whenever either side is Nothing, so
    ''' for Nothing operands one is not the negation of the other.
    ''' </summary>
    Public Shared Operator =(ByVal a As Vehicle, ByVal b As Vehicle) As Boolean
        If a Is Nothing OrElse b Is Nothing Then Return False
        Return (a.ID = b.ID)
    End Operator
    Public Shared Operator <>(ByVal a As Vehicle, ByVal b As Vehicle) As Boolean
        If a Is Nothing OrElse b Is Nothing Then Return False
        Return (a.ID <> b.ID)
    End Operator
    Public Shared Operator =(ByVal a As Vehicle, ByVal b As Integer) As Boolean
        If a Is Nothing Then Return False
        Return (a.ID = b)
    End Operator
    Public Shared Operator <>(ByVal a As Vehicle, ByVal b As Integer) As Boolean
        If a Is Nothing Then Return False
        Return (a.ID <> b)
    End Operator
    Public Shared Operator =(ByVal a As Integer, ByVal b As Vehicle) As Boolean
        If b Is Nothing Then Return False
        Return (a = b.ID)
    End Operator
    Public Shared Operator <>(ByVal a As Integer, ByVal b As Vehicle) As Boolean
        If b Is Nothing Then Return False
        Return (a <> b.ID)
    End Operator

End Class
