' Holds every car destination keyed by DestinationID and decides where cars go.
' PopulateDestinations must run first. It builds one destination per numbered siding, one merged
' destination per map for its siding-0 industry entries and one whole-map destination per map. It
' then links same-numbered sidings within parent/child map families, and all Mexico interchange
' destinations, as mutual alternatives, and adds the fixed unassigned, buffer and spacer entries.
' Every AddCarDestination call drops the cached load/unload list, which is rebuilt on its next
' read. Selection methods weight candidates by parent car type and load state, and random siding
' picks are remembered per car type, load state, origin and target map.
Imports Newtonsoft.Json

''' <summary>
''' Opt-in serialization writes only CarDestinations to JSON, so the cached list and the remembered
''' random siding picks start empty after deserialization.
''' </summary>
<JsonObject(MemberSerialization.OptIn)>
Public Class CarDestinationManager
   ''' <summary>
   ''' Siding numbers on the unassigned map for the buffer and spacer entries that
   ''' PopulateDestinations adds last.
   ''' </summary>
   Private Const BUFFER_CAR_SIDING_NUMBER As Integer = 1
   Private Const SPACER_CAR_SIDING_NUMBER As Integer = 2

   <JsonProperty>
   Public ReadOnly Property CarDestinations As New Dictionary(Of DestinationID, CarDestination)
   Private _LoadOrUnloadDestinations As List(Of LoadOrUnloadDestination)
   ''' <summary>
   ''' Lets TryGetDestinationAnySiding give later cars with the same car type, load state, origin
   ''' and target map the siding picked earlier.
   ''' </summary>
   Private randomSidingAssignments As New Dictionary(Of RandomSidingAssignmentMatch, Integer)


   ''' <summary>
   ''' Like the buffer and spacer getters below, this indexes the dictionary directly, so it throws
   ''' KeyNotFoundException until PopulateDestinations has added the entry.
   ''' </summary>
   Public ReadOnly Property UnassignedDestination As CarDestination
      Get
         Return CarDestinations(DestinationID.GetUnassignedDestinationID())
      End Get
   End Property
   Public ReadOnly Property BufferCarDestination As CarDestination
      Get
         Dim id As New DestinationID With {
            .MapID = MapID.GetUnassignedMapID,
            .SidingNumber = BUFFER_CAR_SIDING_NUMBER
         }
         Return CarDestinations(id)
      End Get
   End Property
   Public ReadOnly Property SpacerCarDestination As CarDestination
      Get
         Dim id As New DestinationID With {
            .MapID = MapID.GetUnassignedMapID,
            .SidingNumber = SPACER_CAR_SIDING_NUMBER
         }
         Return CarDestinations(id)
      End Get
   End Property
   ''' <summary>
   ''' Lazily built, and only correct because AddCarDestination resets it whenever the dictionary
   ''' changes.
   ''' </summary>
   Public ReadOnly Property LoadOrUnloadDestinations As IEnumerable(Of LoadOrUnloadDestination)
      Get
         If _LoadOrUnloadDestinations Is Nothing Then
            PrecalculateLoadOrUnloadDestinations()
         End If
         Return _LoadOrUnloadDestinations
      End Get
   End Property
   Private Sub PrecalculateLoadOrUnloadDestinations()
      ' Keeps only SpecificSidingDestination entries, and the Cast needs each of them to be a
      ' LoadOrUnloadDestination.
      _LoadOrUnloadDestinations = CarDestinations.Values _
                                 .Where(Function(dest) TypeOf dest Is SpecificSidingDestination) _
                                 .Cast(Of LoadOrUnloadDestination) _
                                 .ToList
   End Sub
   Private Sub ClearCachedDestinations()
      _LoadOrUnloadDestinations = Nothing
   End Sub
   ''' <summary>
   ''' A duplicate ID throws instead of replacing the entry, so each ID maps to one destination.
   ''' </summary>
   Public Sub AddCarDestination(dest As CarDestination)
      If CarDestinations.ContainsKey(dest.ID) Then
         Throw New Exception("Destination ID being overwritten: " & dest.ID.MapID & "-" & dest.ID.SidingNumber)
      End If

      CarDestinations(dest.ID) = dest
      ClearCachedDestinations()
   End Sub
   Public Sub PopulateDestinations()
      'Add specific sidings
      Dim mapIDs As New HashSet(Of MapID)
      For Each map As MapData In GameData.AllMaps
         mapIDs.Add(map.ID)
      Next
      mapIDs.Remove(MapID.GetNullMapID())
      mapIDs.Remove(MapID.GetUnassignedMapID())

      Dim specificSidingDestsByMap As New Dictionary(Of MapID, Dictionary(Of Integer, CarDestination))
      Dim mexicoInterchangeDests As New List(Of LoadOrUnloadDestination)

      For Each currentMapID As MapID In mapIDs
         Dim map = GameData.Maps(currentMapID)

         Dim industrySidingsToMerge As New List(Of SidingData)
         ' A map counts as a Mexico interchange only when its name contains both words.
         Dim isMexicoInterchangeMap As Boolean = map.Name.Contains("Mexico") AndAlso map.Name.Contains("Interchange")

         specificSidingDestsByMap(currentMapID) = New Dictionary(Of Integer, CarDestination)
         For Each siding In map.SidingData
            ' Siding number 0 marks an industry entry. All such entries on a map are merged into
            ' one destination instead of each getting its own.
            If siding.Number = 0 Then
               industrySidingsToMerge.Add(siding)
            Else
               'Add specific siding destination
               Dim dest As CarDestination = siding.ToCarDestination(map)
               AddCarDestination(dest)
               If isMexicoInterchangeMap Then
                  mexicoInterchangeDests.Add(dest)
               End If
               ' Only positive numbers enter the per-map lookup used for family alternatives, so
               ' negative-numbered sidings become destinations but are never linked.
               If siding.Number > 0 Then
                  specificSidingDestsByMap(currentMapID)(siding.Number) = dest
               End If
            End If
         Next

         If industrySidingsToMerge.Count > 0 Then
            ' The merged destination takes siding number 0, the industry name and the routing
            ' groups from the first entry only. Its masks start at 0 and are built by OR below;
            ' for example, load masks 1 and 4 give 5.
            Dim firstSiding As IndustrySidingData = industrySidingsToMerge(0)
            Dim newIndDest As New MultiWeightSpecificSidingDestination With {
               .Map = map,
               .SidingNumber = firstSiding.Number,
               .LoadMask = 0,
               .UnloadMask = 0,
               .IndustryName = firstSiding.IndustryName,
               .CarRoutingGroups = firstSiding.ParseCarRoutingGroups
            }

            For Each indSiding As IndustrySidingData In industrySidingsToMerge
               newIndDest.LoadMask = newIndDest.LoadMask Or indSiding.LoadMask
               newIndDest.UnloadMask = newIndDest.UnloadMask Or indSiding.UnloadMask

               ' Child car types are skipped, matching GetDestinationsWithWeights, which reads
               ' weights by parent type. A type gets a weight from every merged entry whose mask
               ' shares a bit with its BitMask, in list order.
               For Each ct As CarType In GameData.CarTypes.Values
                  If ct.IsChildCarType Then
                     Continue For
                  End If

                  If ct.BitMask And indSiding.LoadMask Then
                     newIndDest.SetWeight(indSiding.Weight, ct, True)
                  End If
                  If ct.BitMask And indSiding.UnloadMask Then
                     newIndDest.SetWeight(indSiding.Weight, ct, False)
                  End If
               Next
            Next
            AddCarDestination(newIndDest)
            If isMexicoInterchangeMap Then
               mexicoInterchangeDests.Add(newIndDest)
            End If
         End If

         'Add "whole map" destination
         Dim wholeMapDest As New WholeMapCarDestination With {
            .Map = map,
            .SidingNumber = -1
         }
         ' Siding -1 is also the default siding of TryGetDestination, so a lookup by map alone
         ' finds this entry.
         AddCarDestination(wholeMapDest)
      Next

      ' Linking waits until every map's lookup exists, because a family's members can appear
      ' anywhere in the map set.
      SetUpAlternativeDestinations(specificSidingDestsByMap)
      SetUpMexicoInterchangeAlternatives(mexicoInterchangeDests)

      AddCarDestination(New SpecificSidingDestination With {
         .Map = GameData.Maps(GameData.UNASSIGNED_MAP_ID),
         .SidingNumber = 0
      })
      AddCarDestination(New WholeMapCarDestination With {
         .Map = GameData.Maps(GameData.UNASSIGNED_MAP_ID),
         .SidingNumber = -1
      })
      AddCarDestination(New BufferCarDestination With {
         .Map = GameData.Maps(GameData.UNASSIGNED_MAP_ID),
         .SidingNumber = BUFFER_CAR_SIDING_NUMBER
      })
      AddCarDestination(New SpacerCarDestination With {
         .Map = GameData.Maps(GameData.UNASSIGNED_MAP_ID),
         .SidingNumber = SPACER_CAR_SIDING_NUMBER
      })
   End Sub
   ''' <summary>
   ''' For each parent map with children, links every pair of same-numbered sidings in the family,
   ''' both ways. Example: siding 3 on the parent and on two children gives three destinations and
   ''' the pairs (0,1), (0,2) and (1,2), so each destination receives two alternatives.
   ''' </summary>
   Private Sub SetUpAlternativeDestinations(specificSidingDestsByMap As Dictionary(Of MapID, Dictionary(Of Integer, CarDestination)))
      For Each parent As MapData In GameData.AllMaps
         If parent.ID.IsUnassignedMapID Then
            Continue For
         ElseIf parent.IsParentOrChild <> ParentChildState.Parent Then
            Continue For
         ElseIf Not parent.HasChildren Then
            Continue For
         End If

         ' Every family member's ID must be a key in the lookup, or the indexer below throws.
         Dim family As List(Of MapData) = parent.ChildMaps
         family.Add(parent)

         Dim familyDests As New List(Of CarDestination)
         ' Only siding numbers 1 to 100 are considered.
         For sidingNumber As Integer = 1 To 100
            familyDests.Clear()
            For Each map As MapData In family
               If Not specificSidingDestsByMap(map.ID).ContainsKey(sidingNumber) Then
                  Continue For
               End If
               familyDests.Add(specificSidingDestsByMap(map.ID)(sidingNumber))
            Next

            If familyDests.Count < 2 Then
               Continue For
            End If

            For i As Integer = 0 To familyDests.Count - 2
               For j As Integer = i + 1 To familyDests.Count - 1
                  If i = j Then
                     Continue For
                  End If

                  Dim destA As CarDestination = familyDests(i)
                  Dim destB As CarDestination = familyDests(j)
                  destA.AddAlternativeDestination(destB)
                  destB.AddAlternativeDestination(destA)
               Next
            Next
         Next
      Next
   End Sub
   ''' <summary>
   ''' Links every pair among all Mexico interchange destinations, across maps and within one map,
   ''' merged industry destinations included. With n entries, each destination is given n-1
   ''' alternatives.
   ''' </summary>
   Private Sub SetUpMexicoInterchangeAlternatives(mexicoInterchangeDests As List(Of LoadOrUnloadDestination))
      For i As Integer = 0 To mexicoInterchangeDests.Count - 2
         For j As Integer = i + 1 To mexicoInterchangeDests.Count - 1
            Dim destA As LoadOrUnloadDestination = mexicoInterchangeDests(i)
            Dim destB As LoadOrUnloadDestination = mexicoInterchangeDests(j)
            destA.AddAlternativeDestination(destB)
            destB.AddAlternativeDestination(destA)
         Next
      Next
   End Sub
   Public Function DestinationExists(id As DestinationID) As Boolean
      Return CarDestinations.ContainsKey(id)
   End Function
   ''' <summary>
   ''' Returns UnassignedDestination instead of throwing for an unknown ID.
   ''' </summary>
   Public Function TryGetDestination(mapId As MapID, Optional sidingNumber As Integer = -1) As CarDestination
      Dim id As New DestinationID With {
         .MapID = mapId,
         .SidingNumber = sidingNumber
      }

      If DestinationExists(id) Then
         Return CarDestinations(id)
      Else
         Return UnassignedDestination
      End If
   End Function
   Public Function TryGetDestination(dest As CarDestination, sidingNumber As Integer) As CarDestination
      Return TryGetDestination(dest.Map.ID, sidingNumber)
   End Function
   Public Function TryGetDestination(map As MapData) As CarDestination
      Return TryGetDestination(map.ID, -1)
   End Function

   ''' <summary>
   ''' Overwrites any earlier pick for the same key, so the latest choice wins.
   ''' </summary>
   Private Sub SaveRandomSidingAssignment(ct As CarType, isLoaded As Boolean, origin As CarDestination, destination As MapID, sidingNumber As Integer)
      Dim m As New RandomSidingAssignmentMatch With {
         .ct = ct,
         .isLoaded = isLoaded,
         .origin = origin,
         .destination = destination
      }

      randomSidingAssignments(m) = sidingNumber
   End Sub
   ''' <summary>
   ''' Returns -1 when nothing was saved, which the caller treats the same as no siding requested.
   ''' </summary>
   Private Function GetSavedRandomSidingAssignment(ct As CarType, isLoaded As Boolean, origin As CarDestination, destination As MapID) As Integer
      Dim m As New RandomSidingAssignmentMatch With {
         .ct = ct,
         .isLoaded = isLoaded,
         .origin = origin,
         .destination = destination
      }

      If randomSidingAssignments.TryGetValue(m, Nothing) = True Then
         Return randomSidingAssignments(m)
      Else
         Return -1
      End If
   End Function
   ''' <summary>
   ''' Resolves a target map to one siding for veh. An unassigned map gives the unassigned
   ''' destination. For a Car, a siding of 0 or less is replaced by the saved pick, or -1 if there
   ''' is none. A siding of 0 or more is used if it is assigned and accepts veh. Otherwise an
   ''' accepting destination on the map is drawn by weight and, for cars, saved. Example: an empty
   ''' car with no saved pick draws siding 4, and the next empty car of that type, origin and map
   ''' gets siding 4 again while it still accepts.
   ''' </summary>
   Public Function TryGetDestinationAnySiding(id As MapID, veh As Vehicle, Optional sidingNumber As Integer = -1) As CarDestination
      If id.IsUnassignedMapID Then
         Return UnassignedDestination
      End If

      If sidingNumber <= 0 Then
         If TypeOf veh Is Car Then
            Dim c As Car = veh
            Dim origin As CarDestination
            ' The origin in the key is the last load location when loaded and the last unload
            ' location when empty, the same rule used when saving below.
            If c.IsLoaded Then
               origin = c.LastLoadLocation
            Else
               origin = c.LastUnloadLocation
            End If
            sidingNumber = GetSavedRandomSidingAssignment(veh.CarType, veh.IsLoaded, origin, id)
         End If
      End If

      ' Non-Car vehicles skip the saved lookup, so an explicit 0 is tried as siding 0 for them.
      If sidingNumber >= 0 Then
         Dim dest As CarDestination = TryGetDestination(id, sidingNumber)
         If dest.IsAssigned Then
            If dest.CanAccept(veh) Then
               Return dest
            End If
         End If
      End If

      Dim possibleDests As New List(Of LoadOrUnloadDestination)
      For Each dest As LoadOrUnloadDestination In LoadOrUnloadDestinations.Where(Function(d) d.Map.ID = id)
         If dest.CanAccept(veh) Then
            possibleDests.Add(dest)
         End If
      Next

      ' No accepting siding on the map gives the unassigned destination and saves nothing.
      If possibleDests.Count = 0 Then
         Return UnassignedDestination
      End If

      ' Empty cars are weighted for loading and loaded cars for unloading.
      Dim selectedDest As CarDestination = SelectOneRandomDestination(possibleDests, veh.CarType, Not veh.IsLoaded)

      If TypeOf veh Is Car Then
         Dim c As Car = veh
         Dim origin As CarDestination
         If c.IsLoaded Then
            origin = c.LastLoadLocation
         Else
            origin = c.LastUnloadLocation
         End If
         SaveRandomSidingAssignment(c.CarType, c.IsLoaded, origin, id, selectedDest.SidingNumber)
      End If
      Return selectedDest
   End Function
   ''' <summary>
   ''' Collects every HomeShopForRepairDestination that accepts veh and weights it with its unload
   ''' weight, reduced by distance from location, then applies owner rules. An unknown reporting
   ''' mark leaves both owner flags False.
   ''' </summary>
   Public Function GetRandomShopDestination(veh As Vehicle, location As MapData, repairAssignment As RepairAssignment) As CarDestination
      Dim shopDests As IEnumerable(Of HomeShopForRepairDestination) = CarDestinations.Values _
                                                                     .Where(Function(dest) TypeOf dest Is HomeShopForRepairDestination AndAlso dest.CanAccept(veh)) _
                                                                     .Cast(Of HomeShopForRepairDestination)
      If shopDests.Count = 0 Then
         Return UnassignedDestination
      End If

      Dim possibleDests As WeightedItemCollection(Of HomeShopForRepairDestination) = GetDestinationsWithWeights(shopDests, veh.CarType, False)

      possibleDests = CarRouterHelpers.DownweightDistantDestinations(possibleDests, location, repairAssignment.ShopDistanceFalloff, repairAssignment.ShopDistanceFalloffExponent)

      Dim coo As CarOwner = GameData.CarOwnerLookup.GetCarOwner(veh.ReportingMark)
      Dim carOwnerHasLocalPlant As Boolean = (coo IsNot Nothing) AndAlso (coo.PrimaryRR.IsClassOne)
      Dim carIsPoolRouted As Boolean = (coo IsNot Nothing) AndAlso (coo.RoutingType = RoutingType.Pool)
      ' When owner shops are required, a class-one owner uses DownweightForeignRRShops against its
      ' primary railroad with 0. A non-pool car without one uses DownweightRailroadShops with 0,
      ' and a pool-routed car without one gets no owner adjustment.
      If repairAssignment.AllowNonOwnerShop = False Then
         If carOwnerHasLocalPlant = True Then
            possibleDests = CarRouterHelpers.DownweightForeignRRShops(possibleDests, coo.PrimaryRR, 0, False)
         ElseIf carOwnerHasLocalPlant = False AndAlso carIsPoolRouted = False Then
            possibleDests = CarRouterHelpers.DownweightRailroadShops(possibleDests, 0)
         End If
      Else
         ' When non-owner shops are allowed, a class-one owner is compared against both the
         ' location's railroad and its own. Others are compared against the location's railroad,
         ' and non-pool cars also get DownweightRailroadShops with 0.2 rather than 0.
         If carOwnerHasLocalPlant = True Then
            possibleDests = CarRouterHelpers.DownweightNonOwnerOrOriginRRShops(possibleDests, location.Railroad, coo.PrimaryRR, 0)
         Else
            possibleDests = CarRouterHelpers.DownweightForeignRRShops(possibleDests, location.Railroad, 0, True)
            If carIsPoolRouted = False Then
               possibleDests = CarRouterHelpers.DownweightRailroadShops(possibleDests, 0.2)
            End If
         End If
      End If

      Return possibleDests.SelectOne
   End Function

   ''' <summary>
   ''' Builds n copies of the one destination and reuses the pairwise overload.
   ''' </summary>
   Public Shared Sub SetNewDestinations(cars As IEnumerable(Of Car), destination As CarDestination)
      Dim n As Integer = cars.Count
      Dim dests(0 To n - 1) As CarDestination
      For i As Integer = 0 To n - 1
         dests(i) = destination
      Next

      SetNewDestinations(cars, dests)
   End Sub
   ''' <summary>
   ''' Pairs cars and destinations by position, and any count mismatch throws.
   ''' </summary>
   Public Shared Sub SetNewDestinations(cars As IEnumerable(Of Car), destinations As IEnumerable(Of CarDestination))
      If cars.Count <> destinations.Count Then
         Throw New Exception("Too few destinations were provided")
      End If

      For i As Integer = 0 To cars.Count - 1
         cars(i).Destination = destinations(i)
      Next
   End Sub
   Public Shared Function SelectOneRandomDestination(selectableDestinations As IEnumerable(Of CarDestination), ct As CarType, load As Boolean) As CarDestination
      Return SelectOneRandomDestination(GetDestinationsWithWeights(selectableDestinations, ct, load))
   End Function
   ''' <summary>
   ''' An empty collection yields the global manager's unassigned destination rather than calling
   ''' SelectOne.
   ''' </summary>
   Public Shared Function SelectOneRandomDestination(selectableDestinations As WeightedItemCollection(Of CarDestination)) As CarDestination
      If selectableDestinations.Count = 0 Then
         Return GameData.CarDestinations.UnassignedDestination
      Else
         Return selectableDestinations.SelectOne
      End If
   End Function
   ''' <summary>
   ''' With nothing to choose from, returns count copies of the unassigned destination, so callers
   ''' still get one entry per car.
   ''' </summary>
   Public Shared Function SelectManyRandomDestinations(count As Integer, selectableDestinations As WeightedItemCollection(Of CarDestination)) As IEnumerable(Of CarDestination)
      If selectableDestinations.Count = 0 Then
         Dim destList As New List(Of CarDestination)(count)
         For i As Integer = 0 To count - 1
            destList.Add(GameData.CarDestinations.UnassignedDestination)
         Next
         Return destList
      Else
         Return selectableDestinations.SelectMany(count)
      End If
   End Function
   ''' <summary>
   ''' Damaged or home-for-repair cars get an empty collection, which SelectOneRandomDestination
   ''' turns into the unassigned destination. Other candidates must pass IsValidDestination and the
   ''' optional filter. Loaded cars also lose any pair that has a better-placed alternative.
   ''' </summary>
   Public Function GetSelectableDestinations(c As Car, origin As CarDestination, Optional filter As CarDestinationFilter = Nothing) As WeightedItemCollection(Of CarDestination)
      If c.IsDamaged = True Or c.IsHomeForRepair Then
         Return New WeightedItemCollection(Of CarDestination)
      End If

      Dim dests As IEnumerable(Of CarDestination) = LoadOrUnloadDestinations.Where(Function(d) IsValidDestination(d, origin, c, c.IsLoaded))

      If filter IsNot Nothing Then
         dests = filter.FilterDestinations(dests)
      End If

      If c.IsLoaded Then
         dests = dests.Where(Function(d As LoadOrUnloadDestination) DoesExactlyMatchingAlternativeExist(origin, d) = False)
      End If

      Return GetDestinationsWithWeights(dests, c.CarType, Not c.IsLoaded)
   End Function

   ''' <summary>
   ''' Weights are read by parent type, so child types share their parent's weights.
   ''' </summary>
   Private Shared Function GetDestinationsWithWeights(Of T As {CarDestination})(destinations As IEnumerable(Of T), ct As CarType, load As Boolean) As WeightedItemCollection(Of T)
      Dim newList As New WeightedItemCollection(Of T)
      For Each dest As T In destinations
         newList.Add(dest, dest.GetWeight(ct.ParentType, load))
      Next
      Return newList
   End Function
   ''' <summary>
   ''' Keeps dest when it has no alternatives or shares origin's railroad. An alternative on
   ''' origin's railroad is returned at once. Otherwise the last one in origin's routing group is
   ''' used, but only if dest is outside that group. Example: origin on A and dest on B outside A's
   ''' group, with alternatives on C (in A's group) and D (not), gives C.
   ''' </summary>
   Public Shared Function GetBestAlternativeDestination(origin As CarDestination, dest As CarDestination) As CarDestination
      If dest.AlternativeDestinations.Count = 0 Then
         Return dest
      End If

      Dim origRR As Railroad = origin.Map.Railroad
      Dim destRR As Railroad = dest.Map.Railroad
      If origRR = destRR Then
         'Origin and destination are on the same RR. Don't bother searching for an alternative.
         Return dest
      End If

      Dim bestAlternative As CarDestination = Nothing
      If origRR <> destRR Then
         For Each d As CarDestination In dest.AlternativeDestinations
            If d.Map.Railroad = origRR Then
               'Best possible solution is an alternative destination on the same RR as the origin. Go with that.
               Return d
            ElseIf d.Map.Railroad.IsSameRoutingGroup(origRR) Then
               bestAlternative = d
            End If
         Next
      End If

      If bestAlternative IsNot Nothing Then
         If Not dest.Map.Railroad.IsSameRoutingGroup(origRR) Then
            'The best possible alternative is on the same owner/routing group. Go with that.
            Return bestAlternative
         End If
      End If

      Return dest
   End Function
   ''' <summary>
   ''' Swaps the arguments, so it searches origin's alternatives for one on dest's railroad.
   ''' </summary>
   Public Shared Function GetBestAlternativeOrigin(origin As CarDestination, dest As CarDestination) As CarDestination
      Return GetBestAlternativeDestination(dest, origin)
   End Function
   ''' <summary>
   ''' True when either end would be replaced by a better-placed alternative. Loaded moves are
   ''' rejected in that case.
   ''' </summary>
   Public Shared Function DoesExactlyMatchingAlternativeExist(origin As CarDestination, dest As CarDestination) As Boolean
      If GetBestAlternativeDestination(origin, dest) <> dest Then
         Return True
      End If
      If GetBestAlternativeOrigin(origin, dest) <> origin Then
         Return True
      End If

      Return False
   End Function

   ''' <summary>
   ''' Unlike TryGetDestination, this throws KeyNotFoundException for an unknown ID.
   ''' </summary>
   Default Public ReadOnly Property Item(id As DestinationID) As CarDestination
      Get
         Return CarDestinations(id)
      End Get
   End Property

   ''' <summary>
   ''' As a structure it compares by all four field values, so every field must match for a saved
   ''' pick to be found.
   ''' </summary>
   Public Structure RandomSidingAssignmentMatch
      Public ct As CarType
      Public isLoaded As Boolean
      Public origin As CarDestination
      Public destination As MapID
   End Structure
End Class
