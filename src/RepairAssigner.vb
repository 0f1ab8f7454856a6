''' <summary>
''' Decides at random whether a vehicle needs repair for a given trigger, and if so bad-orders it
''' and records the damage. Candidate assignments come from GameData.RepairAssignmentCollection, and
''' ChooseRandomTrigger picks at most one of them by walking their cumulative probability.
''' Collisions always produce a repair, falling back to the first candidate, and they ignore a
''' location's DisableRepairGeneration. The return value is True only when the vehicle was actually
''' bad-ordered.
''' </summary>
Public Class RepairAssigner
	Public Shared Function RandomlyApplyRepairAssignment(ByVal veh As Vehicle, ByVal location As MapData, ByVal rt As RepairTrigger, ByVal rrp As RandomRepairParameters) As Boolean
		If rt <> RepairTrigger.Collision AndAlso location.DisableRepairGeneration Then
			Return False
		End If

		Dim possibleAssignments As IEnumerable(Of RepairAssignment) = GameData.RepairAssignmentCollection.GetPossibleRepairAssignments(rt, rrp)

		Dim poolProbModifier As Double = 1
		' Dedicated-service vehicles get half the usual chance of a random repair. Collision odds
		' are unchanged.
		If veh.PoolAssignment.PoolType = PoolType.DedicatedService AndAlso rt <> RepairTrigger.Collision Then
			poolProbModifier = 0.5
		End If

		' Then actually select a trigger
		Dim ra As RepairAssignment = ChooseRandomTrigger(possibleAssignments, rrp, poolProbModifier)
		If ra Is Nothing Then
			If rt = RepairTrigger.Collision Then
				If possibleAssignments.Count = 0 Then
					Throw New Exception("FYM has not been configured with any collision repair assignments!")
				End If
				' For a collision, the first candidate is used when the random draw picked none.
				ra = possibleAssignments(0)
			Else
				Return False
			End If
		End If

		Dim hasBadOrdered As Boolean = False
		If ra.SendToRIPTrack Then
			veh.BadOrderVehicle()
			hasBadOrdered = True
		End If
		If ra.SendToHomeShop Then
			' OrElse short-circuits, so RouteToHomeShop is not called when the RIP-track step has
			' already set hasBadOrdered.
			hasBadOrdered = hasBadOrdered OrElse veh.RouteToHomeShop(location, ra)
		End If
		If hasBadOrdered Then
			veh.OnActivityOccurred(New VehicleActivityEventArgs(VehicleActivity.BadOrdered, location))
			veh.History.Add(New VehicleHistoryEntry(location, HistoryEntryType.Damaged, ra.Message, DateTime.MinValue, Nothing, 1))
		End If

		Return hasBadOrdered
	End Function

	Private Shared Function ChooseRandomTrigger(ByVal possibleAssignments As IEnumerable(Of RepairAssignment), ByVal rrp As RandomRepairParameters, ByVal probabilityModifier As Double) As RepairAssignment
		Dim triggerNum As Double = RNG.RandomProbability()
		Dim cumulativeProb As Double = 0
		For Each ra As RepairAssignment In possibleAssignments
			' The running sum includes a per-mile term. For example, with Probability 0.01,
			' ProbabilityPerMile 0.001, 10 miles and modifier 0.5, this adds (0.01 + 0.01) × 0.5 =
			' 0.01.
			cumulativeProb += (ra.Probability + ra.ProbabilityPerMile * rrp.milesTravelled) * probabilityModifier
			If triggerNum < cumulativeProb Then
				Return ra
			End If
		Next
		' The draw exceeded the total of all candidate probabilities, so no repair is triggered.
		Return Nothing
	End Function
End Class
