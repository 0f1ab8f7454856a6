Public Class FreeCarRouter
    Implements ICarRouter

    ''' <summary>
    ''' Generates free movement behaviour for cars, where they're "free" to go anywhere.  Best for containers and general boxcars and flats.
    ''' </summary>
    Public Sub New()

    End Sub

    Function RouteCarOnLoad(c As Car, lastLoadLocation As CarDestination) As LoadOrUnloadDestination Implements ICarRouter.RouteCarOnLoad
        Dim currentDest = c.Destination
        Dim thisCarType = c.CarType
        ' A dedicated-service pool sends the load to the pool's map. On failure the pool is
        ' dropped and waybill or random routing follows.
        If c.PoolAssignment.IsAssigned AndAlso c.PoolAssignment.PoolType = PoolType.DedicatedService Then
            Dim poolDest As LoadOrUnloadDestination = GameData.CarDestinations.TryGetDestinationAnySiding(c.PoolAssignment.Destination.Map.ID, c, c.PreviousSidingNumber)
            If poolDest.IsAssigned Then
                ' Load pool destination
                c.PoolAssignment = PoolAssignment.GetLike(c.PoolAssignment, c.Destination)
                Return poolDest
            Else
                ' Could not use pool destination
                c.PoolAssignment = PoolAssignment.GetUnassigned
            End If
        End If
        ' Try to get a waybill if we can.
        Dim toRoute = GameData.Waybills.GetLoadedWaybillDestination(currentDest, thisCarType, 1)

        ' This is an empty "general" spot.  But if it has high economic need for some goods, select this car.
        If toRoute.IsUnassigned Then
            ' Forget random selection per-switchlist.  Switchlists don't work that way.
            ' Instead, pick locally first.
            Dim selection As WeightedItemCollection(Of CarDestination) = GameData.CarDestinations.GetSelectableDestinations(c, currentDest, Nothing)

            ' For now, we assume free enterprise.  Later we'll adjust probabilities once that enterprise is set up.

            selection = ForbidNearbyDestinations(selection, currentDest.Map, thisCarType.MinLoadDistance)

            ' Min then max load distance zero out-of-range weights.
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
        Dim finalSelection As CarDestination

        ' On unload, any pool type whose destination has a siding that can load the car wins. Only
        ' dedicated-service pools are rebuilt; otherwise the pool is cleared.
        If c.PoolAssignment.IsAssigned Then
            If c.PoolAssignment.Destination.CanLoad(c) Then
                ' can load -> target load
                Dim poolDest As LoadOrUnloadDestination = GameData.CarDestinations.TryGetDestinationAnySiding(c.PoolAssignment.Destination.Map.ID, c, c.PreviousSidingNumber)
                If poolDest.IsAssigned Then
                    If c.PoolAssignment.PoolType = PoolType.DedicatedService Then
                        c.PoolAssignment = PoolAssignment.GetLike(c.PoolAssignment, c.Destination)
                    End If
                    Return poolDest
                End If
            End If
            c.PoolAssignment = PoolAssignment.GetUnassigned ' Perform normal routing.
        End If
        ' Try to get a waybill if we can.
        finalSelection = GameData.Waybills.GetEmptyWaybillDestination(currentDest, thisCarType, 1)

        If finalSelection.IsUnassigned Then

            Dim selection As WeightedItemCollection(Of CarDestination) = GameData.CarDestinations.GetSelectableDestinations(c, currentDest, Nothing)

            ' For now, we assume free enterprise.  Later we'll adjust probabilities once that enterprise is set up.
            selection = DownweightDistantDestinations(selection, currentDest.Map, 200, 1)

            selection = ForbidDistantDestinations(selection, currentDest.Map, thisCarType.MaxEmptyDistance)

            ' Prime RR logic.
            Dim owningCO = GameData.CarOwnerLookup.GetCarOwner(c.ReportingMark)
            Dim pt = GameData.CarOwnerLookup.GetRoutingType(c.ReportingMark)
            ' With UseMarksForRouting off, the ownership adjustments below are skipped.
            If Not thisCarType.UseMarksForRouting Then
                pt = RoutingType.PrivateOwner
            End If

            ' owningCO is set whenever pt is Railroad. A weight of 0 removes destinations outside
            ' both the origin's and the owner's routing groups.
            If pt = RoutingType.Railroad Then
                ' for empty RR cars, don't allow them to go all the way off their network.
                selection = DownweightForeignRRDestinations(selection, currentDest.Map.Railroad, owningCO.PrimaryRR, 0)
            ElseIf pt = RoutingType.Pool Then
                ' Pool cars keep half the weight for destinations outside the origin's routing
                ' group.
                selection = DownweightForeignRRDestinations(selection, currentDest.Map.Railroad, 0.5)
            End If

            finalSelection = CarDestinationManager.SelectOneRandomDestination(selection)


            '3. Generate and assign the new waybill with the selected destination.
            GameData.Waybills.GenerateEmptyWaybill(currentDest, finalSelection, thisCarType, 1)
        End If

        Return finalSelection ' We should always have one, though, because we always generate a price.
    End Function
End Class
