''' <summary>
''' Holds one track section of a map: its two endpoints, up to two neighbouring section ids at each
''' end (A and B at end A, C and D at end C), a bit mask of section kinds, a load/unload mask and an
''' optional label. The parsing constructor fills the coordinates and derives the midpoint and
''' length. It then decodes the kind mask into the Is* flags and picks a display colour from them,
''' so the mask and exit number must be set before the colour is chosen. Route walking reads the
''' connection fields: a slot equal to the section's own id means no neighbour, and two distinct
''' neighbours at one end mark a switch whose active leg comes from switchEndA or switchEndC.
''' Sections compare equal by id, to each other or to a plain integer.
''' </summary>
Public Class TrackSection   'Do not modify this class definition. It is transferred from SelsaNix to FYMTrain. The 2 must be identical.
    ''' <summary>
    ''' Set once at construction; every equality operator and every self-reference test on the
    ''' connection slots compares against it.
    ''' </summary>
    Public ReadOnly id As Integer
    Private _xCoord1 As Integer
    Private _yCoord1 As Integer
    Private _xCoord2 As Integer
    Private _yCoord2 As Integer
    ''' <summary>
    ''' Holds the magnitude of a negative exit/siding field; it stays zero when that field was zero
    ''' or positive.
    ''' </summary>
    Public Property sidingNumber As Integer  'SelsaNix may call this SectionState, whereas FYmTrain may call it direction
    ''' <summary>
    ''' Set from a positive exit/siding field; IsExit tests it and SetTrackColor reads it, so it
    ''' must be set before that call.
    ''' </summary>
    Public Property exitNumber As Integer  'SelsaNix may call this SectionState, whereas FYmTrain may call it direction
    ''' <summary>
    ''' _connA and _connB are the neighbours at end A, and _connC and _connD those at end C; a slot
    ''' equal to id means no neighbour there.
    ''' </summary>
    Private _connA As Integer
    Private _connB As Integer
    Private _connC As Integer
    Private _connD As Integer
    ''' <summary>
    ''' Bits of the car types this section can load or unload; CanLoadUnload tests them against a
    ''' car type's own mask and its parent mask.
    ''' </summary>
    Public Property ulMask As Long
    ''' <summary>
    ''' Starts as Normal and stays Normal when no flag checked in SetTrackColor is set.
    ''' </summary>
    Private _sectionColorID As TrackColorID = TrackColorID.Normal
    Public Property label As TrackLabel = Nothing
    Public Property X1Display As Integer
    Public Property Y1Display As Integer
    Public Property X2Display As Integer
    Public Property Y2Display As Integer
    ''' <summary>
    ''' A set, so adding the same map id twice leaves one entry.
    ''' </summary>
    Private _mimOwners As New HashSet(Of MapID)
    ''' <summary>
    ''' Must be assigned before GetNextEndA is called on a section whose end A is a switch, because
    ''' that path dereferences it.
    ''' </summary>
    Public switchEndA As Switch = Nothing
    Public switchEndC As Switch = Nothing
    Private _sectionTypeMask As Integer = 0

    Public Sub New(ByVal trackDataString As String, ByVal isEncrypted As Boolean, ByVal iadjust As Integer)
        ' The record is split on any of '=', ':' and '~'; at least 14 fields must be present,
        ' because fields(13) is read below.
        Dim fields() As String = trackDataString.Split(New Char() {"="c, ":"c, "~"c})
        ' Trim strips 'L' from both ends, so "L12" yields 12.
        id = CInt(fields(0).Trim("L"c))
        ' With iadjust 1, a record of 10,20,30,40 gives endpoints (9,21) and (31,39); with iadjust
        ' 0 the values are kept as given.
        _xCoord1 = CInt(fields(1)) - iadjust  'iadjust = 1 for FYMTrain, 0 for SelsaNix
        _yCoord1 = CInt(fields(2)) + iadjust  'iadjust = 1 for FYMTrain, 0 for SelsaNix
        _xCoord2 = CInt(fields(3)) + iadjust  'iadjust = 1 for FYMTrain, 0 for SelsaNix
        _yCoord2 = CInt(fields(4)) - iadjust  'iadjust = 1 for FYMTrain, 0 for SelsaNix
        X1Display = _xCoord1
        Y1Display = _yCoord1
        X2Display = _xCoord2
        Y2Display = _yCoord2
        ' Must run before the label is built, because the label is placed at MeanX, MeanY.
        UpdateLength()
        ' A positive value is an exit number, and a negative one is a siding number stored as its
        ' magnitude (-3 gives siding 3); zero sets neither.
        Dim exitOrSiding = CInt(fields(5))
        If exitOrSiding > 0 Then
            exitNumber = exitOrSiding
        ElseIf exitOrSiding < 0 Then
            sidingNumber = -exitOrSiding
        End If
        ' When isEncrypted is set, the four connection fields arrive in A, C, D, B order and are
        ' put back into A, B, C, D here.
        If isEncrypted Then
            _connA = CInt(fields(6))
            _connC = CInt(fields(7))
            _connD = CInt(fields(8))
            _connB = CInt(fields(9))
        Else
            _connA = CInt(fields(6))
            _connB = CInt(fields(7))
            _connC = CInt(fields(8))
            _connD = CInt(fields(9))
        End If
        ' The setter decodes the Is* flags, and SetTrackColor reads those flags and exitNumber, so
        ' this order must be kept.
        SectionTypeMask = CInt(fields(10))
        SetTrackColor()
        ulMask = CLng(fields(11))
        Dim labelTypeID As Integer
        If Not IsNothing(fields(13)) AndAlso fields(13) <> "" Then
            labelTypeID = CInt(fields(12))
            ' Type ids above 10 are folded down by 10, so 13 becomes 3; TrackLabel then maps any
            ' undefined value to Building.
            If labelTypeID > 10 Then labelTypeID -= 10
            label = New TrackLabel(MeanX, MeanY, fields(13), labelTypeID)
        End If
    End Sub

    ''' <summary>
    ''' Sets only the id and leaves coordinates, connections and masks at zero and the colour at
    ''' Normal; SetCoordAndConns can fill them in later.
    ''' </summary>
    Public Sub New(ByVal id As Integer)
        Me.id = id
    End Sub

    ''' <summary>
    ''' Later checks overwrite earlier ones. The precedence is turntable, then exit, then
    ''' load/unload, fuel, repair, wash, inspect and mainline; for example, mask 130 (mainline 2
    ''' plus fuel 128) ends as Fuel.
    ''' </summary>
    Private Sub SetTrackColor()
        If IsMainline Then _sectionColorID = TrackColorID.Mainline
        If IsInspect Then _sectionColorID = TrackColorID.Inspect
        If IsWash Then _sectionColorID = TrackColorID.Wash
        If IsRepair Then _sectionColorID = TrackColorID.Repair
        If IsFuel Then _sectionColorID = TrackColorID.Fuel
        If IsLoadAndUnload Then
            _sectionColorID = TrackColorID.LoadUnload
        ElseIf IsLoad Then
            _sectionColorID = TrackColorID.Load
        ElseIf IsUnload Then
            _sectionColorID = TrackColorID.Unload
        End If
        If IsExit() Then _sectionColorID = TrackColorID.LocalExit
        If IsTurntable Then
            _sectionColorID = TrackColorID.Normal
        End If
    End Sub

    ''' <summary>
    ''' Replaces whatever SetTrackColor chose; SetTrackColor runs only in the parsing constructor,
    ''' so this colour is not overwritten later.
    ''' </summary>
    Public Sub SetConnectedExit()
        _sectionColorID = TrackColorID.ConnectedExit
    End Sub

    ''' <summary>
    ''' Unlike the parsing constructor, this applies no adjustment: the given coordinates become
    ''' both the stored and the display values.
    ''' </summary>
    Public Sub SetCoordAndConns(ByVal x1 As Integer, ByVal y1 As Integer, ByVal x2 As Integer, ByVal y2 As Integer, ByVal connA As Integer, connB As Integer, connC As Integer, connD As Integer)
        _xCoord1 = x1
        _yCoord1 = y1
        _xCoord2 = x2
        _yCoord2 = y2
        X1Display = x1
        Y1Display = y1
        X2Display = x2
        Y2Display = y2
        UpdateLength()
        ' Zero connection arguments leave the existing slot values in place.
        SetConns(connA, connB, connC, connD)
    End Sub

    Private Sub UpdateLength()
        ' The sum is divided in floating point and rounded to Integer on assignment, so 4.5 stores
        ' 4 and 5.5 stores 6. For endpoints (0,0) and (3,4), LengthSquared is 25 and Length is 5.
        _MeanX = (X1 + X2) / 2
        _MeanY = (Y1 + Y2) / 2
        _LengthSquared = (Y2 - Y1) ^ 2 + (X2 - X1) ^ 2
        _Length = CSng(Math.Sqrt(_LengthSquared))
    End Sub

    ''' <summary>
    ''' Zero means no change for each slot, so this method can never set a connection to id 0.
    ''' </summary>
    Public Sub SetConns(ByVal connA As Integer, ByVal connB As Integer, ByVal connC As Integer, ByVal connD As Integer)
        If connA <> 0 Then _connA = connA
        If connB <> 0 Then _connB = connB
        If connC <> 0 Then _connC = connC
        If connD <> 0 Then _connD = connD
    End Sub

    Public Sub AddMimOwner(ByVal mimMapID As MapID)
        _mimOwners.Add(mimMapID)
    End Sub

    'Synchronize with SelsaNix
    Public Shared Operator =(ByVal a As TrackSection, ByVal b As TrackSection) As Boolean
        ' When either operand is Nothing, both = and <> return False, so for Nothing, a <> b is
        ' not the negation of a = b.
        If CObj(a) Is Nothing OrElse CObj(b) Is Nothing Then Return False
        Return a.id = b.id
    End Operator

    Public Shared Operator <>(ByVal a As TrackSection, ByVal b As TrackSection) As Boolean
        If CObj(a) Is Nothing OrElse CObj(b) Is Nothing Then Return False
        Return a.id <> b.id
    End Operator

    ''' <summary>
    ''' Lets a section be compared directly with a connection id, as IsConnectedTo does.
    ''' </summary>
    Public Shared Operator =(ByVal a As TrackSection, ByVal b As Integer) As Boolean
        If CObj(a) Is Nothing Then Return False
        Return a.id = b
    End Operator

    Public Shared Operator <>(ByVal a As TrackSection, ByVal b As Integer) As Boolean
        If CObj(a) Is Nothing Then Return False
        Return a.id <> b
    End Operator

    Public Shared Operator =(ByVal a As Integer, ByVal b As TrackSection) As Boolean
        If CObj(b) Is Nothing Then Return False
        Return a = b.id
    End Operator

    Public Shared Operator <>(ByVal a As Integer, ByVal b As TrackSection) As Boolean
        If CObj(b) Is Nothing Then Return False
        Return a <> b.id
    End Operator

    Public Property SectionTypeMask As Integer
        Get
            Return _sectionTypeMask
        End Get
        Set(value As Integer)
            _sectionTypeMask = value
            ' Bit values: 1 hidden, 2 mainline, 8 turntable, 16 crossing, 32 hump, 128 fuel, 256
            ' wash, 512 repair, 1024 inspect, 2048 retarder, 4096 highway, 8192 TT lead, 16384
            ' electric.
            _IsHidden = (value And 1) <> 0
            _IsMainline = (value And 2) <> 0
            _IsTurntable = (value And 8) <> 0
            _IsCrossing = (value And 16) <> 0
            _IsHump = (value And 32) <> 0
            _IsFuel = (value And 128) <> 0
            _IsWash = (value And 256) <> 0
            _IsRepair = (value And 512) <> 0
            _IsInspect = (value And 1024) <> 0
            _IsRetarder = (value And 2048) <> 0
            _IsHighway = (value And 4096) <> 0
            _IsTTLead = (value And 8192) <> 0
            _IsElectric = (value And 16384) <> 0
            ' The unload (4) and load (64) bits count only when none of hump, repair, wash or fuel
            ' is set. Those flags are computed above, so this block must stay after them. For
            ' example, 68 gives both load and unload, while 100 (68 plus hump 32) gives neither.
            If Not (IsHump OrElse IsRepair OrElse IsWash OrElse IsFuel) Then
                _IsUnload = (value And 4) <> 0
                _IsLoad = (value And 64) <> 0
            Else
                _IsUnload = False
                _IsLoad = False
            End If
            _IsLoadAndUnload = IsLoad And IsUnload
        End Set
    End Property

    Public ReadOnly Property IsHidden As Boolean
    Public ReadOnly Property IsMainline As Boolean
    Public ReadOnly Property IsUnload As Boolean
    Public ReadOnly Property IsTurntable As Boolean
    Public ReadOnly Property IsCrossing As Boolean
    Public ReadOnly Property IsHump As Boolean
    Public ReadOnly Property IsLoad As Boolean
    Public ReadOnly Property IsFuel As Boolean
    Public ReadOnly Property IsWash As Boolean
    Public ReadOnly Property IsRepair As Boolean
    Public ReadOnly Property IsInspect As Boolean
    Public ReadOnly Property IsRetarder As Boolean
    Public ReadOnly Property IsHighway As Boolean
    Public ReadOnly Property IsTTLead As Boolean
    Public ReadOnly Property IsElectric As Boolean
    Public ReadOnly Property IsLoadAndUnload As Boolean

    Public Function IsNumberedSiding() As Boolean
        Return sidingNumber > 0
    End Function

    Public Function IsExit() As Boolean
        Return exitNumber > 0
    End Function

    Public Function IsIsolatedSection() As Boolean
        ' An end counts as unconnected only when both of its slots hold the section's own id.
        Return Not (IsConnectedEndA() Or IsConnectedEndC())
    End Function

    Public Function IsConnectedEndA() As Boolean
        Return (_connA <> id OrElse _connB <> id)
    End Function

    Public Function IsConnectedEndC() As Boolean
        Return (_connC <> id OrElse _connD <> id)
    End Function

    Public Function IsSwitchEndA() As Boolean
        ' A switch end needs two distinct neighbours. With id 5, slots 7 and 9 form a switch,
        ' slots 7 and 7 a plain joint, and slots 5 and 7 a single neighbour, 7.
        Return (_connA <> id AndAlso _connB <> id AndAlso _connA <> _connB)
    End Function

    Public Function IsSwitchEndC() As Boolean
        Return (_connC <> id AndAlso _connD <> id AndAlso _connC <> _connD)
    End Function

    Private _MeanX As Integer = 0
    Public ReadOnly Property MeanX As Integer
        Get
            Return _MeanX
        End Get
    End Property

    Private _MeanY As Integer = 0
    Public ReadOnly Property MeanY As Integer
        Get
            Return _MeanY
        End Get
    End Property

    Private _Length As Single
    Public ReadOnly Property Length As Single
        Get
            Return _Length
        End Get
    End Property

    Private _LengthSquared As Single
    Public ReadOnly Property LengthSquared As Single
        Get
            Return _LengthSquared
        End Get
    End Property

    Public ReadOnly Property X1 As Integer
        Get
            Return _xCoord1
        End Get
    End Property

    Public ReadOnly Property Y1 As Integer
        Get
            Return _yCoord1
        End Get
    End Property

    Public ReadOnly Property X2 As Integer
        Get
            Return _xCoord2
        End Get
    End Property

    Public ReadOnly Property Y2 As Integer
        Get
            Return _yCoord2
        End Get
    End Property

    Public ReadOnly Property ConnA As Integer
        Get
            Return _connA
        End Get
    End Property

    Public ReadOnly Property ConnB As Integer
        Get
            Return _connB
        End Get
    End Property

    Public ReadOnly Property ConnC As Integer
        Get
            Return _connC
        End Get
    End Property

    Public ReadOnly Property ConnD As Integer
        Get
            Return _connD
        End Get
    End Property

    Public ReadOnly Property SectionColorID As TrackColorID
        Get
            Return _sectionColorID
        End Get
    End Property

    Public Function isOwnedByMIM(ByVal mimMapID As MapID) As Boolean
        Return _mimOwners.Contains(mimMapID)
    End Function

    Public Function GetNextEndA() As Integer
        ' A switch end follows the switch's active leg. Otherwise the slot that differs from id is
        ' returned, and a dead end returns the section's own id.
        If IsSwitchEndA() Then
            Return switchEndA.GetActiveLeg.id
        Else
            If ConnA = id And ConnB = id Then  'unconnected stub, so ShuntTrain will never move in this direction
                Return id
            ElseIf ConnA = id Then
                Return ConnB
            Else
                Return ConnA
            End If
        End If
    End Function

    Public Function GetNextEndC() As Integer
        If IsSwitchEndC() Then
            Return switchEndC.GetActiveLeg.id
        Else
            If ConnC = id And ConnD = id Then  'unconnected stub, so ShuntTrain will never move in this direction
                Return id
            ElseIf ConnC = id Then
                Return ConnD
            Else
                Return ConnC
            End If
        End If
    End Function

    ''' <summary>
    ''' Entering from a neighbour at end A means leaving through end C, and the reverse; end A is
    ''' checked first. An id found at neither end throws KeyNotFoundException.
    ''' </summary>
    Public Function GetNextAtOppositeEnd(ByVal fromID As Integer) As Integer
        If ConnA = fromID Or ConnB = fromID Then
            Return GetNextEndC()
        ElseIf ConnC = fromID Or ConnD = fromID Then
            Return GetNextEndA()
        Else
            Throw New KeyNotFoundException(String.Format("Track section {0} was queried for next section in direction opposite to section {1}, but is not connected to it.", id, fromID))
        End If
    End Function

    Public Function GetNextAtOppositeEnd(fromTS As TrackSection) As Integer
        Return GetNextAtOppositeEnd(fromTS.id)
    End Function

    Public Function CanLoadUnload(ByVal ct As CarType) As Boolean
        ' True when ulMask shares any bit with the car type's own mask or its parent's mask.
        Return ((ulMask And ct.BitMask) <> 0 Or (ulMask And ct.ParentBitMask) <> 0)
    End Function

    Public Function CanLoadUnload(ByVal veh As Vehicle) As Boolean
        Return CanLoadUnload(veh.CarType)
    End Function

    Public Overrides Function ToString() As String
        Return String.Format("TS {0} at {1},{2} {3},{4}", id, X1, Y1, X2, Y2)
    End Function

    Public Function IsConnectedTo(ByVal tsOther As TrackSection) As Boolean
        ' Each comparison uses the Integer-to-TrackSection operator, so a Nothing tsOther gives
        ' False.
        Return (ConnA = tsOther OrElse ConnB = tsOther OrElse ConnC = tsOther OrElse ConnD = tsOther)
    End Function

    Public Function IsConnectedToAtEndC(ByVal tsOther As TrackSection) As Boolean
        ' Throws unless tsOther is a neighbour at either end; IsConnectedToAtEndA is its negation,
        ' so it throws in the same case.
        If Not IsConnectedTo(tsOther) Then Throw New ArgumentException(String.Format("TS {0} is not connected to TS {1}", id, tsOther.id))
        Return ConnC = tsOther OrElse ConnD = tsOther
    End Function

    Public Function IsConnectedToAtEndA(ByVal tsOther As TrackSection) As Boolean
        Return Not IsConnectedToAtEndC(tsOther)
    End Function

    Public Function AreSectionsInSameDirection(ByVal tsOther As TrackSection) As Boolean
        If tsOther Is Nothing Then Throw New ArgumentNullException("tsOther")
        ' Same direction means one section's end C meets the other's end A, in either order; joins
        ' of two C ends or two A ends return False. Unconnected sections throw through
        ' IsConnectedToAtEndC.
        If IsConnectedToAtEndC(tsOther) AndAlso tsOther.IsConnectedToAtEndA(Me) Then Return True
        If tsOther.IsConnectedToAtEndC(Me) AndAlso IsConnectedToAtEndA(tsOther) Then Return True
        Return False
    End Function

End Class

Public Class TrackLabel
    Public ReadOnly Property X As Integer
    Public ReadOnly Property Y As Integer
    Public ReadOnly Property Text As String
    Public ReadOnly Property LabelTypeID As TrackLabelTypeID

    Public Sub New(ByVal x As Integer, ByVal y As Integer, ByVal text As String, ByVal labelTypeID As Integer)
        _X = x
        _Y = y
        _Text = text
        Try
            ' Casting an out-of-range integer yields an undefined enum value rather than an
            ' exception, so the IsDefined check is what maps it to Building.
            _LabelTypeID = CType(labelTypeID, TrackLabelTypeID)
            If Not [Enum].IsDefined(GetType(TrackLabelTypeID), _LabelTypeID) Then _LabelTypeID = TrackLabelTypeID.Building
        Catch ex As Exception
            _LabelTypeID = TrackLabelTypeID.Building
        End Try
    End Sub

    Public ReadOnly Property LabelColorID() As Integer
        Get
            ' The label type id offset by 16; for example, type 3 gives 19.
            Return CInt(_LabelTypeID) + 16
        End Get
    End Property

End Class

''' <summary>
''' A block of vehicles in a train bound for one destination. Blocks are told apart by reference.
''' </summary>
Public Class BlockData
    Public ReadOnly Property Destination As MapData
    Public ReadOnly Property Description As String

    ''' <summary>
    ''' ParseTrainBlocks builds one instance per parsed range and assigns it to every vehicle in
    ''' that range, so those vehicles share the same object.
    ''' </summary>
    Public Sub New(ByVal destination As MapData, ByVal description As String)
        _Destination = destination
        _Description = description
    End Sub
End Class
