''' <summary>
''' Holds the configured repair assignments and narrows them to the candidates for one trigger and
''' one vehicle. Only the RepairAssignments field is serialized, because of opt-in member
''' serialization.
''' </summary>
<Newtonsoft.Json.JsonObjectAttribute(Newtonsoft.Json.MemberSerialization.OptIn)> _
Public Class RepairAssignmentCollection
	<Newtonsoft.Json.JsonProperty()>
	Public RepairAssignments As New List(Of RepairAssignment)

	Public Function GetPossibleRepairAssignments(ByVal rt As RepairTrigger, ByVal rrp As RandomRepairParameters) As IEnumerable(Of RepairAssignment)
		' First filter the list on the repair action
		Dim possibleAssignments As IEnumerable(Of RepairAssignment) = (From ra As RepairAssignment In RepairAssignments Where ra.TriggerAction = rt)

		' Then filter on the car type
		Dim ct As CarType = rrp.carType
		' Child car types are matched through their parent type, so assignments list parent types.
		If ct.IsChildCarType Then
			ct = ct.ParentType
		End If
		Dim filteredAssignments As IEnumerable(Of RepairAssignment) = (From ra As RepairAssignment In possibleAssignments Where ra.CarTypes.Contains(ct))
		' Assignments that name the car type replace the generic ones entirely. Generic ones,
		' those with an empty CarTypes set, are used only when no assignment names the type.
		If filteredAssignments.Count > 0 Then
			possibleAssignments = filteredAssignments
		Else
			possibleAssignments = (From ra As RepairAssignment In possibleAssignments Where ra.CarTypes.Count = 0).ToArray
		End If

		If rt = RepairTrigger.PreTerminalInspection OrElse rt = RepairTrigger.TerminalInspection Then
			' For inspections, the shop requirement must match exactly. Where a shop is present
			' only shop-requiring assignments remain, and where none is present only those not
			' requiring one remain.
			possibleAssignments = From ra As RepairAssignment In possibleAssignments Where ra.RequiresRepairShopInMap = rrp.isShopPresent
		End If

		Return possibleAssignments
	End Function

	Public Function ToJSON() As String
		Dim jsonSettings As New Newtonsoft.Json.JsonSerializerSettings
		jsonSettings.TypeNameHandling = Newtonsoft.Json.TypeNameHandling.Objects
		Return Newtonsoft.Json.JsonConvert.SerializeObject(Me, Newtonsoft.Json.Formatting.Indented)
	End Function

	Public Shared Function FromJSON(ByVal json As String) As RepairAssignmentCollection
		Dim jsonSettings As New Newtonsoft.Json.JsonSerializerSettings
		jsonSettings.TypeNameHandling = Newtonsoft.Json.TypeNameHandling.Objects
		Return Newtonsoft.Json.JsonConvert.DeserializeObject(json, GetType(RepairAssignmentCollection))
	End Function
End Class
