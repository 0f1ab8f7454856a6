''' <summary>
''' Describes one kind of repair that a trigger can cause: its odds, with a fixed part plus a
''' per-mile part, where the vehicle is sent, and which car types it applies to. An empty CarTypes
''' set makes it a generic fallback for types with no dedicated entry. It round-trips through JSON
''' with custom converters for the trigger and the car-type set.
''' </summary>
<Newtonsoft.Json.JsonObjectAttribute()> _
Public Class RepairAssignment
	<Newtonsoft.Json.JsonConverter(GetType(JSONRepairTriggerConverter))> _
	Public Property TriggerAction As RepairTrigger
	Public Property SendToRIPTrack As Boolean
	Public Property SendToHomeShop As Boolean
	Public Property Probability As Double
	Public Property ProbabilityPerMile As Double
	Public Property RequiresRepairShopInMap As Boolean
	<Newtonsoft.Json.JsonConverter(GetType(JSONCarTypeHashSetConverter))> _
	Public Property CarTypes As New HashSet(Of CarType)
	Public Property Message As String
	''' <summary>
	''' Defaults like these stay in effect when the JSON omits the property.
	''' </summary>
	Public Property ShopDistanceFalloff As Double = Double.PositiveInfinity
	Public Property ShopDistanceFalloffExponent As Double = 1
	Public Property AllowNonOwnerShop As Boolean = True

	Public Function ToJSON() As String
		Return Newtonsoft.Json.JsonConvert.SerializeObject(Me)
	End Function

	Public Shared Function FromJSON(ByVal json As String) As RepairAssignment
		Return Newtonsoft.Json.JsonConvert.DeserializeObject(json, GetType(RepairAssignment))
	End Function
End Class
