''' <summary>
''' Holds the program's shared game state in static fields: maps, car and loco types, railroads,
''' waybills, state tables, managers, the logger and the HTTP client. Nothing here loads data; the
''' fields start empty or Nothing, and the map properties read whatever Maps holds at the time they
''' are used.
''' </summary>
Public NotInheritable Class GameData

    ''' <summary>
    ''' Key of the unassigned map in Maps; UnassignedMap throws KeyNotFoundException until a map
    ''' with this ID has been added.
    ''' </summary>
    Public Const UNASSIGNED_MAP_ID As Integer = 1000

    ' Map index (cached for quick lookup by MapData.MapIndex) stores MapID, which stores MapData.
    Public Shared Maps As Dictionary(Of Integer, MapData) = New Dictionary(Of Integer, MapData)
    Public Shared MapIndexToID As Dictionary(Of Integer, MapID) = New Dictionary(Of Integer, MapID)

    Public Shared CarTypes As New CarTypeManager

    Public Shared LocoTypes As New Dictionary(Of Integer, LocoType)
    Public Shared RailroadsSorted As List(Of Railroad)
    Public Shared Railroads As New Dictionary(Of Integer, Railroad)
    Public Shared MapOwningRailroadsSorted As List(Of Railroad)
    Public Shared GameParameters As New GameParameters
    Public Shared Waybills As WaybillStorage = New WaybillStorage
    Public Shared CarOwnerLookup As New CarOwnerLookup
    Public Shared StateNames() As String
    Public Shared StateColorIntegers() As Integer
    Public Shared StateRegionIDs() As Integer
    Public Shared NumStates As Integer
    Public Shared CarLoads As CarLoadsManager
    Public Shared Options As OptionsManager
    Public Shared RepairAssignmentCollection As RepairAssignmentCollection
    Public Shared CarRoutingGroups As CarRoutingGroupManager
    Public Shared CarDestinations As CarDestinationManager
    Public Shared AutorackDestinations As IMAutorackCarDestinationManager
    Public Shared IntermodalDestinations As IMAutorackCarDestinationManager

    ''' <summary>
    ''' Starts with a Nothing directory; InitLogger replaces the instance, so code that kept the old
    ''' reference goes on logging through it.
    ''' </summary>
    Public Shared Logger As New FYMLogger(Nothing, "FYMLog")
    Public Shared Sub InitLogger(ByVal dirpath As String)
        Logger = New FYMLogger(dirpath, "FYMLog")
    End Sub

    Public Shared HttpClient As New FYMHttpClient

    Public Shared ReadOnly Property UnassignedMap As MapData
        Get
            Return Maps(UNASSIGNED_MAP_ID)
        End Get
    End Property

    Public Shared ReadOnly Property AllMaps As IEnumerable(Of MapData)
        Get
            ' ToList returns a snapshot, so callers may change Maps while walking it; AssignedMaps
            ' below is lazy and reads the live dictionary.
            Return Maps.Values.ToList
        End Get
    End Property

    Public Shared ReadOnly Property AssignedMaps As IEnumerable(Of MapData)
        Get
            Return Maps.Values.Where(Function(map) Not map.ID.IsUnassignedMapID)
        End Get
    End Property

    Public Shared ReadOnly Property ParentCarTypes As IEnumerable(Of CarType)
        Get
            ' Passenger and freight types that are not child types, ordered by numeric TypeID.
            Return CarTypes.Values.Where(Function(ct) ct.IsPassengerOrFreightCar AndAlso Not ct.IsChildCarType) _
                                  .OrderBy(Function(ct) CInt(ct.TypeID))
        End Get
    End Property

End Class
