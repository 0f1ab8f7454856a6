<Serializable()> _
<System.Diagnostics.DebuggerDisplay("{Value}")> _
Public Structure MapID
	Private _value As Integer

	Private Const NULL_MAP_ID As Integer = 0
	Public Const UNASSIGNED_MAP_ID As Integer = 1000
	Public Shared Function FromInt(ByVal id As Integer) As MapID
		Return New MapID() With {.Value = id}
	End Function

	Public Shared Function GetNullMapID() As MapID
		Return MapID.FromInt(NULL_MAP_ID)
	End Function

	Public Shared Function GetUnassignedMapID() As MapID
		Return MapID.FromInt(UNASSIGNED_MAP_ID)
	End Function

	Friend Property Value() As Integer
		Get
			Return _value
		End Get
		Set(ByVal x As Integer)
			If x < 0 Then Throw New Exception("Map ID cannot be negative: " & x.ToString)
			_value = x
		End Set
	End Property

	Public Overrides Function GetHashCode() As Integer
		Return Value.GetHashCode
	End Function

	Public Overrides Function ToString() As String
		Return Value.ToString
	End Function

	Public ReadOnly Property IsNull As Boolean
		Get
			Return _value = NULL_MAP_ID
		End Get
	End Property

	Public ReadOnly Property IsNotNull As Boolean
		Get
			Return Not IsNull
		End Get
	End Property

	Public ReadOnly Property IsUnassignedMapID As Boolean
		Get
			Return _value = UNASSIGNED_MAP_ID
		End Get
	End Property

	Public ReadOnly Property IsAssigned As Boolean
		Get
			Return Not IsNull AndAlso Not IsUnassignedMapID
		End Get
	End Property

	Public Shared Operator =(ByVal a As MapID, ByVal b As MapID) As Boolean
		Return a.Value = b.Value
	End Operator

	Public Shared Operator <>(ByVal a As MapID, ByVal b As MapID) As Boolean
		Return a.Value <> b.Value
	End Operator

	Public Shared Widening Operator CType(ByVal m As MapID) As String
		Return m.Value
	End Operator

	Public Shared Widening Operator CType(ByVal m As MapID) As Integer
		Return m.Value
	End Operator

	Public Shared Operator &(ByVal a As String, ByVal b As MapID) As String
		Return a & b.Value
	End Operator

	Public Shared Operator &(ByVal a As MapID, ByVal b As String) As String
		Return a.Value & b
	End Operator

	Public Shared Operator &(ByVal a As Object, ByVal b As MapID) As String
		Return a & b.Value
	End Operator

	Public Shared Operator &(ByVal a As MapID, ByVal b As Object) As String
		Return a.Value & b
	End Operator

End Structure
