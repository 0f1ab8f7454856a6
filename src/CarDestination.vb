Option Explicit On
Imports System.Linq

<DebuggerDisplay("{MapID}-{SidingNumber}")>
Public Structure DestinationID
    Public Property MapID As MapID
    Public Property SidingNumber As Integer

    Public Shared Function FromInt(ByVal _mapID As Integer, Optional ByVal sidingNumber As Integer = 0) As DestinationID
        Dim id As New DestinationID
        With id
            .MapID = MapID.FromInt(_mapID)
            .SidingNumber = sidingNumber
        End With
        Return id
    End Function

    Public Shared Function GetUnassignedDestinationID() As DestinationID
        Dim id As DestinationID
        With id
            .MapID = MapID.GetUnassignedMapID()
            .SidingNumber = 0
        End With
        Return id
    End Function

    Public Overrides Function GetHashCode() As Integer
        ' Equal IDs always hash alike. Different IDs may collide, since XOR of the two parts is
        ' symmetric.
        Return MapID.GetHashCode() Xor SidingNumber.GetHashCode()
    End Function
End Structure

''' <summary>
''' Base type for every routing destination. Equality goes by Map and SidingNumber, never by UID or
''' subclass.
''' </summary>
Public MustInherit Class CarDestination
    ''' <summary>
    ''' A new Guid per instance, so two destinations that compare equal still have different UIDs.
    ''' </summary>
    Public Property UID As Object = Guid.NewGuid()
    Public Property Map As MapData
    Public Property SidingNumber As Integer
    Public Overridable ReadOnly Property SidingNumberToDisplay As Object
        Get
            Return 0
        End Get
    End Property
    Public Property IndustryName As String = Nothing

    Public ReadOnly Property ID As DestinationID
        Get
            ' Built fresh on every call from Map.ID, so Map must be set before this is read.
            Return New DestinationID With {.MapID = Map.ID, .SidingNumber = SidingNumber}
        End Get
    End Property

    ' By default, the destination is ASSIGNED
    ' Override if you want to mark the DEST AS UNASSIGNED
    Public Overridable ReadOnly Property IsUnassigned As Boolean
        Get
            ' A destination counts as unassigned when its map is the unassigned map. Buffer and
            ' spacer cars override this.
            Return Map.ID = MapID.GetUnassignedMapID
        End Get
    End Property

    Public ReadOnly Property IsAssigned As Boolean
        Get
            Return Not IsUnassigned
        End Get
    End Property

    ' Controls whether or not the end user can set an idle car to go to this destination
    ' For example, 'Buffer Car' and 'Spacer Car' are NOT reassignable.
    Public Overridable ReadOnly Property Reassignable As Boolean
        Get
            Return True
        End Get
    End Property

    Public Property CarRoutingGroups As New List(Of CarRoutingGroup)

    ''' <summary>
    ''' A set, so adding the same alternative again keeps one entry.
    ''' </summary>
    Private Property _AlternativeDestinations As New HashSet(Of CarDestination)
    ' ********  Added in version 4.3  ******
    ' After expanding a destination, an EmpireMap might want to create some number of 
    ' "alternative destinations", each one of which is copy of the original destination 
    ' that has been expanded, except that the indusry name is different.
    ' After creating these alternative destinations, the EmpireMap should call this function
    ' to let the original destination know about its alternatives.
    Public Sub AddAlternativeDestination(ByVal dest As CarDestination)
        _AlternativeDestinations.Add(dest)
    End Sub

    Public ReadOnly Property AlternativeDestinations As IEnumerable(Of CarDestination)
        Get
            Return _AlternativeDestinations
        End Get
    End Property

    Public Function IsAlternativeDestination(ByVal dest As CarDestination)
        Return _AlternativeDestinations.Contains(dest)
    End Function

    ' OVERRIDDABLE FUNCTIONS
    Public MustOverride Function GetWeight(ByVal ct As CarType, ByVal load As Boolean) As Double
    Public MustOverride Sub SetWeight(ByVal weight As Double, ByVal ct As CarType, ByVal load As Boolean)
    Public MustOverride Function CanAccept(ByVal veh As Vehicle) As Boolean
    Public MustOverride Function CanAccept(ByVal veh As Vehicle, ByVal isLoaded As Boolean, Optional ByVal ignoreOrigin As Boolean = False) As Boolean
    Public MustOverride Function ConvertToSpecificDestination(ByVal sidingNumber As Integer) As CarDestination

    Public MustOverride ReadOnly Property NameWithoutID As String
    Public MustOverride ReadOnly Property NameWithID As String
    Public MustOverride ReadOnly Property SimpleName As String
    Public Overrides Function ToString() As String
        Return String.Format("{0} <{1}>", NameWithID, Me.GetType().Name)
    End Function

    Protected Function AnyCarRoutingGroupMatches(ByVal veh As Vehicle) As Boolean
        ' A destination with no routing groups accepts every vehicle.
        If CarRoutingGroups.Count = 0 Then Return True
        Return CarRoutingGroups.Any(Function(crg) crg.Matches(veh))
    End Function

    Protected Function DoMasksMatch(ByVal veh As Vehicle, ByVal mask As Long) As Boolean
        ' Matches on the car's own type bit or its parent's bit. A child type is therefore
        ' accepted wherever its parent type is.
        Return ((veh.CarType.BitMask And mask) <> 0) OrElse ((veh.CarType.ParentBitMask And mask) <> 0)
    End Function

    Public Overrides Function Equals(ByVal obj As Object) As Boolean
        If TypeOf (obj) Is CarDestination Then
            Return Me = obj
        ElseIf TypeOf (obj) Is MapData Then
            Return Me = obj
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Destinations that are equal share Map.ID and SidingNumber, so they hash alike.
    ''' </summary>
    Public Overrides Function GetHashCode() As Integer
        Return ID.GetHashCode()
    End Function

    Public Shared Operator =(ByVal a As CarDestination, ByVal b As CarDestination)
        ' Either side Nothing gives False, even when both are Nothing.
        If a Is Nothing OrElse b Is Nothing Then Return False
        ' Both the map and the siding number must agree. For example, a StorageDestination and a
        ' SpecificSidingDestination on the same map and siding compare equal.
        Return (a.Map = b.Map) AndAlso (a.SidingNumber = b.SidingNumber)
    End Operator

    Public Shared Operator =(ByVal a As CarDestination, ByVal b As MapData)
        If a Is Nothing OrElse b Is Nothing Then Return False
        ' Only the map is compared, so every siding on that map equals the MapData.
        Return (a.Map = b)
    End Operator

    Public Shared Operator =(ByVal a As MapData, ByVal b As CarDestination)
        If a Is Nothing OrElse b Is Nothing Then Return False
        Return (a = b.Map)
    End Operator

    Public Shared Operator <>(ByVal a As CarDestination, ByVal b As CarDestination)
        ' With Nothing on either side, both = and <> return False.
        If a Is Nothing OrElse b Is Nothing Then Return False
        Return ((a.Map.ID <> b.Map.ID) OrElse (a.SidingNumber <> b.SidingNumber))
    End Operator

    Public Shared Operator <>(ByVal a As CarDestination, ByVal b As MapData)
        If a Is Nothing OrElse b Is Nothing Then Return False
        Return (a.Map <> b)
    End Operator

    Public Shared Operator <>(ByVal a As MapData, ByVal b As CarDestination)
        If a Is Nothing OrElse b Is Nothing Then Return False
        Return (a <> b.Map)
    End Operator
End Class
