' Describes railcar types with their weight, load, air-resistance and routing settings, plus a
' structure ID type and an Integer-keyed dictionary that holds the types. A CarType refers to its
' parent by ParentTypeID and resolves it through GameData.CarTypes. A child type with no waybill
' size weights of its own uses its parent's. CarTypeID wraps a non-negative integer and widens to
' Integer and String, so it can act as a lookup key and be joined into text. CarTypeManager
' returns a placeholder type for unknown keys instead of throwing.
Imports System.Drawing

<DebuggerDisplay("{Name}")> _
Public Class CarType
  Public Property Name As String
  Public Property Length As Integer
  Public Property DefaultColorStr As String
  Public Property DefaultColor As Color
  Public Property EmptyWeight As Integer
  Public Property LoadWeight As Integer
  Public Property TypeID As CarTypeID
  Public Property ParentTypeID As CarTypeID
  ''' <summary>
  ''' Looked up on every read, with the CarTypeID widened to Integer as the key, so a later change
  ''' to GameData.CarTypes shows up here.
  ''' </summary>
  Public ReadOnly Property ParentType As CarType
    Get
      Return GameData.CarTypes.Item(ParentTypeID)
    End Get
  End Property
  Public Property TypeGroup As Integer 'Used for grouping the car types on the get-marks page
  Public Property LoadedAirResistance As Single = 0.07
  Public Property EmptyAirResistance As Single = 0.07
  Public Property LoadedDaviesAdjFactor As Single = 0.85
  Public Property EmptyDaviesAdjFactor As Single = 0.85

  Public Property AllowedArticulation As Integer() = New Integer() {}

  Private _WaybillSizeFractions As New WeightedItemCollection(Of Integer)()
  ''' <summary>
  ''' The parent's getter applies the same rule, so an empty chain of children falls through to the
  ''' first ancestor with weights. A type with IsChildCarType False keeps its own collection even
  ''' when it is empty.
  ''' </summary>
  Public Property WaybillSizeFractions As WeightedItemCollection(Of Integer)
    Get
      If _WaybillSizeFractions.Count = 0 AndAlso IsChildCarType Then
        Return ParentType.WaybillSizeFractions
      Else
        Return _WaybillSizeFractions
      End If
    End Get
    Set(value As WeightedItemCollection(Of Integer))
      _WaybillSizeFractions = value
    End Set
  End Property


  ''' <summary>
  ''' An empty collection, even after the parent fallback, gives a size of 1 without calling
  ''' SelectOne.
  ''' </summary>
  Public Function GetRandomWaybillSize() As Integer
    If WaybillSizeFractions.Count = 0 Then
      Return 1
    Else
      Return WaybillSizeFractions.SelectOne()
    End If
  End Function

  Public Property IsChildCarType As Boolean
  Public Property BitMask As Long
  Public Property ParentBitMask As Long

  Public ReadOnly Property IsPassengerCar As Boolean
    Get
      Return CarBehaviours.HasFlag(CarBehaviours.Passenger)
    End Get
  End Property

  Public ReadOnly Property IsIMCar As Boolean
    Get
      Return CarBehaviours.HasFlag(CarBehaviours.Intermodal)
    End Get
  End Property

  Public ReadOnly Property IsAutorackCar As Boolean
    Get
      Return CarBehaviours.HasFlag(CarBehaviours.Autorack)
    End Get
  End Property


  Public ReadOnly Property IsRoadrailerCar As Boolean
    Get
      Return CarBehaviours.HasFlag(CarBehaviours.Roadrailer)
    End Get
  End Property

  Public Property CarBehaviours As CarBehaviours = CarBehaviours.None


  ''' <summary>
  ''' Tests ParentTypeID, not TypeID, so a child counts as freight when its parent's ID is 4 or
  ''' more. For example, a parent ID of 3 gives False whatever the behaviour flags are.
  ''' </summary>
  Public ReadOnly Property IsFreightCarType As Boolean
    Get
      Return (ParentTypeID.Value > 3 AndAlso Not IsPassengerCar)
    End Get
  End Property

  Public ReadOnly Property IsPassengerOrFreightCar As Boolean
    Get
      Return (IsFreightCarType OrElse IsPassengerCar)
    End Get
  End Property


  ''' <summary>
  ''' Keyed on the type's own TypeID rather than its parent's. CAR_TYPE_COAL (11) gives 90,
  ''' CAR_TYPE_ORE (16) gives 75, and an ID such as 4 falls to 60.
  ''' </summary>
  Public ReadOnly Property MinLoadPercent As Integer
    Get
      Select Case TypeID.Value
        Case 8, 11, 12, 13
          Return 90
        Case 5, 6, 7, 14, 15, 16, 21, 25
          Return 75
        Case Else
          Return 60
      End Select
    End Get
  End Property


  Public Property IsCreateable As Boolean = True

  Public Property MinLoadDistance As Double = 50
  Public Property MaxLoadDistance As Double = Double.PositiveInfinity
  Public Property OriginAreaDistance As Double = Double.PositiveInfinity
  Public Property MaxEmptyDistance As Double = Double.PositiveInfinity
  Public Property ProbReturnToOrigin As Double = 0
  Public Property UseMarksForRouting As Boolean = False
  Public Property RailroadRoutingBehaviour As RoutingBehaviour = RoutingBehaviour.FreeRoam
  Public Property PrivateRoutingBehaviour As RoutingBehaviour = RoutingBehaviour.FreeRoam

  Public Property RailroadCarRouter As ICarRouter

  ''' <summary>
  ''' Alias of RailroadCarRouter with no storage of its own, just as LeasorCarRouter reads
  ''' PrivateOwnerCarRouter.
  ''' </summary>
  Public ReadOnly Property PoolCarRouter As ICarRouter
    Get
      Return RailroadCarRouter
    End Get
  End Property

  Public Property PrivateOwnerCarRouter As ICarRouter
  Public ReadOnly Property LeasorCarRouter As ICarRouter
    Get
      Return PrivateOwnerCarRouter
    End Get
  End Property


  Public Overrides Function ToString() As String
    Return Name
  End Function

  ''' <summary>
  ''' Compares TypeID only. A Nothing on either side gives False, so two Nothing values are not
  ''' equal under this operator.
  ''' </summary>
  Public Overloads Shared Operator =(ByVal a As CarType, ByVal b As CarType) As Boolean
    If a Is Nothing _
                OrElse b Is Nothing Then
      Return False
    End If
    Return (a.TypeID = b.TypeID)
  End Operator

  ''' <summary>
  ''' Any Nothing operand gives True, mirroring the = operator.
  ''' </summary>
  Public Overloads Shared Operator <>(ByVal a As CarType, ByVal b As CarType) As Boolean
    If a Is Nothing _
                OrElse b Is Nothing Then
      Return True
    End If
    Return (a.TypeID <> b.TypeID)
  End Operator

  ''' <summary>
  ''' Goes through the overloaded = operator, so Nothing gives False. Only the direct parent is
  ''' compared, not further ancestors.
  ''' </summary>
  Public Function IsSubTypeOf(ByVal other As CarType) As Boolean
    Return (Me.ParentType = other)
  End Function

  Public Function IsSubTypeOf(ByVal typeID As CarTypeID) As Boolean 'It's ugly to have to do this since Cartype doesn't inherit from CArTypeID
    Return (Me.ParentTypeID = typeID)
  End Function

  ''' <summary>
  ''' other must not be Nothing, because its ParentType is read.
  ''' </summary>
  Public Function HasSameParentTypeAs(ByVal other As CarType) As Boolean
    Return (Me.ParentType = other.ParentType)
  End Function

End Class

''' <summary>
''' The structure's default value holds 0 without passing through the setter check.
''' </summary>
Public Structure CarTypeID
  Public Const CAR_TYPE_COAL As Integer = 11
  Public Const CAR_TYPE_ORE As Integer = 16

  Public Shared Function FromInt(ByVal id As Integer) As CarTypeID
    Return New CarTypeID() With {.Value = id}
  End Function


  Private _value As Integer
  ''' <summary>
  ''' A negative ID throws here, so FromInt(-1) fails before any lookup.
  ''' </summary>
  Friend Property Value As Integer
    Get
      Return _value
    End Get
    Set(value As Integer)
      If value < 0 Then
        Throw New Exception("Car Type ID cannot be negative: " & value.ToString())
      End If
      _value = value
    End Set
  End Property

  Public Overrides Function GetHashCode() As Integer
    Return Value.GetHashCode()
  End Function

  Public Overrides Function ToString() As String
    Return Value.ToString()
  End Function

  Public Overloads Shared Operator =(ByVal a As CarTypeID, ByVal b As CarTypeID) As Boolean
    Return (a.Value = b.Value)
  End Operator

  Public Overloads Shared Operator <>(ByVal a As CarTypeID, ByVal b As CarTypeID) As Boolean
    Return (Not a.Value = b.Value)
  End Operator


  ''' <summary>
  ''' The Integer Value is converted to its decimal text, so 11 becomes "11".
  ''' </summary>
  Public Shared Widening Operator CType(ByVal m As CarTypeID) As String
    Return m.Value
  End Operator

  Public Shared Widening Operator CType(ByVal m As CarTypeID) As Integer
    Return m.Value
  End Operator

  'Dirty, dirty hax to allow string concatenation with CarTypeID
  Public Shared Operator &(ByVal a As String, ByVal b As CarTypeID) As String
    ' Joins the numeric text, so "Type " & CarTypeID.FromInt(11) yields "Type 11".
    Return a & b.Value
  End Operator

  'Dirty, dirty hax to allow string concatenation with CarTypeID
  Public Shared Operator &(ByVal a As CarTypeID, ByVal b As String) As String
    Return a.Value & b
  End Operator

  'Dirty, dirty hax to allow string concatenation with object
  Public Shared Operator &(ByVal a As Object, ByVal b As CarTypeID) As String
    Return a & b.Value
  End Operator

  'Dirty, dirty hax to allow string concatenation with object
  Public Shared Operator &(ByVal a As CarTypeID, ByVal b As Object) As String
    Return a.Value & b
  End Operator


End Structure

Public Class CarTypeManager
  Inherits Dictionary(Of Integer, CarType)

  ''' <summary>
  ''' A missing key returns a new "UNKNOWN CAR TYPE" carrying the requested ID. That object is not
  ''' stored, so each miss builds a fresh one and Count stays the same. A negative missing key
  ''' throws in FromInt. The setter adds or replaces.
  ''' </summary>
  Default Public Overloads Property Item(key As Integer) As CarType
    Get
      Dim foundType As CarType = Nothing
      If Not Me.TryGetValue(key, foundType) Then
        foundType = New CarType With {.BitMask = 0, .EmptyWeight = 50000, .LoadWeight = 20000, .Name = "UNKNOWN CAR TYPE", .TypeID = CarTypeID.FromInt(key)}
      End If
      Return foundType
    End Get
    Set(value As CarType)
      MyBase.Item(key) = value
    End Set
  End Property


End Class
