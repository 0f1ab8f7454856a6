' Holds one map's location, name and state, siding list, load and unload masks and outgoing
' connections, and links it to a parent or its child maps by ID, looking those IDs up in
' GameData.Maps. A map with no ParentID is the root of a group and keeps the shared download flag.
' Its ChildIDs list orders the group so that index 0 is the map itself and 1..n are its children;
' Child, GetChildIndex and OwnAndChildMaps all depend on this. Siding views, display strings,
' car-type checks and great-circle distance are worked out on demand from the stored fields.
Imports System.Diagnostics

<DebuggerDisplay("Map {ID} ({Name})")>
Public Class MapData

#Region "Map properties"

    ''' <summary>
    ''' Mean Earth radius in miles, so GetDistanceTo returns miles.
    ''' </summary>
    Private Const EARTH_RADIUS As Single = 3963.0

    Public Property Longitude As Single = 0
    Public Property Latitude As Single = 0
    Public Property Name As String = ""
    Public Property StateID As Integer = 0
    Public Property ModifiedDate As DateTime
    ''' <summary>
    ''' Car-type bit masks; CanLoad and CanUnload test a car type's own bit or its parent type's bit
    ''' against them.
    ''' </summary>
    Public Property LoadMask As Long = 0
    Public Property UnloadMask As Long = 0
    ''' <summary>
    ''' Holds every siding kind in one list; the three typed properties below filter it by runtime
    ''' type.
    ''' </summary>
    Public Property SidingData As New List(Of SidingData)
    Public ReadOnly Property IndustrySidingData As List(Of IndustrySidingData)
        Get
            ' Builds a new list on each read, so adding to or removing from the result leaves
            ' SidingData unchanged.
            Return (From siding In SidingData Where TypeOf siding Is IndustrySidingData).Cast(Of IndustrySidingData).ToList
        End Get
    End Property
    Public ReadOnly Property RepairShopSidingData As List(Of RepairSidingData)
        Get
            Return (From siding In SidingData Where TypeOf siding Is RepairSidingData).Cast(Of RepairSidingData).ToList
        End Get
    End Property
    Public ReadOnly Property CarStorageSidingData As List(Of StorageSidingData)
        Get
            Return (From siding In SidingData Where TypeOf siding Is StorageSidingData).Cast(Of StorageSidingData).ToList
        End Get
    End Property
    Public Property MapIndex As Integer = -1

#End Region

#Region "ID, Name, State"
    Private _ID As MapID = MapID.GetNullMapID
    Public Property ID As MapID
        Get
            Return _ID
        End Get
        Set(value As MapID)
            _ID = value
        End Set
    End Property
    Public ReadOnly Property State As String
        Get
            ' The string methods below fall back to the bare Name when this lookup gives a blank
            ' or whitespace string.
            Return GameData.StateNames(StateID)
        End Get
    End Property
    ''' <summary>
    ''' Degree fields are converted to radians for the trigonometry in GetDistanceTo.
    ''' </summary>
    Private ReadOnly Property LongitudeRadians As Single
        Get
            Return CSng(Longitude * Math.PI / 180.0)
        End Get
    End Property
    Private ReadOnly Property LatitudeRadians As Single
        Get
            Return CSng(Latitude * Math.PI / 180.0)
        End Get
    End Property
#End Region

#Region "Connections"
    ''' <summary>
    ''' Connections that start at this map only; Connections merges these with those of the
    ''' children.
    ''' </summary>
    Private _OwnConnections As New List(Of MapConnection)
    Public ReadOnly Property OwnConnections As List(Of MapConnection)
        Get
            Return _OwnConnections
        End Get
    End Property
    Public ReadOnly Property Connections As List(Of MapConnection)
        Get
            ' Gathers the connections of this map and then of each child, skipping any already
            ' listed. It then sorts by FromExit; Order By is stable, so connections that share an
            ' exit keep their self-then-child order.
            Dim AllConnections As New List(Of MapConnection)
            For Each LocalMap As MapData In OwnAndChildMaps()

                For Each Conn In LocalMap.OwnConnections
                    If Not AllConnections.Contains(Conn) Then AllConnections.Add(Conn)
                Next
            Next
            Return (From x In AllConnections Order By x.FromExit).ToList
        End Get
    End Property
    Public Sub AddConnection(ByVal fromExit As Integer, ByVal toMapID As MapID, ByVal toExit As Integer, ByVal isFerry As Boolean, ByVal includesReversal As Boolean, ByVal isVIDConn As Boolean)
        ' FromMap is set to this map, and the new connection is added to this map's own list, not
        ' to the parent's.
        Dim NewConnection As New MapConnection() With {
            .FromExit = fromExit,
            .FromMap = Me,
            .ToMapID = toMapID,
            .ToExit = toExit,
            .IsFerry = isFerry,
            .IncludesReversal = includesReversal,
            .IsVIDConn = isVIDConn
        }
        OwnConnections.Add(NewConnection)
    End Sub
    Public Sub DeleteConnection(ByVal conn As MapConnection)
        ' Removes the first matching entry from this map's own list only. A connection owned by a
        ' child stays even though Connections lists it for the parent.
        OwnConnections.Remove(conn)
    End Sub
#End Region

#Region "Parent, children, classification"

    Public ReadOnly Property IsParentOrChild As ParentChildState
        Get
            ' No ParentID means Parent; otherwise the classification decides between a virtual
            ' child and a mapped child.
            If ParentID.IsNotNull Then
                If Not IsVirtualMap Then
                    Return ParentChildState.MappedChild
                Else
                    Return ParentChildState.VirtualChild
                End If
            Else
                Return ParentChildState.Parent
            End If
        End Get
    End Property
    Public ReadOnly Property ParentOrSelf As MapData
        Get
            ' Either child state resolves through ParentMap and a parent returns itself, so this
            ' gives the group root in one step.
            If IsParentOrChild <> ParentChildState.Parent Then
                Return ParentMap
            Else
                Return Me
            End If
        End Get
    End Property
    Public ReadOnly Property ParentOrOwnID As MapID
        Get
            If IsParentOrChild <> ParentChildState.Parent Then
                Return ParentID
            Else
                Return ID
            End If
        End Get
    End Property
    Public ReadOnly Property IsVirtualMap As Boolean
        Get
            Return MapClassification = ElroBex.MapClassification.Virtual
        End Get
    End Property

    Public Property ParentID As MapID = MapID.GetNullMapID
    Public ReadOnly Property ParentMap As MapData
        Get
            ' The parent ID is converted to an integer index into GameData.Maps; a parent map gets
            ' Nothing.
            If ParentID.IsNotNull Then
                Return GameData.Maps(CInt(ParentID))
            Else
                Return Nothing
            End If
        End Get
    End Property

    ''' <summary>
    ''' Order matters: the entry at position i is child index i + 1 for Child and GetChildIndex.
    ''' </summary>
    Private _ChildIDs As New List(Of MapID)
    Public ReadOnly Property ChildIDs As List(Of MapID)
        Get
            Return _ChildIDs
        End Get
    End Property
    Public ReadOnly Property NumChildren As Integer
        Get
            Return ChildIDs.Count
        End Get
    End Property
    Public ReadOnly Property HasChildren As Boolean
        Get
            Return ChildIDs.Count > 0
        End Get
    End Property
    Public ReadOnly Property OwnAndChildIDs As List(Of MapID)
        Get
            ' Returns a fresh list on each read, with this map's ID first and then the children in
            ' ChildIDs order.
            Dim NewList As List(Of MapID) = New List(Of MapID) From {
                ID
            }
            NewList.AddRange(ChildIDs)
            Return NewList
        End Get
    End Property
    Public Sub AddChildID(ByVal id As MapID)
        ' Updates only this list; the child's ParentID is not touched here.
        _ChildIDs.Add(id)
    End Sub
    Public Sub RemoveChildID(ByVal id As MapID)
        _ChildIDs.Remove(id)
    End Sub

    ''' <summary>
    ''' Index 0 is this map and index n is ChildIDs(n - 1), the reverse of GetChildIndex. With
    ''' ChildIDs [A, B], Child(2) returns map B. An index above NumChildren throws from the list
    ''' indexer.
    ''' </summary>
    Public Function Child(ByVal childIndex As Integer) As MapData
        If childIndex = 0 Then
            Return Me
        Else
            Return GameData.Maps(CInt(ChildIDs(childIndex - 1)))
        End If
    End Function

    Public Function ChildMaps() As List(Of MapData)
        Dim NewList As New List(Of MapData)
        For Each childID In ChildIDs
            NewList.Add(GameData.Maps(CInt(childID)))
        Next
        Return NewList
    End Function
    Public Function OwnAndChildMaps() As List(Of MapData)
        Dim NewList As List(Of MapData) = ChildMaps()
        ' Puts this map at position 0 so that list positions match child indexes.
        NewList.Insert(0, Me)
        Return NewList
    End Function

    Public Function IsSelfOrChild(ByVal mapID As MapID) As Boolean
        If mapID = ID Then
            Return True
        ElseIf ChildIDs.Contains(mapID) Then
            Return True
        End If
        Return False
    End Function
    Public Function IsSelfOrChild(ByVal other As MapData) As Boolean
        Return IsSelfOrChild(other.ID)
    End Function

    ''' <summary>
    ''' Returns 0 for this map, the list position plus 1 for a child, and -1 for an ID outside the
    ''' group. With ChildIDs [A, B], B gives 2.
    ''' </summary>
    Public Function GetChildIndex(ByVal mapID As MapID) As Integer
        If mapID = ID Then
            Return 0
        ElseIf ChildIDs.Contains(mapID) Then
            Return ChildIDs.IndexOf(mapID) + 1
        Else
            Return -1
        End If
    End Function
    Public Function GetChildIndex(ByVal other As MapData) As Integer
        Return GetChildIndex(other.ID)
    End Function

    Private _IsDownloaded As Boolean = False
    Public Property IsDownloaded As Boolean
        Get
            ' A group shares one download flag kept on its parent. Children read it through
            ' ParentMap and throw if it is assigned.
            If IsParentOrChild = ParentChildState.Parent Then
                Return _IsDownloaded
            Else
                Return ParentMap.IsDownloaded
            End If
        End Get
        Set(value As Boolean)
            If IsParentOrChild = ParentChildState.Parent Then
                _IsDownloaded = value
            Else
                Throw New Exception("Cannot set IsDownloaded on a child ID")
            End If
        End Set
    End Property

    Public Property LastUpdatedDayID As Integer = 0
    Public Property MapClassification As MapClassification = ElroBex.MapClassification.MajorYard
    Public Property IsUnused As Boolean = False
    Public Property Railroad As Railroad = Nothing
    Public Property AllRailroads As List(Of Railroad) = New List(Of Railroad)
    Public Property PrimaryIMRRID As IMRailroads = IMRailroads.None
    Public Property IMLoadData As Integer = 0
    Public Property IMMatchData As Integer = 0
    Public Property DisableRepairGeneration As Boolean = False

#End Region

#Region "String conversions"

    ''' <summary>
    ''' Joins Name and State with ", ", or returns Name alone when State is blank. For example, Name
    ''' "Alpha" and State "OH" give "Alpha, OH".
    ''' </summary>
    Public Function GetNameState() As String
        If String.IsNullOrWhiteSpace(State) Then
            Return Name
        Else
            Return Name & ", " & State
        End If
    End Function
    Public Function GetIDNameState() As String

        ' The ID text is left out while the ID is still the unassigned one.
        If ID.IsUnassignedMapID Then
            Return GetNameState()
        Else
            Return CStr(ID) & " " & GetNameState()
        End If
    End Function
    Public Function GetIDNameStateCSV() As String
        ' Always writes all three fields, even when the ID is unassigned or the state is blank.
        Return CStr(ID) & "," & Name & "," & State
    End Function
    Public Function GetStateColonName() As String
        If String.IsNullOrWhiteSpace(State) Then
            Return Name
        Else
            Return State & ":" & Name
        End If
    End Function
    ''' <summary>
    ''' Gives State:Name followed by ", " and the ID text, or only State:Name for an unassigned ID;
    ''' ToString uses this form.
    ''' </summary>
    Public Function GetStateColonNameID() As String
        If ID.IsUnassignedMapID Then
            Return GetStateColonName()
        Else
            Return GetStateColonName() & ", " & CStr(ID)
        End If
    End Function

    Public Overrides Function ToString() As String
        Return GetStateColonNameID()
    End Function

#End Region

#Region "Car load / unload capability, distance between maps"

    Public Function CanLoad(ByVal ct As CarType) As Boolean
        ' A car type matches if its own bit or its parent type's bit is set in the mask. For
        ' example, LoadMask 6 with BitMask 8 and ParentBitMask 4 gives 4 And 6 = 4, so the result
        ' is True.
        Return (ct.BitMask And LoadMask) <> 0 OrElse (ct.ParentBitMask And LoadMask) <> 0
    End Function
    Public Function CanUnload(ByVal ct As CarType) As Boolean
        Return (ct.BitMask And UnloadMask) <> 0 OrElse (ct.ParentBitMask And UnloadMask) <> 0
    End Function
    Public Function CanLoadOrUnload(ByVal ct As CarType) As Boolean
        Return CanLoad(ct) OrElse CanUnload(ct)
    End Function
    Public Function CanLoad(ByVal veh As Vehicle) As Boolean
        Return CanLoad(veh.CarType)
    End Function
    Public Function CanUnload(ByVal veh As Vehicle) As Boolean
        Return CanUnload(veh.CarType)
    End Function

    Public Function GetDistanceTo(ByVal other As MapData) As Double
        ' Uses the spherical law of cosines: the cosine of the central angle is sin·sin +
        ' cos·cos·cos(Δlon). Clamping keeps rounding from pushing the value past 1, where Acos
        ' would return NaN. Identical coordinates give 1, and Acos(1) gives a distance of 0.
        Dim sinalph = Math.Sin(LatitudeRadians) * Math.Sin(other.LatitudeRadians)
        Dim cosalph = Math.Cos(LatitudeRadians) * Math.Cos(other.LatitudeRadians) * Math.Cos(LongitudeRadians - other.LongitudeRadians)
        Dim calph = Utility.Clamp(sinalph + cosalph, 0.0, 1.0)
        Return EARTH_RADIUS * Math.Acos(calph)
    End Function

#End Region

#Region "Equality checks"

    ''' <summary>
    ''' Compares by ID only, so two separate objects with the same ID are equal. If either side is
    ''' Nothing, = returns False and &lt;&gt; returns True, even when both sides are Nothing.
    ''' </summary>
    Public Shared Operator =(ByVal a As MapData, ByVal b As MapData) As Boolean
        If a Is Nothing OrElse b Is Nothing Then Return False
        Return a.ID = b.ID
    End Operator
    Public Shared Operator <>(ByVal a As MapData, ByVal b As MapData) As Boolean
        If a Is Nothing OrElse b Is Nothing Then Return True
        Return a.ID <> b.ID
    End Operator

#End Region

End Class
