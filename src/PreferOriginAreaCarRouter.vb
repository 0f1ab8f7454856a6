''' <summary>
''' Chooses where a car goes after loading and after unloading, and prefers to send empties back
''' toward the area where they were last loaded. Pool assignments are tried first. Next come
''' waybills stored in GameData.Waybills, so a run of cars of the same parent type from one location
''' follows one destination. Failing those, a weighted random destination is picked and a new
''' waybill is stored for the cars that follow. Empty routing narrows or weights the candidates by
''' distance from the last load location, by the railroad, and by the car owner's routing type. Both
''' methods may replace c.PoolAssignment as a side effect.
''' </summary>
Public Class PreferOriginAreaCarRouter
	Implements ICarRouter

	Public Function RouteCarOnLoad(ByVal c As Car, ByVal lastLoadLocation As CarDestination) As LoadOrUnloadDestination Implements ICarRouter.RouteCarOnLoad
		Dim loadLocation As CarDestination = c.Destination
		Dim ct As CarType = c.CarType
		' Only dedicated-service cars return loaded to their pool map. The pool is then
		' re-anchored to the current load location, so the car's next empty trip comes back here.
		If c.PoolAssignment.IsAssigned AndAlso c.PoolAssignment.PoolType = PoolType.DedicatedService Then
			Dim newDest As CarDestination = GameData.CarDestinations.TryGetDestinationAnySiding(c.PoolAssignment.Destination.Map.ID, c, c.PreviousSidingNumber)
			If newDest.IsAssigned Then
				c.PoolAssignment = PoolAssignment.GetLike(c.PoolAssignment, c.Destination)
				Return newDest
			Else
				c.PoolAssignment = PoolAssignment.GetUnassigned
			End If
		End If

		Dim dest As CarDestination = GameData.Waybills.GetLoadedWaybillDestination(loadLocation, ct)
		If dest.IsUnassigned Then
			Dim allValidDestinations As WeightedItemCollection(Of CarDestination) = GameData.CarDestinations.GetSelectableDestinations(c, loadLocation, Nothing)

			' Candidates are kept only between MinLoadDistance and MaxLoadDistance from the load
			' location.
			allValidDestinations = CarRouterHelpers.ForbidNearbyDestinations(allValidDestinations, loadLocation.Map, ct.MinLoadDistance)
			allValidDestinations = CarRouterHelpers.ForbidDistantDestinations(allValidDestinations, loadLocation.Map, ct.MaxLoadDistance)
			dest = CarDestinationManager.SelectOneRandomDestination(allValidDestinations)

			' Stores the choice so that later cars of this parent type loaded here reuse it. An
			' unassigned dest stores nothing.
			GameData.Waybills.GenerateLoadedWaybill(loadLocation, dest, ct)
		End If

		Return dest
	End Function

	Public Function RouteCarOnUnload(ByVal c As Car) As LoadOrUnloadDestination Implements ICarRouter.RouteCarOnUnload
		Dim unloadLocation As CarDestination = c.Destination
		Dim ct As CarType = c.CarType

		' Any pool type sends the car back to its pool map, but only if a siding there can load
		' this car now; otherwise the pool is cleared.
		If c.PoolAssignment.IsAssigned Then
			If c.PoolAssignment.Destination.CanLoad(c) Then
				Dim newDest As CarDestination = GameData.CarDestinations.TryGetDestinationAnySiding(c.PoolAssignment.Destination.Map.ID, c, c.PreviousSidingNumber)
				If newDest.IsAssigned Then
					' Shipper-pool cars keep their original pool destination. Only dedicated
					' service re-anchors the pool to the unload location.
					If c.PoolAssignment.PoolType = PoolType.DedicatedService Then
						c.PoolAssignment = PoolAssignment.GetLike(c.PoolAssignment, c.Destination)
					End If
					Return newDest
				End If
			End If
			c.PoolAssignment = PoolAssignment.GetUnassigned
		End If

		Dim destination As LoadOrUnloadDestination = GameData.CarDestinations.UnassignedDestination

		' Generate an empty waybill back to the origin
		If RNG.RandomTrueFalse(ct.ProbReturnToOrigin) Then
			' If no siding at the origin map qualifies, this returns unassigned,
			' GenerateEmptyWaybill then stores nothing, and the stored-waybill step below runs.
			destination = GameData.CarDestinations.TryGetDestinationAnySiding(c.LastLoadLocation.Map.ID, c, c.PreviousSidingNumber)
			GameData.Waybills.GenerateEmptyWaybill(unloadLocation, destination, ct)
		End If

		' Then look to see if there's an empty waybill already stored
		If destination.IsUnassigned Then
			destination = GameData.Waybills.GetEmptyWaybillDestination(unloadLocation, ct)
			If destination.IsAssigned Then
				Dim distanceToOrigin As Double = c.LastLoadLocation.Map.GetDistanceTo(destination.Map)
				If distanceToOrigin > ct.OriginAreaDistance Then
					' Beyond the origin area, the chance to keep the stored waybill falls off with
					' distance. For example, with OriginAreaDistance 100 and a waybill destination
					' 400 away, it is kept with probability 0.25. Within the area it is always
					' kept.
					Dim probToUseExistingWaybill As Double = ct.OriginAreaDistance / distanceToOrigin
					If Not RNG.RandomTrueFalse(probToUseExistingWaybill) Then
						' The stored waybill has already had this carload taken off by
						' GetEmptyWaybillDestination even when the destination is discarded here.
						destination = GameData.CarDestinations.UnassignedDestination
					End If
				End If
				If destination.IsAssigned Then
					If Not c.LastLoadLocation.Map.Railroad.IsSameRoutingGroup(destination.Map.Railroad) Then
						destination = GameData.CarDestinations.UnassignedDestination
					End If
				End If
			End If
		End If

		' Lastly generate a new empty waybill
		If destination.IsUnassigned Then
			Dim allValidDestinations As WeightedItemCollection(Of CarDestination) = GameData.CarDestinations.GetSelectableDestinations(c, unloadLocation, Nothing)

			' These weights are relative to the last load location and its railroad, not to the
			' unload location. The hard MaxEmptyDistance cutoff below is measured from the unload
			' location.
			allValidDestinations = CarRouterHelpers.DownweightDistantDestinations(allValidDestinations, c.LastLoadLocation.Map, ct.OriginAreaDistance, 1.0)
			allValidDestinations = CarRouterHelpers.DownweightForeignRRDestinations(allValidDestinations, c.LastLoadLocation.Map.Railroad, 0.2)
			allValidDestinations = CarRouterHelpers.ForbidDistantDestinations(allValidDestinations, unloadLocation.Map, ct.MaxEmptyDistance)

			Dim carOwner As CarOwner = GameData.CarOwnerLookup.GetCarOwner(c.ReportingMark)
			Dim routingType As RoutingType = GameData.CarOwnerLookup.GetRoutingType(c.ReportingMark)
			' Car types that do not route by reporting mark are treated as private owner, so
			' neither owner-based adjustment below applies.
			If Not ct.UseMarksForRouting Then
				routingType = RoutingType.PrivateOwner
			End If
			If routingType = RoutingType.Railroad Then
				allValidDestinations = CarRouterHelpers.DownweightAnyRRExceptOwnerIfNotOnHomeRails(allValidDestinations, unloadLocation.Map.Railroad, carOwner.PrimaryRR, 0.0)
			ElseIf routingType = RoutingType.Pool Then
				' Pool-routed cars get a milder foreign-railroad factor (0.5) than the
				' origin-railroad factor above (0.2), and it is measured against the unload
				' location's railroad.
				allValidDestinations = CarRouterHelpers.DownweightForeignRRDestinations(allValidDestinations, unloadLocation.Map.Railroad, 0.5)
			End If

			destination = CarDestinationManager.SelectOneRandomDestination(allValidDestinations)

			' Stored keyed by unload location, so later empties of this parent type unloaded here
			' can pick it up, subject to the origin-distance and routing-group checks above.
			GameData.Waybills.GenerateEmptyWaybill(unloadLocation, destination, ct)
		End If

		Return destination
	End Function
End Class
