''' <summary>
''' Validates candidate destinations for a move from origin. IsValidDestination applies its
''' rejections in order and, for loaded cars only, ends with IMAutoCheck. IMAutoCheck limits
''' autorack and intermodal cars to the destinations configured for their origin yard, whenever such
''' a configuration exists.
''' </summary>
Public Module CarDestinations
   Public Function IMAutoCheck(destYardID As Integer, origYardID As Integer, cartype As CarType) As Boolean
      If destYardID = origYardID Then Return False ' make sure cars cant set the current yard as the destination
      If origYardID = MapID.UNASSIGNED_MAP_ID Then Return True ' car in train set destination anywhere 
      Dim autochecker As IMAutorackCarDestinationManager
      ' Autorack is checked before intermodal, so a type that is both uses the autorack
      ' configuration. Other types, and yards without a configuration, are unrestricted.
      If cartype.IsAutorackCar Then
         autochecker = GameData.AutorackDestinations
      ElseIf cartype.IsIMCar Then
         autochecker = GameData.IntermodalDestinations
      Else
         Return True
      End If

      If autochecker.DoesConfigExistForYard(origYardID) Then
         Return autochecker.GetAllowedDestinations(origYardID).Contains(destYardID)
      End If

      Return True
   End Function
   Public Function IsValidDestination(dest As CarDestination, origin As CarDestination, veh As Vehicle, isCarLoaded As Boolean) As Boolean
      If dest.IsUnassigned Then Return False
      If dest.Map.ID = origin.Map.ID Then Return False
      ' Loaded cars need a place that can unload them and empty cars one that can load them. Other
      ' destination kinds only need CanAccept.
      If TypeOf dest Is LoadOrUnloadDestination Then
         Dim loadOrUnloadDest As LoadOrUnloadDestination = dest
         If isCarLoaded AndAlso Not loadOrUnloadDest.CanUnload(veh) Then Return False
         If Not isCarLoaded AndAlso Not loadOrUnloadDest.CanLoad(veh) Then Return False
      ElseIf Not dest.CanAccept(veh) Then
         Return False
      End If
      If dest.Map.IsSelfOrChild(origin.Map.ParentOrSelf) Then Return False
      If origin.IsAlternativeDestination(dest) Then Return False

      If isCarLoaded Then
         If CarDestinationManager.DoesExactlyMatchingAlternativeExist(origin, dest) Then Return False
         Return IMAutoCheck(dest.Map.ID, origin.Map.ID, veh.CarType)
      End If

      Return True
   End Function
End Module
