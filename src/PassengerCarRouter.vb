Public Class PassengerCarRouter
    Implements ICarRouter
    Public Sub New()

    End Sub

    Function RouteCarOnLoad(c As Car, lastLoadLocation As CarDestination) As LoadOrUnloadDestination Implements ICarRouter.RouteCarOnLoad
        ' Initialize final selection with current destination.
        Dim finalSelection = c.Destination ' Should be unassigned here always
        Dim currentDest = c.Destination

        ' We can only route to a place if we have a waybill to deliver the items.
        If lastLoadLocation.IsAssigned AndAlso lastLoadLocation.Map.ParentOrSelf <> currentDest.Map.ParentOrSelf Then
            ' Passenger cars don't necessarily return to their exact same platform, but they're not lifting things like coal or lumber, so we can tolerate some variability.
            ' Check ParentOrSelf, so our main/others tracks are treated as a single map.
            Dim returnDest = GameData.CarDestinations.TryGetDestinationAnySiding(lastLoadLocation.Map.ID, c, c.PreviousSidingNumber)
            ' finalSelection still equals the car's current destination here.
            If CarDestinations.IsValidDestination(returnDest, finalSelection, c, True) Then
                If returnDest.IsAssigned AndAlso returnDest.CanAccept(c) Then
                    ' We can accept, so accept
                    Return returnDest
                End If
            End If
        End If

        ' No designated return track.
        ' Find an adjacent car and return to its destination if possible.
        Dim adjacentDest = GetDestFromAdjacentCar(c)
        If adjacentDest.IsUnassigned Then
            adjacentDest = CarDestinationManager.SelectOneRandomDestination(GameData.CarDestinations.GetSelectableDestinations(c, currentDest, Nothing))
        End If
        Return adjacentDest
    End Function

    Function RouteCarOnUnload(c As Car) As LoadOrUnloadDestination Implements ICarRouter.RouteCarOnUnload
        ' Empty passenger cars are left unassigned until the next load.
        SetUnassignedOnEmpty(c)
        Return GameData.CarDestinations.UnassignedDestination ' Because it's now empty flat.
    End Function


End Class
