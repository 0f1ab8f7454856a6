''' <summary>
''' Represents a train
''' </summary>
''' <remarks>A train consists of two or more cars, but not necessarily of a locomotive - when there is a locomotive, the train is said to be propelled by that locomotive</remarks>
Public NotInheritable Class Train
    Implements IEnumerable(Of Vehicle)

    ''' <summary>
    ''' Length of the "&lt;Blocks&gt;" marker. ExtractBlockData and ExtractTrainDescriptionOnly use
    ''' it to skip past the marker when slicing a description string.
    ''' </summary>
    Private Const BLOCKS_STRING_LENGTH As Integer = 8

    ''' <summary>
    ''' Creates an empty train. FirstVehicle and LastVehicle stay Nothing and every count stays zero
    ''' until AddVehicleFront or AddVehicleRear adds a vehicle and refreshes the cached contents.
    ''' </summary>
    Public Sub New()
    End Sub

    ''' <summary>
    ''' Builds a train around an already ordered run of vehicles, as SplitTrainAtIndex does for the
    ''' split-off half. AddRange copies the references into this train's own list, so later changes
    ''' to the caller's list do not reorder this train.
    ''' </summary>
    Public Sub New(ByVal vehicles As List(Of Vehicle))
        _Vehicles.AddRange(vehicles)
        For Each veh In _Vehicles
            veh.Train = Me
        Next
        'If multiple vehicles were added to the train, then they have already been coupled. 
        'However if there's only one, some other train probably just split off of this one.
        If vehicles.Count = 1 Then
            vehicles(0).IsReversedInTrain = vehicles(0).IsAxle1MovingTowardsAxle2 'set it 
        End If
        ' Runs last so that the counts, IsIMCrane and the first and last vehicles all reflect the
        ' vehicles just added.
        UpdateTrainContents()
    End Sub

    ''' <summary>
    ''' Deep-copies the train. MemberwiseClone copies the settings and shares reference fields such
    ''' as the TSAR route and the last-coupling data. Each vehicle is then recreated, and its
    ''' coupling references are remapped onto the new vehicles, so the copy's couplings never point
    ''' at the original cars.
    ''' </summary>
    Public Function CopyTrain() As Train
        Dim newTrain As Train = DirectCast(Me.MemberwiseClone(), Train)
        ' Without this, the clone would share the original's vehicle list.
        newTrain._Vehicles = New List(Of Vehicle)
        ' Lookups use each original neighbour's ID. Each copy's ID must therefore equal its
        ' original's ID by the time it is stored. A coupled neighbour outside this train has no
        ' entry, and the lookup throws KeyNotFoundException.
        Dim originalVehToNewVeh As New Dictionary(Of Integer, Vehicle)
        Dim previousVehicle As Vehicle = Nothing
        For Each originalVehicle As Vehicle In Me._Vehicles
            Dim newVeh As Vehicle = VehicleUtilities.CreateVehicle(originalVehicle)
            newVeh.Train = newTrain
            originalVehicle.CopyPropertiesTo(newVeh, True)
            originalVehToNewVeh(newVeh.ID) = newVeh
            ' Links each copy with the copy made just before it, in list order. The first vehicle
            ' gets Nothing as its predecessor.
            VehicleUtilities.AddCarToArticCarset(newVeh, previousVehicle)
            newTrain._Vehicles.Add(newVeh)
            previousVehicle = newVeh
        Next
        ' A second pass is needed because a coupling target can only be resolved once every copy
        ' exists. Index i matches in both lists because both were filled in the same order.
        For i = 0 To _Vehicles.Count - 1
            Dim originalVehicle As Vehicle = _Vehicles(i)
            Dim newVehicle As Vehicle = newTrain._Vehicles(i)
            If Not IsNothing(originalVehicle.CarCoupledEnd1) Then
                newVehicle.CarCoupledEnd1 = originalVehToNewVeh(originalVehicle.CarCoupledEnd1.ID)
            End If
            If Not IsNothing(originalVehicle.CarCoupledEnd2) Then
                newVehicle.CarCoupledEnd2 = originalVehToNewVeh(originalVehicle.CarCoupledEnd2.ID)
            End If
        Next
        ' The cloned cached fields still refer to the original's first and last vehicles, so they
        ' must be recomputed from the new list.
        newTrain.UpdateTrainContents()
        Return newTrain
    End Function

    ''' <summary>
    ''' The = and &lt;&gt; operators compare only this value, so two trains with the same ID compare
    ''' equal whatever vehicles they hold.
    ''' </summary>
    Public Property ID As Integer = 0
    Private _Name As String = ""
    ''' <summary>
    ''' Once the setter has been used, Nothing, empty and whitespace-only names are all stored as
    ''' "Unknown". Before that, the field keeps its empty initial value.
    ''' </summary>
    Public Property Name As String
        Get
            Return _Name
        End Get
        Set(value As String)
            If String.IsNullOrWhiteSpace(value) Then
                _Name = "Unknown"
            Else
                _Name = value
            End If
        End Set
    End Property
    Public Property Description As String
    Public Property Creator As String = ""
    Public Property TSARAssigner As String = ""
    Public Property TSARAssignmentDateString As String = "0@00@00@00"
    ''' <summary>
    ''' "DataString" is the sentinel for having no TSAR route. The TSARID and TSARRoute setters keep
    ''' this field and _TSARRoute in step.
    ''' </summary>
    Private _TSARID As String = "DataString"
    Public Property TSARID As String
        Get
            Return _TSARID
        End Get
        Set(value As String)
            _TSARID = value
            ' Any other ID is looked up through TSARUtil.GetTSAR. Each setter writes the other
            ' property's backing field directly rather than the property, so the two setters never
            ' call each other.
            If value <> "DataString" Then
                _TSARRoute = TSARUtil.GetTSAR(value)
            Else
                _TSARRoute = Nothing
            End If
        End Set
    End Property
    Private _TSARRoute As TSARRoute = Nothing
    Public Property TSARRoute As TSARRoute
        Get
            Return _TSARRoute
        End Get
        Set(value As TSARRoute)
            _TSARRoute = value
            ' Assigning a route also stores its FullID, and assigning Nothing restores the
            ' sentinel. Through these setters, TSARID and TSARRoute therefore always describe the
            ' same route.
            If Not IsNothing(value) Then
                _TSARID = value.FullID
            Else
                _TSARID = "DataString"
            End If
        End Set
    End Property
    Public Property DidOriginateElsewhere As Boolean = False
    ''' <summary>
    ''' Stored front to rear in the train's own direction; display order may be the reverse (see
    ''' IsDisplayOrderReversed). Every change to this list must be followed by UpdateTrainContents,
    ''' because the counts and end vehicles are cached.
    ''' </summary>
    Private _Vehicles As New List(Of Vehicle)
    ''' <summary>
    ''' Cached by UpdateTrainContents, together with _LastVehicle. Both are Nothing while the train
    ''' is empty.
    ''' </summary>
    Private _FirstVehicle As Vehicle = Nothing
    Public ReadOnly Property FirstVehicle As Vehicle
        Get
            Return _FirstVehicle
        End Get
    End Property
    Private _LastVehicle As Vehicle = Nothing
    Public ReadOnly Property LastVehicle As Vehicle
        Get
            Return _LastVehicle
        End Get
    End Property
    Private _Speed As Single = 0
    Public Property Speed() As Single
        Get
            Return _Speed
        End Get
        Set(value As Single)
            ' A NaN speed is treated as a stop before clamping.
            If Single.IsNaN(value) = True Then
                value = 0
            End If

            'if the train starts, cancel all timed activities
            'timed activities cannot start if the train is already moving
            'As a result, if the player starts a train, all cars in the train will interrupt whatever 
            'they were doing and move off together
            If _Speed = 0 And value <> 0 Then
                CancelTimedActivities()
            End If
            ' Intermodal cranes are bounded to 0–10 and everything else to 0–60. Because the lower
            ' bound is 0, the direction of travel is never carried by the sign of the speed.
            If IsIMCrane Then
                _Speed = Clamp(value, 0, 10)
            Else
                _Speed = Clamp(value, 0, 60)
            End If
        End Set
    End Property
    Private _ThrottleSetting As Integer = 0
    Public Property ThrottleSetting As Integer
        Get
            Return _ThrottleSetting
        End Get
        Set(value As Integer)
            ' Crane throttles have notches 0–2 and others 0–8. Every change recomputes
            ' TargetSpeed, so moving the throttle alone changes the speed the train heads for.
            If IsIMCrane Then
                _ThrottleSetting = Clamp(value, 0, 2)
            Else
                _ThrottleSetting = Clamp(value, 0, 8)
            End If
            SetTargetSpeedFromThrottleBrake()
        End Set
    End Property
    Public Sub SetThrottleFromSpeed()
        ' Inverse of the 5-per-notch mapping in SetTargetSpeedFromThrottleBrake. A speed of 23
        ' gives CInt(4.6) = 5. CInt rounds halves to even, so 12.5 gives notch 2. The throttle
        ' setter then recomputes TargetSpeed.
        Me.ThrottleSetting = CInt(Me.Speed / 5)
    End Sub
    Private _BrakeSetting As Integer = 0
    Public Property BrakeSetting As Integer
        Get
            Return _BrakeSetting
        End Get
        Set(value As Integer)
            ' Any nonzero brake notch makes SetTargetSpeedFromThrottleBrake set the target to 0.
            _BrakeSetting = Clamp(value, 0, 8)
            SetTargetSpeedFromThrottleBrake()
        End Set
    End Property
    Private _TargetSpeed As Single = 0
    Public Property TargetSpeed As Single
        Get
            Return _TargetSpeed
        End Get
        Set(value As Single)
            If Single.IsNaN(value) Then
                value = 0
            End If
            ' The limits are 10 for a crane, 60 when every vehicle is on mainline track, and 40
            ' otherwise. IsAllMainline walks every vehicle on each set. So full throttle (target
            ' 60) on a siding ends up as 40.
            If IsIMCrane Then
                _TargetSpeed = Clamp(value, 0, 10)
            ElseIf Me.IsAllMainline Then
                _TargetSpeed = Clamp(value, 0, 60)
            Else
                _TargetSpeed = Clamp(value, 0, 40)
            End If
        End Set
    End Property
    Public ReadOnly Property ThrottleSliderPixelPosition As Integer
        Get
            ' Moves up from 89 by 6.75 per notch, rounded by CInt. Notch 0 gives 89, notch 1 gives
            ' 89 - 7 = 82, and notch 8 gives 89 - 54 = 35.
            Return 89 - CInt(ThrottleSetting * 6.75)
        End Get
    End Property
    Public ReadOnly Property BrakeSliderPixelPosition As Integer
        Get
            ' Uses the same scale as the throttle slider, driven by BrakeSetting instead.
            Return 89 - CInt(BrakeSetting * 6.75)
        End Get
    End Property
    Public Property SpeedModifier As Integer = 1
    Public Property IsTrainActive As Boolean = True
    Public Property TargetDistanceThisFrame As Single = 0.0F
    Public Property IsReverseRequested As Boolean = False
    Public Property IsDisplayOrderReversed As Boolean = False
    ''' <summary>
    ''' Set, together with LastCoupledBetween, when trains are joined. SplitTrainAtIndex reads both
    ''' to reapply the stored TSAR when that same coupling is undone, then clears them.
    ''' </summary>
    Public Property LastCoupledTSAR As TSARBackupEntry = Nothing
    Public Property LastCoupledBetween As Tuple(Of Vehicle, Vehicle) = Nothing

    ''' <summary>
    ''' Text after the last "&lt;Blocks&gt;" marker becomes Description, with each "~" turned back
    ''' into a line break. Text between the first two markers is returned as raw block data, or
    ''' Nothing when there is no pair of markers.
    ''' </summary>
    Public Function ParseDescriptionAndBlockData(ByVal value As String) As String
        Me.Description = ExtractTrainDescriptionOnly(value).Replace("~", Environment.NewLine)
        Return ExtractBlockData(value)
    End Function
    Public Function GetDescriptionAndBlockData() As String
        ' The inverse of ParseDescriptionAndBlockData: current blocks are serialized through
        ' BlockDataString and joined with Description.
        Return CreateTrainDescLine(BlockDataString, Description)
    End Function
    Public Function CreateTrainDescLine(ByVal blocksData As String, ByVal trainDescription As String) As String
        If IsNothing(blocksData) Then
            ' Line breaks become "~" so the result stays on one line. With block data the layout
            ' is "<Blocks>data<Blocks>description", and the replacement applies to the block data
            ' as well.
            Return String.Format("{0}", trainDescription).Replace(Environment.NewLine, "~")
        Else
            Return String.Format("<Blocks>{0}<Blocks>{1}", blocksData, trainDescription).Replace(Environment.NewLine, "~")
        End If
    End Function

    Public Shared Function ExtractBlockData(ByVal strdescription As String) As String
        'Contains <Blocks> in the first spot? If the spot exists, does it have a second?
        Dim ix As Integer = strdescription.IndexOf("<Blocks>")
        If ix = -1 Then Return Nothing
        ' The search starts one past the first marker so that marker is not found again. A lone
        ' marker yields Nothing.
        Dim ixEnd As Integer = strdescription.IndexOf("<Blocks>", ix + 1)
        If ixEnd = -1 Then Return Nothing
        ' Example: "<Blocks>XY<Blocks>desc" gives ix = 0 and ixEnd = 10. The substring starts at 8
        ' with length 10 - 0 - 8 = 2, so the result is "XY".
        Return strdescription.Substring(ix + BLOCKS_STRING_LENGTH, ixEnd - ix - BLOCKS_STRING_LENGTH)
    End Function
    Public Shared Function ExtractTrainDescriptionOnly(ByVal strdescription As String) As String
        'For historical reasons, we look for the last occurrance of a Block marker, and then return only text after that one.
        Dim ix As Integer = strdescription.LastIndexOf("<Blocks>")
        If ix = -1 Then
            Return strdescription
        End If
        ' With "<Blocks>XY<Blocks>desc" the result is "desc". A string with no marker is returned
        ' whole as the description.
        Return strdescription.Substring(ix + BLOCKS_STRING_LENGTH)
    End Function

    ''' <summary>
    ''' Inserts newVeh at index 0 and couples it to the old head. coupleAtEnd1 True means newVeh's
    ''' end 1 faces the train, so it is marked reversed. Only a lone crane can form a train:
    ''' coupling onto a crane, or adding a crane to a non-empty train, throws.
    ''' </summary>
    Public Sub AddVehicleFront(ByVal newVeh As Vehicle, ByVal coupleAtEnd1 As Boolean, Optional ByVal skipTrackCheck As Boolean = False)
        If IsIMCrane OrElse (_Vehicles.Count > 0 AndAlso TypeOf newVeh Is IntermodalCrane) Then Throw New Exception("Cannot couple a vehicle to an intermodal crane")
        Dim originalHead As Vehicle = Nothing
        If _Vehicles.Count > 0 Then originalHead = _Vehicles(0)
        _Vehicles.Insert(0, newVeh)
        newVeh.Train = Me
        ' Runs before the couplings are set, so FirstVehicle already returns newVeh when the
        ' direction check runs.
        UpdateTrainContents()
        If coupleAtEnd1 = False Then
            newVeh.IsReversedInTrain = False
            newVeh.CarCoupledEnd1 = Nothing
            newVeh.CarCoupledEnd2 = originalHead
        Else
            newVeh.IsReversedInTrain = True
            newVeh.CarCoupledEnd1 = originalHead
            newVeh.CarCoupledEnd2 = Nothing
        End If
        ' The first vehicle of an empty train has nothing to couple to and needs no direction
        ' check.
        If IsNothing(originalHead) Then Exit Sub
        ' The old head faces the new vehicle with its end 1 when not reversed, and with its end 2
        ' when reversed.
        If originalHead.IsReversedInTrain = False Then
            originalHead.CarCoupledEnd1 = newVeh
        Else
            originalHead.CarCoupledEnd2 = newVeh
        End If
        ' CheckVehicleDirectionsAgree uses both coupling references to decide which end of each
        ' vehicle touches the other. It must therefore run only after both references are set.
        If skipTrackCheck = False Then
            CheckVehicleDirectionsAgree(newVeh, originalHead)
        End If

    End Sub
    ''' <summary>
    ''' Mirror of AddVehicleFront at the tail. coupleAtEnd2 True means newVeh's end 2 faces the
    ''' train, so it is marked reversed. The old tail couples at its end 2 when not reversed, and at
    ''' its end 1 when reversed.
    ''' </summary>
    Public Sub AddVehicleRear(ByVal newVeh As Vehicle, ByVal coupleAtEnd2 As Boolean, Optional ByVal skipTrackCheck As Boolean = False)
        If IsIMCrane OrElse (_Vehicles.Count > 0 AndAlso TypeOf newVeh Is IntermodalCrane) Then Throw New Exception("Cannot couple a vehicle to an intermodal crane")
        Dim originalTail As Vehicle = Nothing
        If _Vehicles.Count > 0 Then originalTail = _Vehicles(_Vehicles.Count - 1)
        _Vehicles.Add(newVeh)
        newVeh.Train = Me
        UpdateTrainContents()
        If coupleAtEnd2 = False Then
            newVeh.IsReversedInTrain = False
            newVeh.CarCoupledEnd1 = originalTail
            newVeh.CarCoupledEnd2 = Nothing
        Else
            newVeh.IsReversedInTrain = True
            newVeh.CarCoupledEnd1 = Nothing
            newVeh.CarCoupledEnd2 = originalTail
        End If
        If IsNothing(originalTail) Then Exit Sub
        If originalTail.IsReversedInTrain = True Then
            originalTail.CarCoupledEnd1 = newVeh
        Else
            originalTail.CarCoupledEnd2 = newVeh
        End If
        If skipTrackCheck = False Then
            CheckVehicleDirectionsAgree(newVeh, originalTail)
        End If
    End Sub
    'When 2 cars are coupled, the direction of their axle movement should agree, otherwise the new car's flag gets toggled
    Private Sub CheckVehicleDirectionsAgree(ByVal veh1 As Vehicle, ByVal veh2 As Vehicle)
        ' For each vehicle, takes the track section and axle-direction flag of the end that
        ' touches the other vehicle.
        Dim ts1 As TrackSection
        Dim ts2 As TrackSection
        Dim isVeh1Dir1Forward As Boolean
        Dim isVeh2Dir1Forward As Boolean
        If veh1.CarCoupledEnd1 Is veh2 Then
            ts1 = veh1.TS1
            isVeh1Dir1Forward = veh1.IsAxle1DirForward
        Else
            ts1 = veh1.TS2
            isVeh1Dir1Forward = veh1.IsAxle2DirForward
        End If
        If veh2.CarCoupledEnd1 Is veh1 Then
            ts2 = veh2.TS1
            isVeh2Dir1Forward = veh2.IsAxle1DirForward
        Else
            ts2 = veh2.TS2
            isVeh2Dir1Forward = veh2.IsAxle2DirForward
        End If
        ' Nothing changes if either end has no section, or if the two sections differ and are not
        ' connected.
        If ts1 Is Nothing OrElse ts2 Is Nothing Then Exit Sub
        Dim areSectionsSameDirection As Boolean
        If ts1 Is ts2 Then
            areSectionsSameDirection = True
        ElseIf ts1.IsConnectedTo(ts2) = False Then
            Exit Sub
        ElseIf ts1.AreSectionsInSameDirection(ts2) Then
            areSectionsSameDirection = True
        Else
            areSectionsSameDirection = False
        End If
        'If movement was towards each other, that's bad.
        If areSectionsSameDirection <> (isVeh1Dir1Forward = isVeh2Dir1Forward) Then
            ' Only veh1 is adjusted; both callers pass the newly added vehicle as veh1. Its two
            ' axle flags and its reversed flag are all inverted together.
            veh1.IsAxle1DirForward = Not veh1.IsAxle1DirForward
            veh1.IsAxle2DirForward = Not veh1.IsAxle2DirForward
            veh1.IsReversedInTrain = Not veh1.IsReversedInTrain
        End If

    End Sub

    ''' <summary>
    ''' Vehicles 0..index form the front half and the rest form the rear half. For example, 5
    ''' vehicles split at index 1 give [0,1] and [2,3,4]. index must lie between 0 and Count - 2 so
    ''' that both halves are non-empty. keepFront chooses which half stays in this train.
    ''' </summary>
    Public Function SplitTrainAtIndex(ByVal index As Integer, ByVal keepFront As Boolean) As Train
        If _Vehicles.Count < 2 Then Throw New Exception("Cannot split train containing less than two cars")
        Dim vehiclesFirst As List(Of Vehicle) = _Vehicles.GetRange(0, index + 1)
        Dim vehiclesSecond As List(Of Vehicle) = _Vehicles.GetRange(index + 1, _Vehicles.Count - index - 1)
        Dim vehFirst As Vehicle = vehiclesFirst(vehiclesFirst.Count - 1)
        Dim vehSecond As Vehicle = vehiclesSecond(0)
        ' Only the reference on each side that points across the split is cleared. The vehicles'
        ' other couplings stay as they are.
        If vehFirst.CarCoupledEnd1 Is vehSecond Then
            vehFirst.CarCoupledEnd1 = Nothing
        ElseIf vehFirst.CarCoupledEnd2 Is vehSecond Then
            vehFirst.CarCoupledEnd2 = Nothing
        Else
            Throw New Exception("Attempted to uncouple car " & vehFirst.ID & " from car " & vehSecond.ID & ", but they are not coupled")
        End If

        If vehSecond.CarCoupledEnd1 Is vehFirst Then
            vehSecond.CarCoupledEnd1 = Nothing
        ElseIf vehSecond.CarCoupledEnd2 Is vehFirst Then
            vehSecond.CarCoupledEnd2 = Nothing
        Else
            Throw New Exception("Attempted to uncouple car " & vehSecond.ID & " from car " & vehFirst.ID & ", but they are not coupled")
        End If

        Dim newTrain As Train
        If keepFront Then
            _Vehicles = vehiclesFirst
            UpdateTrainContents()
            ' The constructor points each split-off vehicle's Train at the new train. The new
            ' train's ID is left at its default of 0.
            newTrain = New Train(vehiclesSecond)
        Else
            _Vehicles = vehiclesSecond
            UpdateTrainContents()
            newTrain = New Train(vehiclesFirst)
        End If

        'Copy train properties to the new train
        newTrain.Speed = Me.Speed
        ' Speed was copied just above. Because the new train starts at 0, copying a nonzero speed
        ' cancels the timed activities of the split-off vehicles.
        newTrain.TSARAssignmentDateString = Me.TSARAssignmentDateString
        newTrain.TSARAssigner = Me.TSARAssigner
        newTrain.Name = Me.Name
        ' TargetSpeed is copied first, but the throttle and brake setters below each recompute it.
        ' The final target therefore comes from the copied notches and the new train's own limits.
        newTrain.TargetSpeed = Me.TargetSpeed
        newTrain.SpeedModifier = Me.SpeedModifier
        newTrain.ThrottleSetting = Me.ThrottleSetting
        newTrain.BrakeSetting = Me.BrakeSetting
        newTrain.Description = Me.Description
        newTrain.Creator = Me.Creator
        ' Setting the route also sets TSARID, either to the route's FullID or to the sentinel.
        newTrain.TSARRoute = Me.TSARRoute

        'Uncouple TSARs: was this coupled to a train which includes one of the cars we just uncoupled?
        If Me.LastCoupledTSAR IsNot Nothing And Me.LastCoupledBetween IsNot Nothing Then
            Dim myTrain As Train
            Dim splitOffTrain As Train
            If keepFront Then
                myTrain = Me
                splitOffTrain = newTrain
            Else
                myTrain = newTrain
                splitOffTrain = Me
            End If
            ' myTrain always holds the front half and splitOffTrain the rear half. Item1 is the
            ' receiving train's vehicle from the merge. If it ends up in front, the rear half gets
            ' the stored TSAR; if the order is reversed, the front half gets it.
            If vehFirst Is LastCoupledBetween.Item1 And vehSecond Is LastCoupledBetween.Item2 Then
                LastCoupledTSAR.ApplyToTrain(splitOffTrain)
            ElseIf vehFirst Is LastCoupledBetween.Item2 And vehSecond Is LastCoupledBetween.Item1 Then
                LastCoupledTSAR.ApplyToTrain(myTrain)
            End If
        End If
        ' Cleared after every split, matched or not, so only the first split after a merge can
        ' reapply the TSAR.
        Me.LastCoupledTSAR = Nothing
        Me.LastCoupledBetween = Nothing
        Return newTrain
    End Function 'Splits the train into 2 new trains
    Public Function SplitTrainAtVehicle(ByVal veh As Vehicle, ByVal keepFront As Boolean) As Train
        ' Splits right after veh; keepFront works as in SplitTrainAtIndex. Throws if veh is not in
        ' this train.
        Dim index As Integer = _Vehicles.IndexOf(veh)
        If index = -1 Then Throw New Exception("Attempted to uncouple train " & ID & " at vehicle ID " & veh.ID & ", but it is not in this train")
        Return SplitTrainAtIndex(index, keepFront)
    End Function
    Public Function SplitTrainBetweenVehicles(ByVal vehRetain As Vehicle, ByVal vehRemove As Vehicle) As Train
        Dim indexRetain As Integer = _Vehicles.IndexOf(vehRetain)
        Dim indexRemove As Integer = _Vehicles.IndexOf(vehRemove)
        If indexRetain = -1 Then Throw New Exception("Attempted to uncouple train " & ID & " at vehicle ID " & vehRetain.ID & ", but it is not in this train")
        If indexRemove = -1 Then Throw New Exception("Attempted to uncouple train " & ID & " at vehicle ID " & vehRemove.ID & ", but it is not in this train")
        ' The split always falls right after the lower-indexed vehicle. This train keeps the side
        ' holding vehRetain, and the new train gets the side holding vehRemove. The two vehicles
        ' need not be adjacent.
        If indexRetain < indexRemove Then
            Return SplitTrainAtIndex(indexRetain, True)
        Else
            Return SplitTrainAtIndex(indexRemove, False)
        End If
    End Function
    Public Function IsVeh1First(ByVal veh1 As Vehicle, ByVal veh2 As Vehicle) As Boolean
        Dim index1 As Integer = _Vehicles.IndexOf(veh1)
        Dim index2 As Integer = _Vehicles.IndexOf(veh2)
        If index1 = -1 Then Throw New Exception("Attempted to search train " & ID & " for vehicle ID " & veh1.ID & ", but it is not in this train")
        If index2 = -1 Then Throw New Exception("Attempted to search train " & ID & " for vehicle ID " & veh2.ID & ", but it is not in this train")
        ' Compares positions in stored order, not display order.
        Return index1 < index2
    End Function
    ''' <summary>
    ''' Moves every vehicle of otherTrain into this train, appending at the rear when myVeh is the
    ''' last vehicle and inserting at the front otherwise. otherTrain's own list is not emptied
    ''' here.
    ''' </summary>
    Public Sub MergeWithTrain(ByVal otherTrain As Train, ByVal myVeh As Vehicle, ByVal otherVeh As Vehicle, ByVal coupleAtRearOwn As Boolean, ByVal coupleAtRearOther As Boolean)
        Dim goToRear As Boolean
        If NumVehicles = 1 Then
            ' A lone vehicle is both first and last, so its coupling end and orientation decide
            ' instead. Not reversed with coupleAtRearOwn True gives the rear. Reversed, that same
            ' end faces the front.
            goToRear = coupleAtRearOwn <> myVeh.IsReversedInTrain
        Else
            goToRear = myVeh Is LastVehicle
        End If
        Dim otherTrainFromFront As Boolean
        If otherTrain.NumVehicles = 1 Then
            otherTrainFromFront = coupleAtRearOther <> otherVeh.IsReversedInTrain
        Else
            otherTrainFromFront = otherVeh Is otherTrain.LastVehicle
        End If
        ' After this, iterating otherTrain always starts at otherVeh. Vehicles are therefore added
        ' starting from the one touching myVeh, and front insertion naturally reverses their
        ' order.
        If otherTrainFromFront = True Then otherTrain.ReverseTrain()

        Dim isFirstVeh As Boolean = True
        ' The incoming vehicles keep their BlockData only when both trains have the same TSAR ID,
        ' including both having the sentinel. Otherwise each incoming vehicle's BlockData is
        ' cleared.
        Dim transferBlock As Boolean = (Me.TSARID = otherTrain.TSARID)
        ' Item1 is always this train's vehicle; SplitTrainAtIndex relies on that order.
        Me.LastCoupledBetween = New Tuple(Of Vehicle, Vehicle)(myVeh, otherVeh)
        For Each veh As Vehicle In otherTrain
            veh.Train = Me
            Dim goToRearThisVehicle As Boolean = False
            If goToRear = True Then
                If isFirstVeh = True Then
                    ' For the first incoming vehicle, the coupling ends are taken from the
                    ' arguments. myVeh's reversed flag is also set so that its coupling end faces
                    ' outward.
                    myVeh.IsReversedInTrain = Not coupleAtRearOwn
                    goToRearThisVehicle = coupleAtRearOther
                Else
                    ' For later vehicles, the orientation is read from whether their end 2 is
                    ' coupled to the current last vehicle.
                    goToRearThisVehicle = (Me.LastVehicle Is veh.CarCoupledEnd2)
                End If
                AddVehicleRear(veh, goToRearThisVehicle) 'Reversal performed by AddVehicleRear
            Else
                If isFirstVeh = True Then
                    myVeh.IsReversedInTrain = coupleAtRearOwn
                    goToRearThisVehicle = Not coupleAtRearOther
                Else
                    goToRearThisVehicle = (Me.FirstVehicle Is veh.CarCoupledEnd1)
                End If
                ' Vehicles added at the front run opposite to their old train's direction. Their
                ' axle flags are inverted first, so the direction check in AddVehicleFront
                ' compares against the new direction.
                veh.IsAxle1DirForward = Not veh.IsAxle1DirForward
                veh.IsAxle2DirForward = Not veh.IsAxle2DirForward
                AddVehicleFront(veh, goToRearThisVehicle) 'Reversal performed by AddVehicleFront
            End If
            If transferBlock = False Then
                veh.BlockData = Nothing
            End If
            isFirstVeh = False
            ' Runs once per incoming vehicle and cancels the activities of every vehicle now in
            ' this train.
            Me.CancelTimedActivities()
        Next
    End Sub 'Transfers cars from another train to this one, or transfers a single vehicle
    ''' <summary>
    ''' Reverses the stored order and flips each vehicle's axle and reversed flags, so the train
    ''' travels the other way. The display flag is toggled as well, so DisplayVehicles still returns
    ''' the same sequence. Coupling references are per end and need no change.
    ''' </summary>
    Public Sub ReverseTrain()
        _Vehicles.Reverse()
        ReverseDisplayOrder()
        For Each veh In _Vehicles
            veh.IsAxle1DirForward = Not veh.IsAxle1DirForward
            veh.IsAxle2DirForward = Not veh.IsAxle2DirForward
            veh.IsReversedInTrain = Not veh.IsReversedInTrain
            veh.UncoupleTimeout = 0
        Next
        UpdateTrainContents()
    End Sub
    Public Sub ReverseDisplayOrder()
        Me.IsDisplayOrderReversed = Not Me.IsDisplayOrderReversed
    End Sub
    ''' <summary>
    ''' The While loop ends only if each Cancel removes its activity from OngoingTimedActivities;
    ''' otherwise it keeps cancelling the same first entry. For Each over Me enumerates _Vehicles.
    ''' </summary>
    Private Sub CancelTimedActivities()
        For Each veh As Vehicle In Me
            Dim activity As ITimedActivity
            While veh.OngoingTimedActivities.Count > 0
                activity = veh.OngoingTimedActivities(0)
                activity.Cancel()
            End While
        Next
    End Sub 'When switching cars into this train, or starting a train, stop all activities
    Public Sub HandleUnknownPoolAssignments()
        ' Cast(Of Car) expects every matching freight vehicle to be a Car; any other type would
        ' throw InvalidCastException.
        Dim lCarsUnknownPoolAssignment As List(Of Car) = _Vehicles.Where(Function(veh As Vehicle) veh.IsFreightCar AndAlso veh.PoolAssignment.Destination.IsAssigned AndAlso veh.PoolAssignment.IsUnknownPoolType).Cast(Of Car).ToList
        ' Groups by parent car type, pool destination map and car destination map. A group of 31
        ' or more becomes DedicatedService; a group of 30 or fewer becomes ShipperPool.
        For Each carData As IGrouping(Of Tuple(Of CarType, MapData, MapData), Car) In lCarsUnknownPoolAssignment.GroupBy(Function(c) New Tuple(Of CarType, MapData, MapData)(c.CarType.ParentType, c.PoolAssignment.Destination.Map, c.Destination.Map))
            Dim newPoolType As PoolType = PoolType.ShipperPool
            If carData.Count > 30 Then newPoolType = PoolType.DedicatedService
            For Each car As Car In carData
                car.PoolAssignment.PoolType = newPoolType
            Next
        Next
        'Handle cars assigned to "unknown schedule" or "unknown shipper" by either transferring to the pool or changing to unassigned
        'First, check if a case exists of the car having been picked up without a pool assignment
        If lCarsUnknownPoolAssignment.Count = 0 Then
            Dim lCarsUnassignedPoolAssignment As New List(Of Car)
            For Each veh In _Vehicles
                If veh.IsFreightCar AndAlso veh.PoolAssignment.IsUnknownPoolType AndAlso veh.PoolAssignment.Destination.IsUnassigned AndAlso (veh.Destination.Reassignable = True) Then
                    lCarsUnassignedPoolAssignment.Add(veh)
                End If
            Next
            ' Requires more than 40 freight cars that are reassignable, unassigned and of unknown
            ' pool type. All of them must share their parent type, destination map and last-load
            ' map.
            If lCarsUnassignedPoolAssignment.Count > 40 Then 'only assume this is going into a pool if there are LOTS of cars
                Dim commodity As Boolean = True
                Dim firstCar As Car = lCarsUnassignedPoolAssignment(0)
                For Each car As Car In lCarsUnassignedPoolAssignment
                    If car.CarType.ParentType <> firstCar.CarType.ParentType OrElse car.Destination.Map <> firstCar.Destination.Map OrElse car.LastLoadLocation.Map <> firstCar.LastLoadLocation.Map Then
                        commodity = False
                    End If
                    If car.LastLoadLocation.Map <> car.LastLoadLocation.Map Then
                        commodity = False
                    End If
                Next
                If commodity Then
                    For Each car As Car In lCarsUnassignedPoolAssignment
                        Dim newDest As CarDestination = GameData.CarDestinations.UnassignedDestination
                        ' A loaded car is pooled at its last load location and an empty car at its
                        ' last unload location. When no destination is found there, the car
                        ' becomes unassigned.
                        If car.IsLoaded Then
                            newDest = GameData.CarDestinations.TryGetDestination(car.LastLoadLocation, car.PreviousSidingNumber)
                        Else
                            newDest = GameData.CarDestinations.TryGetDestination(car.LastUnloadLocation, car.PreviousSidingNumber)
                        End If
                        If newDest.IsAssigned = True Then
                            car.PoolAssignment = PoolAssignment.Parse(newDest, PoolType.DedicatedService)
                        Else
                            car.PoolAssignment = PoolAssignment.GetUnassigned()
                        End If
                    Next
                End If
            End If
        End If
    End Sub 'Change pool assignment types for unknown schedule assignments in certain ways
    Public Sub StopTrain()
        ' Speed is zeroed directly. TargetSpeed ends at 0 whichever order the throttle and brake
        ' are set in, because a throttle of 0 and a full brake both give a target of 0.
        Me.Speed = 0
        Me.ThrottleSetting = 0
        Me.BrakeSetting = 8
        Me.TargetSpeed = 0
    End Sub
    Public Sub SetTargetSpeedFromThrottleBrake() 'Called when throttle or brake is changed
        ' Any brake gives a target of 0. Otherwise the target is 5 per throttle notch, except
        ' notch 8, which jumps to 60: notch 3 gives 15 and notch 7 gives 35. The TargetSpeed
        ' setter then applies the crane or mainline limits.
        If Me.BrakeSetting = 0 Then
            If _ThrottleSetting = 8 Then
                TargetSpeed = 60
            Else
                TargetSpeed = _ThrottleSetting * 5.0
            End If
        Else
            TargetSpeed = 0
        End If
    End Sub
    Public Sub ClearVehicles()
        ' Only the list and the cached summary are reset. The vehicles' Train references are left
        ' unchanged.
        _Vehicles.Clear()
        UpdateTrainContents()
    End Sub
    Public Sub MarkTrainUnused()
        For Each veh In _Vehicles
            ' Comparison uses the ID-based = operator. Every vehicle must already point to another
            ' train, or an exception is thrown before anything is cleared.
            If veh.Train = Me Then Throw New Exception("Attempting to delete train " & Me.ID & " which is still referenced by car " & veh.ID)
        Next
        ClearVehicles()
        StopTrain()
        IsTrainActive = False
    End Sub

    Private Sub UpdateTrainContents()
        ' Sum of 1 per match counts the vehicles and gives 0 for an empty train.
        _NumCars = _Vehicles.Where(Function(veh As Vehicle) TypeOf veh Is Car).Sum(Function(veh As Vehicle) 1)
        _NumLocos = _Vehicles.Where(Function(veh As Vehicle) TypeOf veh Is Locomotive).Sum(Function(veh As Vehicle) 1)
        _NumCabeese = _Vehicles.Where(Function(veh As Vehicle) TypeOf veh Is Caboose).Sum(Function(veh As Vehicle) 1)
        _HasLocos = _NumLocos > 0
        If _Vehicles.Count = 0 Then
            _IsIMCrane = False
        Else
            ' IsIMCrane depends only on the first vehicle, which the coupling checks keep as the
            ' train's only vehicle.
            _IsIMCrane = (TypeOf _Vehicles(0) Is IntermodalCrane)
        End If
        If _Vehicles.Count > 0 Then
            _FirstVehicle = _Vehicles(0)
            _LastVehicle = _Vehicles(_Vehicles.Count - 1)
        Else
            _FirstVehicle = Nothing
            _LastVehicle = Nothing
        End If
    End Sub

    Private _HasLocos As Boolean = False
    Public ReadOnly Property HasLocos As Boolean
        Get
            Return _HasLocos
        End Get
    End Property
    Private _NumCars As Integer = 0
    Public ReadOnly Property NumCars As Integer
        Get
            Return _NumCars
        End Get
    End Property
    Private _NumLocos As Integer = 0
    Public ReadOnly Property NumLocos As Integer
        Get
            Return _NumLocos
        End Get
    End Property
    Private _NumCabeese As Integer = 0
    Public ReadOnly Property NumCabeese As Integer
        Get
            Return _NumCabeese
        End Get
    End Property
    Private _IsIMCrane As Boolean = False
    Public ReadOnly Property IsIMCrane As Boolean
        Get
            Return _IsIMCrane
        End Get
    End Property
    Public ReadOnly Property IsPassengerTrain As Boolean
        Get
            ' Computed on each read, unlike the cached counts.
            Return _Vehicles.Any(Function(veh As Vehicle) veh.IsPassenger)
        End Get
    End Property
    Public ReadOnly Property IsIMTrain As Boolean
        Get
            Return _Vehicles.Any(Function(veh As Vehicle) veh.IsIMCar)
        End Get
    End Property
    Public ReadOnly Property IsAllMainline As Boolean
        Get
            ' An empty train returns True. Every vehicle needs both track sections set and on
            ' mainline track.
            Return _Vehicles.All(Function(veh As Vehicle) (Not IsNothing(veh.TS1)) AndAlso (Not IsNothing(veh.TS2)) AndAlso veh.TS1.IsMainline AndAlso veh.TS2.IsMainline)
        End Get
    End Property
    Public ReadOnly Property NumVehicles As Integer
        Get
            Return _Vehicles.Count
        End Get
    End Property
    Public ReadOnly Property NumLoadedCars As Integer
        Get
            Return _Vehicles.Where(Function(veh As Vehicle) TypeOf veh Is Car AndAlso veh.IsLoaded).Sum(Function(veh As Vehicle) 1)
        End Get
    End Property
    Public ReadOnly Property NumEmptyCars As Integer
        Get
            Return _Vehicles.Where(Function(veh As Vehicle) TypeOf veh Is Car AndAlso veh.IsLoaded = False).Sum(Function(veh As Vehicle) 1)
        End Get
    End Property
    Public ReadOnly Property NumLoadedPassengerCars As Integer
        Get
            Return _Vehicles.Where(Function(veh As Vehicle) TypeOf veh Is Car AndAlso veh.IsPassenger AndAlso veh.IsLoaded).Sum(Function(veh As Vehicle) 1)
        End Get
    End Property
    Public ReadOnly Property HP As Integer
        Get
            ' Only locomotives that are powering contribute horsepower.
            Return _Vehicles.Where(Function(veh As Vehicle) TypeOf veh Is Locomotive AndAlso DirectCast(veh, Locomotive).IsPowering).Sum(Function(veh As Vehicle) DirectCast(veh, Locomotive).HP)
        End Get
    End Property
    Public ReadOnly Property Weight As Integer
        Get
            Return _Vehicles.Sum(Function(veh As Vehicle) veh.Weight)
        End Get
    End Property
    Public ReadOnly Property TrailingWeight As Integer
        Get
            Return _Vehicles.Where(Function(veh As Vehicle) TypeOf veh IsNot Locomotive).Sum(Function(veh As Vehicle) veh.Weight)
        End Get
    End Property
    Public ReadOnly Property RailroadHPT As Double
        Get
            ' Horsepower per 2000 units of trailing weight. For example, 4000 HP over 8,000,000
            ' gives 1.0. A locomotives-only train has zero trailing weight, which gives Infinity,
            ' or NaN when HP is also 0.
            Return Me.HP / (Me.TrailingWeight / 2000)
        End Get
    End Property
    Public ReadOnly Property TrueHPT As Double
        Get
            ' Like RailroadHPT, but counts the locomotives' own weight as well.
            Return Me.HP / ((Me.Weight) / 2000)
        End Get
    End Property
    Public ReadOnly Property Length As Integer
        Get
            Return _Vehicles.Sum(Function(veh As Vehicle) veh.Length)
        End Get
    End Property
    Public ReadOnly Property NumPassengers As Integer
        Get
            Return _Vehicles.Where(Function(veh As Vehicle) TypeOf veh Is Car).Sum(Function(veh As Vehicle) DirectCast(veh, Car).NumPassengers)
        End Get
    End Property
    Public ReadOnly Property UntrustedLocos As IEnumerable(Of Locomotive)
        Get
            ' A deferred query that is re-evaluated on each enumeration against the train's
            ' current vehicles.
            Return _Vehicles.Where(Function(veh As Vehicle) TypeOf veh Is Locomotive).Cast(Of Locomotive).Where(Function(loco As Locomotive) loco.IsUntrustedLoco)
        End Get
    End Property
    Public ReadOnly Property HasUntrustedLocos As Boolean
        Get
            If HasLocos = False Then Return False
            For Each loco In _Vehicles.Where(Function(veh As Vehicle) TypeOf veh Is Locomotive).Cast(Of Locomotive)
                If loco.IsUntrustedLoco Then Return True
            Next
            Return False
        End Get
    End Property
    Public ReadOnly Property Blocks As List(Of BlockData)
        Get
            ' Walks vehicles in display order and returns one block per contiguous run. This
            ' getter rewrites vehicles' BlockData: runs of equivalent blocks are merged, and a
            ' block object that reappears later is replaced by a fresh copy. Example: A A B A
            ' gives [A, B, A'].
            Dim l As New List(Of BlockData)
            Dim currentBlock As BlockData = Nothing
            Dim lastbd As BlockData = Nothing
            For Each veh In Me.DisplayVehicles
                'deals with non-standard vehicle ordering (vehicle reversed in train)
                If lastbd IsNot Nothing AndAlso veh.BlockData Is lastbd Then veh.BlockData = currentBlock
                If veh.BlockData IsNot currentBlock Then
                    'Check if the vehicle with the new block is equivalent to the last block
                    If currentBlock IsNot Nothing AndAlso veh.BlockData IsNot Nothing AndAlso (currentBlock.Destination.ID.IsUnassignedMapID = False AndAlso currentBlock.Destination = veh.BlockData.Destination) AndAlso currentBlock.Description = veh.BlockData.Description Then
                        lastbd = veh.BlockData
                        veh.BlockData = currentBlock 'reduce to a single block
                    Else
                        ' Vehicles with no BlockData end the current block and start no new block,
                        ' so unblocked runs never appear in the list.
                        If Not currentBlock Is Nothing Then l.Add(currentBlock)
                        If l.Contains(veh.BlockData) = True Then 'found an existing block...
                            lastbd = veh.BlockData
                            veh.BlockData = New BlockData(veh.BlockData.Destination, veh.BlockData.Description) 'create a duplicate
                        Else
                            lastbd = Nothing
                        End If
                        currentBlock = veh.BlockData
                    End If
                End If
            Next
            If currentBlock IsNot Nothing Then l.Add(currentBlock)
            Return l
        End Get
    End Property
    Public ReadOnly Property NumBlocks As Integer
        Get
            Return Me.Blocks.Count
        End Get
    End Property
    ''' <summary>
    ''' Returns the first and last index of the block's run, in stored order when getTrueBounds is
    ''' set and in display order otherwise. For example, 5 vehicles with the block at 2..4 give
    ''' (2,4). If the block is not in Blocks, the result is (-1,-1).
    ''' </summary>
    Public Function GetBlockBounds(ByVal block As BlockData, ByVal getTrueBounds As Boolean) As Tuple(Of Integer, Integer)
        Dim firstIndex As Integer = -1
        Dim lastIndex As Integer = -1
        If Me.Blocks.Contains(block) = True Then
            For index = 0 To Me.NumVehicles - 1
                Dim veh As Vehicle
                If getTrueBounds Then
                    veh = _Vehicles(index)
                Else
                    veh = Me.GetDisplayVehicle(index)
                End If
                If veh.BlockData Is block Then
                    If firstIndex = -1 Then firstIndex = index
                ElseIf firstIndex > -1 Then
                    lastIndex = index - 1
                    Exit For
                End If
            Next
            ' A run that reaches the end of the train ends at the last index.
            If lastIndex = -1 Then lastIndex = Me.NumVehicles - 1
        End If
        Return New Tuple(Of Integer, Integer)(firstIndex, lastIndex)
    End Function
    Public ReadOnly Property BlockDataString As String
        Get
            ' NumBlocks and Blocks each run the Blocks getter.
            Dim str As String = Me.NumBlocks.ToString
            Dim lBlocks As List(Of BlockData) = Me.Blocks
            ' Blocks come in display order, so they are reversed back to stored order to match the
            ' true bounds used below.
            If Me.IsDisplayOrderReversed Then lBlocks.Reverse()
            For Each block As BlockData In lBlocks
                Dim bounds As Tuple(Of Integer, Integer) = GetBlockBounds(block, True)
                ' Each entry is ":first:last:destinationID:description:", ending with an empty
                ' field, and en-US fixes the number formatting. One block over vehicles 0 to 3
                ' described X gives "1:0:3:", then its destination ID, then ":X:".
                Dim blockString As String = String.Format(New System.Globalization.CultureInfo("en-US"), ":{0}:{1}:{2}:{3}:{4}", bounds.Item1, bounds.Item2, block.Destination.ID, block.Description, "")
                str &= blockString
            Next
            ' Padded with ":0:0:0::" entries up to 10 blocks. A train with 10 or more blocks gets
            ' no padding.
            If Me.NumBlocks < 10 Then
                For i = 0 To 10 - Me.NumBlocks - 1
                    str &= ":0:0:0::"
                Next
            End If
            Return str
        End Get
    End Property
    Public Shared Operator =(ByVal a As Train, ByVal b As Train) As Boolean
        ' Either operand being Nothing yields False, which is why this class tests for null with
        ' IsNothing or Is rather than =.
        If IsNothing(a) OrElse IsNothing(b) Then Return False
        Return a.ID = b.ID
    End Operator
    Public Shared Operator <>(ByVal a As Train, ByVal b As Train) As Boolean
        ' Either operand being Nothing also yields False here.
        If IsNothing(a) OrElse IsNothing(b) Then Return False
        Return a.ID <> b.ID
    End Operator
    Public Function GetEnumerator() As IEnumerator(Of Vehicle) Implements IEnumerable(Of Vehicle).GetEnumerator
        ' Enumerates in stored order, not display order. Changing the list during enumeration
        ' invalidates the List enumerator.
        Return _Vehicles.GetEnumerator
    End Function
    Private Function GetEnumerator1() As IEnumerator Implements IEnumerable.GetEnumerator
        Return _Vehicles.GetEnumerator
    End Function
    Default Public ReadOnly Property Item(ByVal index As Integer) As Vehicle
        Get
            Return _Vehicles(index)
        End Get
    End Property
    Public Function GetDisplayVehicle(ByVal index As Integer) As Vehicle
        If Not Me.IsDisplayOrderReversed Then
            Return _Vehicles(index)
        Else
            ' With 5 vehicles and a reversed display, display index 0 maps to stored index 4.
            Return _Vehicles(_Vehicles.Count - 1 - index)
        End If
    End Function
    Public Function DisplayVehicles() As List(Of Vehicle)
        ' A new list, so reversing or editing it never affects the train.
        Dim lveh As New List(Of Vehicle)(_Vehicles)
        If Me.IsDisplayOrderReversed Then lveh.Reverse()
        Return lveh
    End Function
    Public Function IndexOf(ByVal veh As Vehicle) As Integer
        Return _Vehicles.IndexOf(veh)
    End Function
    Public Function DisplayIndexOf(ByVal veh As Vehicle) As Integer
        ' Builds a full display copy on each call.
        Return Me.DisplayVehicles.IndexOf(veh)
    End Function
    Public Overrides Function ToString() As String
        Return String.Format("{0} (id {1}) - {2} locos {3} cars {4} cabooses", Name, ID, NumLocos, NumCars, NumCabeese)
    End Function
    Public Function Contains(ByVal other As Vehicle) As Boolean
        ' Matches by reference identity, unlike train equality, which compares IDs.
        Return _Vehicles.Any(Function(veh) veh Is other)
    End Function
End Class
