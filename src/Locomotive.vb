''' <summary>
''' Models a locomotive whose horsepower, length and weight come from its assigned loco type, and
''' which also carries paint colors, service mileage and dead-in-tow and untrusted flags. Save-file
''' lines are parsed and rebuilt here as extensions of the base vehicle's lines. Each Get line
''' appends its fields after the base text, and each Parse method reads them back at matching token
''' positions. Whether the loco can pull depends on fuel mileage, tow state, damage and repair
''' status. Servicing records a single history entry and clears the service mileage.
''' </summary>
Public NotInheritable Class Locomotive
    Inherits Vehicle

    Sub New()
        MyBase.New()
        Me.CarType = GameData.CarTypes.Item(VehicleUtilities.CAR_TYPE_ID_LOCOMOTIVE)
        Me.MilesSinceService = 0
        Me.IsDeadInTow = False
        Me.BaseColor = Color.Fuchsia
        Me.LongHoodColor = Color.White
        Me.ShortHoodColor = Color.Black
    End Sub

    Public Overrides Sub CopyPropertiesTo(vehCopy As Vehicle, Optional copyPositionData As Boolean = True)
        MyBase.CopyPropertiesTo(vehCopy, copyPositionData)
        Dim locoCopy As Locomotive = DirectCast(vehCopy, Locomotive)
        locoCopy.LocoType = Me.LocoType
        locoCopy.MilesSinceService = Me.MilesSinceService
        locoCopy.IsDeadInTow = Me.IsDeadInTow
        locoCopy.BaseColor = Me.BaseColor
        locoCopy.LongHoodColor = Me.LongHoodColor
        locoCopy.ShortHoodColor = Me.ShortHoodColor
        locoCopy.IsUntrustedLoco = Me.IsUntrustedLoco
    End Sub

    Public Property LocoType As LocoType
    Public Overrides ReadOnly Property TypeGroup As String = "E"
    Public Overrides Property CarType As CarType
    Public Property MilesSinceService As Integer
    Public Property IsDeadInTow As Boolean
    Public Property BaseColor As Color
    Public Property LongHoodColor As Color
    Public Property ShortHoodColor As Color
    Public Property IsUntrustedLoco As Boolean

    Public Overrides ReadOnly Property HP As Integer
        Get
            If IsNothing(LocoType) Then Return 0
            Return LocoType.HP
        End Get
    End Property
    Public Overrides ReadOnly Property Length As Integer
        Get
            Return LocoType.Length
        End Get
    End Property
    Public Overrides ReadOnly Property Weight As Integer
        Get
            ' The loco type's weight is scaled by 2000, and the Double result is converted back to
            ' the Integer return type.
            Return LocoType.Weight * 2000.0
        End Get
    End Property

    Public ReadOnly Property IsOutOfFuel As Boolean
        Get
            ' The check is strictly greater than, so a loco that has travelled exactly the maximum
            ' fuel miles still counts as fuelled.
            Return MilesTravelled > VehicleUtilities.MAX_LOCO_FUEL_MILES
        End Get
    End Property

    Public ReadOnly Property IsPowering As Boolean
        Get
            ' The loco pulls only while none of the four blocking conditions hold.
            Return Not (IsDeadInTow Or IsOutOfFuel Or IsDamaged Or IsHomeForRepair)
        End Get
    End Property

    Public Overrides Function ParseDestinationIDLine(tokens As String(), previousVehicle As Vehicle, isEnteringMap As Boolean) As Boolean
        Dim response As Boolean = MyBase.ParseDestinationIDLine(tokens, previousVehicle, isEnteringMap)
        ' The base parse runs first. Token 17 equal to 1 marks the loco dead in tow, and any other
        ' integer clears the flag.
        Me.IsDeadInTow = (CInt(tokens(17)) = 1)
        Return response
    End Function

    Public Sub ParseTypeGroupLine(tokens As String())
        Me.IsUntrustedLoco = (CInt(tokens(1)) = 1)
        Dim locoTypeID As Integer = CInt(tokens(4))
        ' An unknown loco type ID falls back to entry 0. If that entry is also absent, the indexer
        ' throws.
        If Not GameData.LocoTypes.ContainsKey(locoTypeID) Then locoTypeID = 0
        Me.LocoType = GameData.LocoTypes(locoTypeID)
        Me.MilesSinceService = CInt(tokens(5))
    End Sub

    Public Overrides Sub ParseTypeIDLine(line As String)
        MyBase.ParseTypeIDLine(line)
        ' The first seven characters are dropped before splitting on colons. Colors are read as
        ' OLE color integers from positions 1 to 3, the slots that GetTypeIDLine appends after the
        ' base text.
        Dim carcolors() As String = SplitString.SplitColon(line.Remove(0, 7))
        Me.BaseColor = ColorTranslator.FromOle(CInt(carcolors(1)))
        Me.LongHoodColor = ColorTranslator.FromOle(CInt(carcolors(2)))
        Me.ShortHoodColor = ColorTranslator.FromOle(CInt(carcolors(3)))
    End Sub

    Public Overrides Function GetTypeGroupLine() As String
        Dim untrustedFlag As Integer = If(Me.IsUntrustedLoco, 1, 0)
        ' The flag, two zero placeholders, the type ID and the mileage are appended.
        ' ParseTypeGroupLine reads the flag, type and mileage at tokens 1, 4 and 5, which lines up
        ' when the base text is a single field.
        Return String.Format("{0}:{1}:0:0:{2}:{3}", MyBase.GetTypeGroupLine, untrustedFlag, Me.LocoType.TypeID.ToString, Me.MilesSinceService)
    End Function

    Public Overrides Function GetTypeIDLine() As String
        Dim carColors As String = VehicleUtilities.FormatColorString(Me.BaseColor, Me.LongHoodColor, Me.ShortHoodColor)
        Return String.Format("{0}:{1}", MyBase.GetTypeIDLine(), carColors)
    End Function

    Public Overrides Function GetDescription() As String
        Return Me.LocoType.Name
    End Function

    Protected Overrides Sub ResetMilesTravelledOnService()
        Me.MilesSinceService = 0
    End Sub

    Public Overrides Sub ServiceVehicle(location As MapData)
        'locos only need service once
        If LastHistoryEntry.EntryType = HistoryEntryType.Serviced Then Return
        Me.History.Add(New VehicleHistoryEntry(location, HistoryEntryType.Serviced, "Serviced", DateTime.MinValue, Nothing, 1))
        Me.LastUnloadLocation = DirectCast(GameData.CarDestinations.TryGetDestination(location), LoadOrUnloadDestination)
        OnActivityOccurred(New VehicleActivityEventArgs(VehicleActivity.Serviced, location))
        ' The mileage is cleared only after the history entry and the event.
        Me.ResetMilesTravelledOnService()
    End Sub

End Class
