Public Class IMAutorackCarRouter
    Implements ICarRouter

    Public Sub New()

    End Sub

    Function RouteCarOnLoad(c As Car, lastLoadLocation As CarDestination) As LoadOrUnloadDestination Implements ICarRouter.RouteCarOnLoad
        Dim currentDest = c.Destination

        ' We can only route to a place if we have a waybill to deliver the items.
        Dim toRoute As CarDestination = GameData.CarDestinations.UnassignedDestination

        ' Articulated cars ask their carset first. An assigned answer skips the waybill lookup and
        ' the random choice.
        If c.IsArticulated Then
            toRoute = c.ArticCarset.GetLoadedDestination(currentDest)
        End If

        If toRoute.IsUnassigned Then
            ' First check to see whether the waybill system is enabled.  If so, we have hard target destinations to consider first.
            Dim useWaybillSystem As Boolean = c.CarType.WaybillSizeFractions.Count > 0

            If useWaybillSystem Then
                ' We've got a waybill system.  Check for a waybill for the car for this origin, and if so, that's our destination.
                toRoute = GameData.Waybills.GetLoadedWaybillDestination(currentDest, c.CarType, c.ArticUnitLength)
            Else
                ' No waybill system.  Use adjacent car matching if we have it.
                toRoute = GetDestFromAdjacentCar(c)
            End If

            ' Fall back to normal logic
            If toRoute.IsUnassigned Then
                ' No waybill exists, and we don't have any requirement to select a waybill.  So, make a random choice instead.
                ' We now have a selectable range of destinations.

                ' Let's weight these now.
                Dim selectableDestinations As WeightedItemCollection(Of CarDestination) = GameData.CarDestinations.GetSelectableDestinations(c, currentDest, Nothing)

                ' For now, we assume free enterprise.  Later we'll adjust probabilities once that enterprise is set up.
                ' But we need to adjust for railroads.
                ' Freight typically lingers more on railroad lines, especially if they could be highly-used.
                selectableDestinations = DownweightForeignRRIMDestinations(selectableDestinations, currentDest.Map.Railroad, 0.2)
                toRoute = CarDestinationManager.SelectOneRandomDestination(selectableDestinations)

                ' A waybill is generated only for a random pick, never for one found by waybill or
                ' neighbour.
                If useWaybillSystem Then
                    '2. Generate and assign the new waybill with the selected destination.
                    GameData.Waybills.GenerateLoadedWaybill(currentDest, toRoute, c.CarType, c.ArticUnitLength)
                End If
            End If
        End If
        Return toRoute
    End Function

    Function RouteCarOnUnload(c As Car) As LoadOrUnloadDestination Implements ICarRouter.RouteCarOnUnload
        ' Pass off the work.
        SetUnassignedOnEmpty(c)
        Return GameData.CarDestinations.UnassignedDestination ' Because it's now empty flat.
    End Function


End Class
