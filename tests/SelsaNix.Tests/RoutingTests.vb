Imports ElroBex

''' <summary>
''' Car routing on load and unload, run against a few hand-built maps and sidings in place of the
''' game's destinations.
''' </summary>
Public Class RoutingTests

    <Fact>
    Public Sub ACarWithNoRouteForItsLoadStaysEmptyAtItsSiding()
        WithOwnDestinations(
            Sub()
                Dim map As New MapData With {.ID = MapID.FromInt(9880), .DisableRepairGeneration = True}
                Dim siding = AddSiding(map, 1, 0)
                ' No siding anywhere unloads this type, so the router finds no destination for the load.
                Dim car As New Car With {.CarType = New CarType With {.BitMask = 1, .PrivateOwnerCarRouter = New FreeCarRouter},
                                         .PoolAssignment = PoolAssignment.GetUnassigned, .Destination = siding}
                Assert.False(car.LoadCar(1))
                Assert.False(car.IsLoaded)
                Assert.Equal(map.ID, car.Destination.Map.ID)
            End Sub)
    End Sub

    <Fact>
    Public Sub APoolWhoseMapHasNoSidingForTheCarIsDroppedForNormalRouting()
        WithOwnDestinations(
            Sub()
                Dim origin As New MapData With {.ID = MapID.FromInt(9881), .Railroad = New Railroad}
                Dim poolMap As New MapData With {.ID = MapID.FromInt(9882), .LoadMask = 1}
                Dim loadSiding = AddSiding(origin, 1, 0)
                ' The pool's map says it loads this type, but its only siding just unloads it.
                Dim unloadSiding = AddSiding(poolMap, 0, 1)
                Dim car As New Car With {.CarType = New CarType With {.BitMask = 1}, .LastLoadLocation = loadSiding,
                                         .IsLoaded = True, .Destination = unloadSiding}
                car.IsLoaded = False
                Assert.All(New ICarRouter() {New FreeCarRouter, New PreferOriginCarRouter, New PreferOriginAreaCarRouter},
                    Sub(router)
                        car.PoolAssignment = New PoolAssignment With {.Destination = New WholeMapCarDestination With {.Map = poolMap}, .PoolType = PoolType.ShipperPool}
                        Assert.Equal(origin.ID, router.RouteCarOnUnload(car).Map.ID)
                        Assert.False(car.PoolAssignment.IsAssigned)
                    End Sub)
            End Sub)
    End Sub

    ''' <summary>
    ''' Runs the test with its own maps and destinations (only the unassigned ones to start), then
    ''' puts the game's back.
    ''' </summary>
    Private Shared Sub WithOwnDestinations(ByVal test As Action)
        Dim maps = GameData.Maps, destinations = GameData.CarDestinations
        GameData.Maps = New Dictionary(Of Integer, MapData) From {{1000, New MapData With {.ID = MapID.GetUnassignedMapID}}}
        GameData.CarDestinations = New CarDestinationManager()
        Try
            GameData.CarDestinations.AddCarDestination(New SpecificSidingDestination With {.Map = GameData.UnassignedMap})
            test()
        Finally
            GameData.Maps = maps
            GameData.CarDestinations = destinations
        End Try
    End Sub

    Private Shared Function AddSiding(ByVal map As MapData, ByVal loadMask As Long, ByVal unloadMask As Long) As SpecificSidingDestination
        Dim siding As New SpecificSidingDestination With {.Map = map, .SidingNumber = 1, .LoadMask = loadMask, .UnloadMask = unloadMask}
        GameData.CarDestinations.AddCarDestination(siding)
        Return siding
    End Function

End Class
