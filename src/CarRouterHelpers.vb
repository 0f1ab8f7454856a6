''' <summary>
''' The weight helpers change weights in place on the collection passed in and return that same
''' collection. Reassigning the result only chains the calls.
''' </summary>
Module CarRouterHelpers

    ''' <summary>
    ''' Gets a car router behaviour implementation, given a routing behaviour.
    ''' </summary>
    ''' <param name="behaviour"></param>
    ''' <returns></returns>
    Public Function GetCarRouter(ct As CarType, behaviour As RoutingBehaviour) As ICarRouter
        Dim res As ICarRouter
        ' Each call builds a new router. Any behaviour not listed here throws.
        Select Case behaviour
            Case RoutingBehaviour.Passenger
                res = New PassengerCarRouter
            Case RoutingBehaviour.IMAutorack
                res = New IMAutorackCarRouter
            Case RoutingBehaviour.FreeRoam
                res = New FreeCarRouter
            Case RoutingBehaviour.PreferOrigin
                res = New PreferOriginCarRouter
            Case RoutingBehaviour.PreferOriginArea
                res = New PreferOriginAreaCarRouter
            Case Else
                Throw New Exception("Unknown routing logic: " & behaviour.ToString)
        End Select
        Return res
    End Function

    ''' <summary>
    ''' For a given car, checks its adjacent coupled cars for any that have the same car type and are already loaded.  If so, it'll return the destination of the first found such car.
    ''' Returns an unassigned destination if no such car was found.
    ''' </summary>
    ''' <param name="c">The car being evaluated.</param>
    ''' <returns>The destination of an adjacent car if it is loaded and is the same car type, otherwise an unassigned destination.</returns>
    Function GetDestFromAdjacentCar(c As Car) As CarDestination
        Dim res As CarDestination = GameData.CarDestinations.UnassignedDestination

        ' Check for coupled-loaded cars of the same type.  If it's an adjacent unloaded car, there's no point recording that car's destination, because the answer is obvious - drop the car off at the same destination as the empty adjacent car.  This "bulk regularization" facet allows for some naturally occurring "car block destinations"
        If Not IsNothing(c.CarCoupledEnd1) AndAlso c.CarCoupledEnd1.CarType Is c.CarType Then
            ' Check for an end1 car
            If c.CarCoupledEnd1.IsLoaded Then
                res = c.CarCoupledEnd1.Destination
            End If
        End If
        If res.IsUnassigned Then
            ' No loaded car on end1.  Check end2.
            If Not IsNothing(c.CarCoupledEnd2) AndAlso c.CarCoupledEnd2.CarType Is c.CarType Then
                ' Check for an end2 car
                If c.CarCoupledEnd2.IsLoaded Then
                    res = c.CarCoupledEnd2.Destination
                End If
            End If
        End If
        ' A neighbour's destination that IsValidDestination rejects against this car's current
        ' destination is discarded, and the result becomes unassigned.
        If res.IsAssigned AndAlso Not CarDestinations.IsValidDestination(res, c.Destination, c, True) Then
            res = GameData.CarDestinations.UnassignedDestination
        End If

        Return res
    End Function

    Public Sub SetUnassignedOnEmpty(c As Car)
        ' Read before SetUnassigned so the old siding number can still be stored. Reordering would
        ' store the unassigned destination's siding instead.
        Dim previousDestination = c.Destination
        ' Record origin as first.
        c.SetUnassigned()
        c.PreviousSidingNumber = previousDestination.SidingNumber
        ' If we were previously carrying a waybill load, clear the waybill now - the car is no longer carrying it now that it's switched back to unloaded.
        c.CarLoad = GameData.CarLoads.GetNullCarLoad
    End Sub

    ''' <summary>
    ''' Reduces the probability of routing to those possible destinations that are further away from an origin.
    ''' </summary>
    ''' <param name="selectableDestinations">The possible selections that come with a weight (probability).</param>
    ''' <param name="origin">The map from which this item is being shipped.</param>
    ''' <param name="falloffDist">The distance beyond which there will be a penalty.</param>
    ''' <param name="exponent">The "strength" of the penalty - higher is stronger.</param>
    Function DownweightDistantDestinations(Of T As CarDestination)(selectableDestinations As WeightedItemCollection(Of T), origin As MapData, falloffDist As Double, Optional exponent As Double = 1) As WeightedItemCollection(Of T)
        ' Example with falloffDist 200 and exponent 1: a destination 400 away keeps half its
        ' weight and one 600 away keeps a third. With exponent 2, the one at 400 keeps a quarter.
        ' Destinations within falloffDist are unchanged.
        For Each d In selectableDestinations
            Dim thisDest As CarDestination = d.Item
            Dim thisDist As Double = origin.GetDistanceTo(thisDest.Map)
            If thisDist > falloffDist Then
                d.Weight = d.Weight / ((thisDist / falloffDist) ^ exponent)
            End If
        Next
        Return selectableDestinations
    End Function
    ''' <summary>
    ''' Downweights shops whose owner's primary railroad is a Class 1 railroad.  This is to reduce the chance that a Class 1 railroad's cars will be shopped in-house.
    ''' </summary>
    ''' <param name="selectableDestinations"></param>
    ''' <param name="downweightBy"></param>
    ''' <returns></returns>
    Function DownweightRailroadShops(selectableDestinations As WeightedItemCollection(Of HomeShopForRepairDestination), downweightBy As Double) As WeightedItemCollection(Of HomeShopForRepairDestination)
        ' Only the shop owner's railroad is tested. Shops whose mark has no registered owner keep
        ' their weight.
        For Each d In selectableDestinations
            Dim thisDest As HomeShopForRepairDestination = d.Item
            Dim thisCO As CarOwner = GameData.CarOwnerLookup.GetCarOwner(thisDest.OwnerReportingMark)
            If thisCO IsNot Nothing AndAlso thisCO.PrimaryRR.IsClassOne Then
                d.Weight *= downweightBy
            End If
        Next
        Return selectableDestinations
    End Function
    Function DownweightForeignRRDestinations(Of T As CarDestination)(selectableDestinations As WeightedItemCollection(Of T), originRR As Railroad, downweightBy As Double) As WeightedItemCollection(Of T)
        For Each d In selectableDestinations
            Dim thisDest As CarDestination = d.Item
            ' Compares routing groups. A downweightBy of 0 zeroes every destination outside the
            ' origin's group.
            If Not originRR.IsSameRoutingGroup(thisDest.Map.Railroad) Then
                d.Weight *= downweightBy
            End If
        Next
        Return selectableDestinations
    End Function

    ''' <summary>
    ''' Down-weights shops being chosen if they're from someone other than the owner or origin railroad - e.g. CP's car is on NS track at a shop in Montréal.
    ''' </summary>
    ''' <param name="selectableDestinations">The possible destinations that come with a weight (probability).</param>
    ''' <param name="originRR">The railroad the selected car is currently running on.</param>
    ''' <param name="downweightBy">How much to reduce the weights by.  Higher numbers make it more unlikely that the selected shop is owned by someone else.</param>
    ''' <returns></returns>
    Function DownweightForeignRRShops(selectableDestinations As WeightedItemCollection(Of HomeShopForRepairDestination), originRR As Railroad, downweightBy As Double, allowSameRoutingGroup As Boolean) As WeightedItemCollection(Of HomeShopForRepairDestination)
        For Each d In selectableDestinations
            Dim thisDest As HomeShopForRepairDestination = d.Item
            Dim thisCO = GameData.CarOwnerLookup.GetCarOwner(thisDest.OwnerReportingMark)
            ' Shops whose owner isn't registered are left unchanged.
            If thisCO IsNot Nothing Then
                ' With allowSameRoutingGroup, a Class 1 origin needs the exact railroad, while a
                ' shortline origin accepts any railroad in its routing group.
                If allowSameRoutingGroup Then
                    If originRR.IsClassOne AndAlso thisCO.PrimaryRR IsNot originRR Then
                        ' Currently on a Class 1, but the destination owner isn't that Class 1.
                        d.Weight *= downweightBy
                    ElseIf Not originRR.IsClassOne AndAlso Not thisCO.PrimaryRR.IsSameRoutingGroup(originRR) Then
                        ' Currently on a short line, but the destination owner isn't that short line or its class one.
                        d.Weight *= downweightBy
                    End If
                Else
                    ' Without allowSameRoutingGroup, the owner must be the exact origin railroad.
                    If thisCO.PrimaryRR IsNot originRR Then
                        ' Currently on the origin line, but the destination owner isn't that line.
                        d.Weight *= downweightBy
                    End If
                End If
            End If
        Next
        Return selectableDestinations
    End Function
    ''' <summary>
    ''' Down-weights, but doesn't eliminate, possible destinations whose owner's railroad is not the origin or owning RR - e.g. an NS car on CN track waiting for a home shop in Hamilton gets downweighted, because it's more likely to go home than to Hamilton.
    ''' </summary>
    ''' <param name="selectableDestinations">The existing selection.</param>
    ''' <param name="originRR">The originating railroad.</param>
    ''' <param name="owningRR">The railroad that owns the car.</param>
    ''' <param name="downweightBy">The amound by which to reduce the weight of foreign destinations.  0 eliminates them and puts all the weight on the original railroad, and higher numbers deemphasize foreign destinations.  Setting this to non 0 but very large (e.g. 1000) is basically setting it to `1/downweightBy`.</param>
    ''' <returns>The downweighted selection.</returns>
    Function DownweightNonOwnerOrOriginRRShops(selectableDestinations As WeightedItemCollection(Of HomeShopForRepairDestination), originRR As Railroad, owningRR As Railroad, downweightBy As Double) As WeightedItemCollection(Of HomeShopForRepairDestination)
        For Each d In selectableDestinations
            Dim thisDest As HomeShopForRepairDestination = d.Item
            Dim thisCO = GameData.CarOwnerLookup.GetCarOwner(thisDest.OwnerReportingMark)
            If thisCO IsNot Nothing Then
                ' A shop is reduced only if it is foreign to the origin and also not owned by the
                ' car's owning railroad. Home shops therefore keep their full weight.
                If (originRR.IsClassOne AndAlso thisCO.PrimaryRR IsNot originRR) OrElse (Not originRR.IsClassOne AndAlso Not thisCO.PrimaryRR.IsSameRoutingGroup(originRR)) Then ' Either if this is a Class 1 and the destination owner is different, or the origin is a shortline and NOT in the same group as the destination.
                    If owningRR IsNot thisCO.PrimaryRR Then ' Not home railroad
                        d.Weight *= downweightBy
                    End If
                End If
            End If
        Next
        Return selectableDestinations
    End Function
    Function DownweightForeignRRIMDestinations(selectableDestinations As WeightedItemCollection(Of CarDestination), originRR As Railroad, downweightBy As Double) As WeightedItemCollection(Of CarDestination)
        For Each d In selectableDestinations
            Dim thisDest As CarDestination = d.Item
            ' Exact railroad identity, which is stricter than the routing-group test in the other
            ' overloads.
            If originRR IsNot thisDest.Map.Railroad Then
                d.Weight *= downweightBy
            End If
        Next
        Return selectableDestinations
    End Function

    ''' <summary>
    ''' Removes any locations that are more than a given distance away from a given origin
    ''' </summary>
    ''' <param name="selectableDestinations">The possible selections and their weights</param>
    ''' <param name="origin">The map from which this item is being shipped</param>
    ''' <param name="maxDist">The maximum distance to cut off the possibles.  If the destination is further than this, it's out.</param>
    ''' <returns></returns>
    Function ForbidDistantDestinations(selectableDestinations As WeightedItemCollection(Of CarDestination), origin As MapData, maxDist As Double) As WeightedItemCollection(Of CarDestination)
        ' An infinite maxDist means no limit. Out-of-range items get weight 0 but stay in the
        ' collection.
        If Double.IsInfinity(maxDist) Then
            Return selectableDestinations
        End If
        For Each d In selectableDestinations
            Dim thisDest As CarDestination = d.Item
            Dim thisDist As Double = origin.GetDistanceTo(thisDest.Map)
            If thisDist > maxDist Then
                d.Weight = 0
            End If
        Next
        Return selectableDestinations
    End Function
    Function ForbidNearbyDestinations(selectableDestinations As WeightedItemCollection(Of CarDestination), origin As MapData, minDist As Double) As WeightedItemCollection(Of CarDestination)
        ' A minDist of 0 means no limit. The test is strict, so a destination exactly minDist away
        ' is kept.
        If minDist = 0 Then
            Return selectableDestinations
        End If
        For Each d In selectableDestinations
            Dim thisDest As CarDestination = d.Item
            Dim thisDist As Double = origin.GetDistanceTo(thisDest.Map)
            If thisDist < minDist Then
                d.Weight = 0
            End If
        Next
        Return selectableDestinations
    End Function

    ''' <summary>
    ''' Disallows non-home railroads from getting empties if they aren't running over home tracks.
    ''' </summary>
    ''' <param name="selectableDestinations">The destinations.  Those on a foreign line, owned by the same foreign line will be removed.</param>
    ''' <param name="originRR">The current location of the car.</param>
    ''' <param name="owningRR">The railroad of the car.</param>
    ''' <param name="downweightBy">The strictness of the downweight.</param>
    ''' <returns></returns>
    Function DownweightAnyRRExceptOwnerIfNotOnHomeRails(selectableDestinations As WeightedItemCollection(Of CarDestination), originRR As Railroad, owningRR As Railroad, downweightBy As Double) As WeightedItemCollection(Of CarDestination)
        ' On the owner's own shortline group nothing is changed.
        If originRR.IsSameShortlineGroup(owningRR) Then
            ' Home rail.  Don't downweight anything.
            Return selectableDestinations
        End If
        ' For a Class 1 owner, only destinations outside both the origin's and the owner's routing
        ' groups are reduced.
        If owningRR.IsClassOne Then
            ' Downweight all destinations on any foreign RR (as if it were a Class 1 aka "Home Railroad")
            For Each d In selectableDestinations
                Dim thisDest As CarDestination = d.Item
                If Not originRR.IsSameRoutingGroup(thisDest.Map.Railroad) AndAlso Not owningRR.IsSameRoutingGroup(thisDest.Map.Railroad) Then
                    d.Weight *= downweightBy
                End If
            Next
        Else
            ' Downweight anything not on the owning shortline, if they own a selectable destination.
            Dim anyOwnerDests = False
            ' This scan makes sure the owning shortline has at least one candidate before
            ' everything else is reduced. With downweightBy 0, this step then never zeroes every
            ' candidate on its own.
            For Each d In selectableDestinations
                Dim thisDest As CarDestination = d.Item
                If owningRR.IsSameShortlineGroup(thisDest.Map.Railroad) Then
                    anyOwnerDests = True
                End If
            Next
            If anyOwnerDests Then
                ' Downweight anything that's not owned by that shortline.
                For Each d In selectableDestinations
                    Dim thisDest As CarDestination = d.Item
                    If Not owningRR.IsSameShortlineGroup(thisDest.Map.Railroad) Then
                        d.Weight *= downweightBy
                    End If
                Next
            End If
        End If


        Return selectableDestinations
    End Function

    ''' <summary>
    ''' Keeps destinations in either the origin's or the owner's routing group. With downweightBy 0,
    ''' all others are removed by weight.
    ''' </summary>
    Function DownweightForeignRRDestinations(selectableDestinations As WeightedItemCollection(Of CarDestination), originRR As Railroad, owningRR As Railroad, downweightBy As Double) As WeightedItemCollection(Of CarDestination)
        For Each d In selectableDestinations
            Dim thisDest As CarDestination = d.Item
            If Not originRR.IsSameRoutingGroup(thisDest.Map.Railroad) AndAlso Not owningRR.IsSameRoutingGroup(thisDest.Map.Railroad) Then
                d.Weight *= downweightBy
            End If
        Next
        Return selectableDestinations
    End Function

End Module
