Option Explicit On

''' <summary>
''' Destinations where cars are loaded or unloaded. Unlike the base class, they show their real
''' siding number.
''' </summary>
Public MustInherit Class LoadOrUnloadDestination
    Inherits CarDestination

    Public MustOverride Function CanLoad(ByVal veh As Vehicle) As Boolean
    Public MustOverride Function CanUnload(ByVal veh As Vehicle) As Boolean
    Public MustOverride Function CanLoadOrUnload(ByVal veh As Vehicle) As Boolean

    Public Overrides ReadOnly Property SidingNumberToDisplay As Object
        Get
            Return SidingNumber
        End Get
    End Property
End Class

''' <summary>
''' Targets a whole map. Load and unload rules come from the map's own masks, and there is one
''' weight for every car type.
''' </summary>
Public Class WholeMapCarDestination
    Inherits LoadOrUnloadDestination

    Public Overrides Function CanAccept(ByVal veh As Vehicle) As Boolean
        Return CanAccept(veh, veh.IsLoaded, False)
    End Function

    Public Overrides Function CanAccept(ByVal veh As Vehicle, ByVal isLoaded As Boolean, Optional ByVal ignoreOrigin As Boolean = False) As Boolean
        ' Routing groups are checked first, for every vehicle, before the car-only checks.
        If Not AnyCarRoutingGroupMatches(veh) Then Return False
        If TypeOf (veh) IsNot Car Then Return True      ' Only check car loads if we're carrying a car

        ' The origin stays the unassigned map when ignoreOrigin is set or the vehicle has no last
        ' load location, so the rule below cannot reject it.
        Dim origin As MapData = GameData.UnassignedMap
        If (Not ignoreOrigin) AndAlso (veh.LastLoadLocation IsNot Nothing) Then origin = veh.LastLoadLocation.Map
        ' Whole map destination

        If isLoaded AndAlso Map.IsSelfOrChild(origin) Then Return False
        ' If origin is not unassigned and it matches the destination, then we cannot set a destination
        ' to the destination map, since that is where the load came from.

        If isLoaded Then Return CanUnload(veh)
        Return CanLoad(veh)
    End Function

    Public Overrides Function ConvertToSpecificDestination(ByVal sidingNumber As Integer) As CarDestination
        ' The unassigned destination is never narrowed to a siding.
        If IsUnassigned Then Return Me
        Dim dest = GameData.CarDestinations.TryGetDestination(Me, sidingNumber)
        ' Falls back to the whole-map destination when no siding destination is found.
        If dest.IsUnassigned Then dest = Me
        Return dest
    End Function

    Public Overrides Function CanLoad(ByVal veh As Vehicle) As Boolean
        Return ((AnyCarRoutingGroupMatches(veh)) AndAlso (DoMasksMatch(veh, Map.LoadMask)))
    End Function

    Public Overrides Function CanUnload(ByVal veh As Vehicle) As Boolean
        Return ((AnyCarRoutingGroupMatches(veh)) AndAlso (DoMasksMatch(veh, Map.UnloadMask)))
    End Function

    Public Overrides Function CanLoadOrUnload(ByVal veh As Vehicle) As Boolean
        Return ((AnyCarRoutingGroupMatches(veh)) AndAlso ((DoMasksMatch(veh, Map.LoadMask)) OrElse (DoMasksMatch(veh, Map.UnloadMask))))
    End Function

    ''' <summary>
    ''' One weight shared by all car types and both directions. The ct and load arguments are
    ''' ignored.
    ''' </summary>
    Private Property _weight As Double = 1
    Public Overrides Function GetWeight(ByVal ct As CarType, ByVal load As Boolean) As Double
        Return _weight
    End Function

    Public Overrides Sub SetWeight(ByVal weight As Double, ByVal ct As CarType, ByVal load As Boolean)
        _weight = weight
    End Sub

    Public Overrides ReadOnly Property NameWithoutID As String
        Get
            Return Map.GetStateColonName()
        End Get
    End Property

    Public Overrides ReadOnly Property NameWithID As String
        Get
            Return Map.GetStateColonNameID()
        End Get
    End Property

    Public Overrides ReadOnly Property SimpleName As String
        Get
            Return Map.GetNameState()
        End Get
    End Property
End Class

''' <summary>
''' Targets one siding, with its own load and unload masks. Its weight is split among the car types
''' it serves.
''' </summary>
Public Class SpecificSidingDestination
    Inherits LoadOrUnloadDestination

    Private _LoadMask As Long
    Private _UnloadMask As Long
    ''' <summary>
    ''' Stays 1 until a mask is set.
    ''' </summary>
    Private _numCarTypes As Integer = 1 ' The number of car types that can either load or unload at this destination
    Public Property LoadMask As Long
        Get
            Return _LoadMask
        End Get
        Set(ByVal val As Long)
            _LoadMask = val
            CalcNumCarTypes()
        End Set
    End Property

    Public Property UnloadMask As Long
        Get
            Return _UnloadMask
        End Get
        Set(ByVal val As Long)
            _UnloadMask = val
            CalcNumCarTypes()
        End Set
    End Property

    ''' <summary>
    ''' Counts parent types whose bit is in either mask, at the moment a mask is set. Parent types
    ''' added to GameData later are not counted until a mask is set again.
    ''' </summary>
    Private Sub CalcNumCarTypes()
        _numCarTypes = 0
        For Each ct As CarType In GameData.ParentCarTypes
            If (((LoadMask And ct.BitMask) <> 0) OrElse ((UnloadMask And ct.BitMask) <> 0)) Then _numCarTypes += 1
        Next

        ' Clamped to 1 so GetWeight never divides by zero when neither mask matches any type.
        If _numCarTypes = 0 Then _numCarTypes = 1
    End Sub

    Public Overrides Function CanAccept(ByVal veh As Vehicle) As Boolean
        Return CanAccept(veh, veh.IsLoaded, False)
    End Function

    Public Overrides Function CanAccept(ByVal veh As Vehicle, ByVal isLoaded As Boolean, Optional ByVal ignoreOrigin As Boolean = False) As Boolean
        ' The origin rule runs first. After it, non-car vehicles are accepted without the
        ' routing-group check, which happens only inside CanLoad and CanUnload.
        If TypeOf (veh) Is Car Then
            Dim origin As MapData = GameData.UnassignedMap
            If (Not ignoreOrigin) AndAlso (veh.LastLoadLocation IsNot Nothing) Then origin = veh.LastLoadLocation.Map
            ' Specific siding destination
            If isLoaded AndAlso Map.IsSelfOrChild(origin) Then Return False
        End If
        ' If origin is not unassigned and it matches the destination, then we cannot set a destination
        ' to the destination map, since that is where the load came from.

        If TypeOf (veh) IsNot Car Then Return True      ' Only check car loads if we're carrying a car

        If isLoaded Then Return CanUnload(veh)
        Return CanLoad(veh)
    End Function

    Public Overrides Function ConvertToSpecificDestination(ByVal sidingNumber As Integer) As CarDestination
        ' There is no fallback to Me, unlike WholeMapCarDestination.
        Return GameData.CarDestinations.TryGetDestination(Me, sidingNumber)
    End Function

    Private Property Weight As Double = 1   ' Used to weigh the destination relative to other destinations
    Public Overrides Function GetWeight(ByVal ct As CarType, ByVal load As Boolean) As Double
        Dim w As Double = Weight
        ' Adjust for the fact that it's shared by multiple car types
        If (ct.IsIMCar = False) Then w /= _numCarTypes
        Return w
    End Function

    Public Overrides Sub SetWeight(ByVal weight As Double, ByVal ct As CarType, ByVal load As Boolean)
        Me.Weight = weight
    End Sub

    Public Overrides Function CanLoad(ByVal veh As Vehicle) As Boolean
        Return ((AnyCarRoutingGroupMatches(veh)) AndAlso (DoMasksMatch(veh, LoadMask)))
    End Function

    Public Overrides Function CanUnload(ByVal veh As Vehicle) As Boolean
        Return ((AnyCarRoutingGroupMatches(veh)) AndAlso (DoMasksMatch(veh, UnloadMask)))
    End Function

    Public Overrides Function CanLoadOrUnload(ByVal veh As Vehicle) As Boolean
        Return ((AnyCarRoutingGroupMatches(veh)) AndAlso ((DoMasksMatch(veh, LoadMask)) OrElse (DoMasksMatch(veh, UnloadMask))))
    End Function

    Public Overrides ReadOnly Property NameWithoutID As String
        Get
            Return Map.GetStateColonName()
        End Get
    End Property

    Public Overrides ReadOnly Property NameWithID As String
        Get
            Dim s As String = Map.GetStateColonNameID()
            ' Siding 0 is left out of the name.
            If SidingNumber > 0 Then s &= " [Siding " & SidingNumber & "]"
            Return s
        End Get
    End Property

    Public Overrides ReadOnly Property SimpleName As String
        Get
            Return Map.GetNameState()
        End Get
    End Property
End Class

''' <summary>
''' Keeps a separate weight per car type and per direction, replacing the shared weight and the
''' per-type split.
''' </summary>
Public Class MultiWeightSpecificSidingDestination
    Inherits SpecificSidingDestination

    Private Property LoadWeights As New Dictionary(Of CarType, Double)
    Private Property UnloadWeights As New Dictionary(Of CarType, Double)

    Public Overrides Function GetWeight(ByVal ct As CarType, ByVal load As Boolean) As Double
        ' A car type with no weight set for the requested direction gets 0. Keys are CarType
        ' objects, so child and parent types are separate entries.
        Dim w As Double = 0
        If load AndAlso LoadWeights.ContainsKey(ct) Then
            w = LoadWeights(ct)
        ElseIf load = False AndAlso UnloadWeights.ContainsKey(ct) Then
            w = UnloadWeights(ct)
        End If

        Return w
    End Function

    Public Overrides Sub SetWeight(ByVal weight As Double, ByVal ct As CarType, ByVal load As Boolean)
        If load Then
            LoadWeights(ct) = weight
        Else
            UnloadWeights(ct) = weight
        End If
    End Sub
End Class

''' <summary>
''' Holds loaded or empty cars according to two masks. There is no routing-group or origin check,
''' and ignoreOrigin has no effect.
''' </summary>
Public Class StorageDestination
    Inherits CarDestination

    Private _Name As String = Nothing
    Private Const STORAGE_MESSAGE As String = "Storage: {0}"
    Public Property LoadedMask As Long
    Public Property EmptyMask As Long

    Public Overrides ReadOnly Property NameWithoutID As String
        Get
            Return String.Format(STORAGE_MESSAGE, Map.GetStateColonName() & " " & GetName())
        End Get
    End Property

    Public Overrides ReadOnly Property NameWithID As String
        Get
            Return String.Format(STORAGE_MESSAGE, Map.GetStateColonNameID() & " " & GetName())
        End Get
    End Property

    Public Overrides ReadOnly Property SimpleName As String
        Get
            Return String.Format(STORAGE_MESSAGE, Map.GetNameState())
        End Get
    End Property

    Private Property Weight As Double = 1   ' Used to weigh the destination relative to other destinations
    Public Overrides Sub SetWeight(ByVal weight As Double, ByVal ct As CarType, ByVal load As Boolean)
        Me.Weight = weight
    End Sub

    Public Overrides Function GetWeight(ByVal ct As CarType, ByVal load As Boolean) As Double
        Return Weight
    End Function

    Public Overrides Function CanAccept(ByVal veh As Vehicle) As Boolean
        Return CanAccept(veh, veh.IsLoaded, False)
    End Function

    Public Overrides Function CanAccept(ByVal veh As Vehicle, ByVal isLoaded As Boolean, Optional ByVal ignoreOrigin As Boolean = False) As Boolean
        If isLoaded Then
            Return DoMasksMatch(veh, LoadedMask)
        Else
            Return DoMasksMatch(veh, EmptyMask)
        End If
    End Function

    Public Overrides Function ConvertToSpecificDestination(ByVal sidingNumber As Integer) As CarDestination
        ' Storage doesn't need to be changed 
        Return Me
    End Function

    Private Function GetName() As String
        ' The name is cached on first use, so a later change to IndustryName is not shown.
        If _Name Is Nothing Then
            If String.IsNullOrEmpty(IndustryName) Then
                _Name = ""
            Else
                _Name = IndustryName
            End If
        End If

        Return _Name
    End Function
End Class

Public Class HomeShopForRepairDestination
    Inherits CarDestination

    Private _Name As String = Nothing
    Private Const HOME_SHOP_MESSAGE As String = "Repair: {0}"
    Public Property OwnerReportingMark As ReportingMark

    Public Overrides Function CanAccept(ByVal veh As Vehicle) As Boolean
        Dim ownerOfCar As CarOwner = GameData.CarOwnerLookup.GetCarOwner(veh.ReportingMark)
        Dim ownerOfShop As CarOwner = GameData.CarOwnerLookup.GetCarOwner(OwnerReportingMark)

        ' A class I company cannot set cars to a shop not owned by the same company
        Dim ownerOfCarIsClassI As Boolean = (ownerOfCar IsNot Nothing) AndAlso (ownerOfCar.PrimaryRR.IsClassOne)
        Dim ownerOfShopIsClassI As Boolean = (ownerOfShop IsNot Nothing) AndAlso (ownerOfShop.PrimaryRR.IsClassOne)

        If ownerOfCarIsClassI AndAlso (Not ownerOfShopIsClassI) Then Return False
        If ownerOfCarIsClassI AndAlso ownerOfShopIsClassI Then
            ' Railroads are compared by reference, so the same PrimaryRR object is required.
            If ownerOfCar.PrimaryRR IsNot ownerOfShop.PrimaryRR Then Return False
        End If

        Return AnyCarRoutingGroupMatches(veh)
    End Function

    Public Overrides Function CanAccept(ByVal veh As Vehicle, ByVal isLoaded As Boolean, Optional ByVal ignoreOrigin As Boolean = False) As Boolean
        Return CanAccept(veh)
    End Function

    Public Overrides Function ConvertToSpecificDestination(ByVal sidingNumber As Integer) As CarDestination
        Return Me
    End Function

    Private Property Weight As Double = 1   ' Used to weigh the destination relative to other destinations
    Public Overrides Function GetWeight(ByVal ct As CarType, ByVal load As Boolean) As Double
        Return Weight
    End Function

    Public Overrides Sub SetWeight(ByVal weight As Double, ByVal ct As CarType, ByVal load As Boolean)
        Me.Weight = weight
    End Sub

    Private Function GetName() As String
        If _Name Is Nothing Then
            If String.IsNullOrEmpty(IndustryName) Then
                _Name = ""
            Else
                _Name = IndustryName
            End If
        End If

        Return _Name
    End Function

    Public Overrides ReadOnly Property NameWithoutID As String
        Get
            Return String.Format(HOME_SHOP_MESSAGE, Map.GetStateColonName() & " " & GetName())
        End Get
    End Property

    Public Overrides ReadOnly Property NameWithID As String
        Get
            Return String.Format(HOME_SHOP_MESSAGE, Map.GetStateColonNameID() & " " & GetName())
        End Get
    End Property

    Public Overrides ReadOnly Property SimpleName As String
        Get
            Return String.Format(HOME_SHOP_MESSAGE, Map.GetNameState())
        End Get
    End Property
End Class

''' <summary>
''' Placeholder destination with weight 0 that accepts any vehicle. It is never unassigned and
''' cannot be chosen by the user.
''' </summary>
Public Class BufferCarDestination
    Inherits CarDestination

    Public Overrides ReadOnly Property NameWithoutID As String
        Get
            Return "Buffer Car"
        End Get
    End Property

    Public Overrides ReadOnly Property NameWithID As String
        Get
            Return "Buffer Car"
        End Get
    End Property

    Public Overrides ReadOnly Property SimpleName As String
        Get
            Return "Buffer Car"
        End Get
    End Property

    Public Overrides Sub SetWeight(ByVal weight As Double, ByVal ct As CarType, ByVal load As Boolean)
        ' Do nothing 
    End Sub

    Public Overrides Function GetWeight(ByVal ct As CarType, ByVal load As Boolean) As Double
        Return 0
    End Function

    Public Overrides Function CanAccept(ByVal veh As Vehicle) As Boolean
        Return True
    End Function

    Public Overrides Function CanAccept(ByVal veh As Vehicle, ByVal isLoaded As Boolean, Optional ByVal ignoreOrigin As Boolean = False) As Boolean
        Return True
    End Function

    Public Overrides Function ConvertToSpecificDestination(ByVal sidingNumber As Integer) As CarDestination
        Return Me
    End Function

    Public Overrides ReadOnly Property IsUnassigned As Boolean
        Get
            ' Always False, so the map is never read and the destination always counts as
            ' assigned.
            Return False
        End Get
    End Property

    Public Overrides ReadOnly Property Reassignable As Boolean
        Get
            Return False
        End Get
    End Property
End Class

''' <summary>
''' Same rules as BufferCarDestination: weight 0, accepts any vehicle, always assigned, not
''' reassignable.
''' </summary>
Public Class SpacerCarDestination
    Inherits CarDestination

    Public Overrides ReadOnly Property NameWithoutID As String
        Get
            Return "Spacer Car"
        End Get
    End Property

    Public Overrides ReadOnly Property NameWithID As String
        Get
            Return "Spacer Car"
        End Get
    End Property

    Public Overrides ReadOnly Property SimpleName As String
        Get
            Return "Spacer Car"
        End Get
    End Property

    Public Overrides Sub SetWeight(ByVal weight As Double, ByVal ct As CarType, ByVal load As Boolean)
        ' Do nothing 
    End Sub

    Public Overrides Function GetWeight(ByVal ct As CarType, ByVal load As Boolean) As Double
        Return 0
    End Function

    Public Overrides Function CanAccept(ByVal veh As Vehicle) As Boolean
        Return True
    End Function

    Public Overrides Function CanAccept(ByVal veh As Vehicle, ByVal isLoaded As Boolean, Optional ByVal ignoreOrigin As Boolean = False) As Boolean
        Return True
    End Function

    Public Overrides Function ConvertToSpecificDestination(ByVal sidingNumber As Integer) As CarDestination
        Return Me
    End Function

    Public Overrides ReadOnly Property IsUnassigned As Boolean
        Get
            Return False
        End Get
    End Property

    Public Overrides ReadOnly Property Reassignable As Boolean
        Get
            Return False
        End Get
    End Property
End Class
