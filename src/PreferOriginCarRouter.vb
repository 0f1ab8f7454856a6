Public Class PreferOriginCarRouter
    Implements ICarRouter

    Public Sub New()

    End Sub

    Function RouteCarOnLoad(c As Car, lastLoadLocation As CarDestination) As LoadOrUnloadDestination Implements ICarRouter.RouteCarOnLoad
        Dim currentDest = c.Destination
        Dim thisCarType = c.CarType
        ' A dedicated-service pool sends the load to the pool's destination map, preferring the
        ' previous siding. If nothing is assigned there, the pool is dropped and normal routing
        ' follows.
        If c.PoolAssignment.IsAssigned AndAlso c.PoolAssignment.PoolType = PoolType.DedicatedService Then
            Dim poolDest = GameData.CarDestinations.TryGetDestinationAnySiding(c.PoolAssignment.Destination.Map.ID, c, c.PreviousSidingNumber)
            If poolDest.IsAssigned Then
                ' Load pool destination
                c.PoolAssignment = PoolAssignment.GetLike(c.PoolAssignment, c.Destination)
                Return poolDest
            Else
                ' Could not use pool destination
                c.PoolAssignment = PoolAssignment.GetUnassigned
            End If
        End If
        Dim toRoute = GameData.Waybills.GetLoadedWaybillDestination(currentDest, thisCarType, 1)
        If toRoute.IsUnassigned Then
            ' Forget random selection per-switchlist.  Switchlists don't work that way.
            ' Instead, pick locally first.
            Dim selection As WeightedItemCollection(Of CarDestination) = GameData.CarDestinations.GetSelectableDestinations(c, currentDest, Nothing)

            ' For now, we assume free enterprise.  Later we'll adjust probabilities once that enterprise is set up.

            selection = ForbidNearbyDestinations(selection, currentDest.Map, thisCarType.MinLoadDistance)

            selection = ForbidDistantDestinations(selection, currentDest.Map, thisCarType.MaxLoadDistance)

            toRoute = CarDestinationManager.SelectOneRandomDestination(selection)

            '2. Generate and assign the new waybill with the selected destination.
            GameData.Waybills.GenerateLoadedWaybill(currentDest, toRoute, thisCarType, 1)
        End If
        Return toRoute
    End Function

    Function RouteCarOnUnload(c As Car) As LoadOrUnloadDestination Implements ICarRouter.RouteCarOnUnload
        Dim currentDest = c.Destination
        Dim thisCarType = c.CarType

        ' We now get to decide where to go.  To do this, we first create a dictionary of locations and weights.
        ' A location with no required goods (i.e. transshipment) should use Nothing as the load type.
        Dim finalSelection As LoadOrUnloadDestination

        ' On unload, any pool type sends the car to its pool destination when a siding there can
        ' take it. Only dedicated-service pools are rebuilt, and a pool that can't is dropped.
        If c.PoolAssignment.IsAssigned Then
            If c.PoolAssignment.Destination.CanLoad(c) Then
                ' can load -> target load
                Dim poolDest = GameData.CarDestinations.TryGetDestinationAnySiding(c.PoolAssignment.Destination.Map.ID, c, c.PreviousSidingNumber)
                If poolDest.IsAssigned Then
                    If c.PoolAssignment.PoolType = PoolType.DedicatedService Then
                        c.PoolAssignment = PoolAssignment.GetLike(c.PoolAssignment, c.Destination)
                    End If
                    Return poolDest
                End If
            End If
            c.PoolAssignment = PoolAssignment.GetUnassigned ' Perform normal routing.
        End If

        ' With empties, we first prioritize the return to origin.
        ' Second priority goes to the owner's national area.
        finalSelection = GameData.CarDestinations.UnassignedDestination
        ' With probability ProbReturnToOrigin the car tries its last load map first. An unassigned
        ' result still falls through to the waybill lookup and the random choice below.
        If RNG.RandomTrueFalse(thisCarType.ProbReturnToOrigin) Then
            finalSelection = GameData.CarDestinations.TryGetDestinationAnySiding(c.LastLoadLocation.Map.ID, c, c.PreviousSidingNumber)
            GameData.Waybills.GenerateEmptyWaybill(currentDest, finalSelection, thisCarType, 1)
        End If

        ' If return to previous origin isn't selected, or if the previous origin can't take this car now, randomly select a location based on what's outside local track.
        '1. Scan for the available destinations ("empty") to which we can ship this car, and weight the possibilities.
        If finalSelection.IsUnassigned Then
            ' Try to get a generic waybill
            finalSelection = GameData.Waybills.GetEmptyWaybillDestination(currentDest, thisCarType, 1)
        End If

        If finalSelection.IsUnassigned Then
            Dim selectableDestinations As WeightedItemCollection(Of CarDestination) = GameData.CarDestinations.GetSelectableDestinations(c, currentDest, Nothing)

            selectableDestinations = ForbidDistantDestinations(selectableDestinations, currentDest.Map, thisCarType.MaxEmptyDistance)

            ' Prime RR logic.
            Dim owningCO = GameData.CarOwnerLookup.GetCarOwner(c.ReportingMark)
            Dim pt = GameData.CarOwnerLookup.GetRoutingType(c.ReportingMark)
            ' With UseMarksForRouting off, every car routes as a private owner, skipping the
            ' railroad and pool adjustments.
            If Not thisCarType.UseMarksForRouting Then
                pt = RoutingType.PrivateOwner
            End If

            ' Railroad is only returned when an owner was found, so owningCO is set here. With 0,
            ' every destination that DownweightAnyRRExceptOwnerIfNotOnHomeRails reduces is zeroed.
            If pt = RoutingType.Railroad Then
                ' for empty RR cars, don't allow them to go all the way off their network.
                selectableDestinations = DownweightAnyRRExceptOwnerIfNotOnHomeRails(selectableDestinations, currentDest.Map.Railroad, owningCO.PrimaryRR, 0)
            ElseIf pt = RoutingType.Pool Then
                ' Pool cars keep half the weight for destinations outside the origin's routing
                ' group.
                selectableDestinations = DownweightForeignRRDestinations(selectableDestinations, currentDest.Map.Railroad, 0.5)
            End If

            finalSelection = CarDestinationManager.SelectOneRandomDestination(selectableDestinations)
            GameData.Waybills.GenerateEmptyWaybill(currentDest, finalSelection, thisCarType, 1)
        End If

        Return finalSelection ' We should always have one, though, because we always generate a price.
    End Function
End Class
