''' <summary>
''' Models one switch as a common leg that joins either a normal or a reverse leg, with a flag
''' saying which one is set, plus a short lever line for display. The constructor registers the
''' switch on the common leg's end A or end C slot. It then aims the lever from the direction of the
''' normal leg. The mutators change only the flag, and GetActiveLeg and GetInactiveLeg read it to
''' pick a leg.
''' </summary>
Public Class Switch
    Public ReadOnly commonLeg As TrackSection
    Public ReadOnly normalLeg As TrackSection
    Public ReadOnly reverseLeg As TrackSection
    Private _isSwitchNormal As Boolean
    Public ReadOnly switchID As Integer
    Public ReadOnly isEndASwitch As Boolean

    ' These are used for displaying the switch to the operating crew.
    Public ReadOnly leverX1 As Integer ' switch end of the common leg.
    Public ReadOnly leverY1 As Integer
    Public ReadOnly leverX2 As Integer
    Public ReadOnly leverY2 As Integer
    ''' <summary>
    ''' Diagonal levers move 4 along each axis, so they are about 5.7 long, close to the aligned
    ''' length of 5.
    ''' </summary>
    Private Const SWITCH_LEVER_LEN_ALIGNED As Integer = 5
    Private Const SWITCH_LEVER_LEN_DIAG As Integer = 4

    Public Sub New(ByVal switchID As Integer, ByVal commonLeg As TrackSection, ByVal normalLeg As TrackSection, ByVal reverseLeg As TrackSection, ByVal isEndASwitch As Boolean, Optional ByVal isInitialStateNormal As Boolean = True)
        Me.switchID = switchID
        Me.commonLeg = commonLeg
        Me.normalLeg = normalLeg
        Me.reverseLeg = reverseLeg
        Me._isSwitchNormal = isInitialStateNormal
        Me.isEndASwitch = isEndASwitch

        ' Set the pointer from trackSection to switch
        Dim x2 As Integer
        Dim y2 As Integer
        ' The switched end of the common leg is where the lever starts (X1,Y1 for end A, X2,Y2
        ' otherwise), and x2,y2 is set to the opposite end of that leg.
        If isEndASwitch Then
            commonLeg.switchEndA = Me
            Me.leverX1 = commonLeg.X1
            Me.leverY1 = commonLeg.Y1
            x2 = commonLeg.X2
            y2 = commonLeg.Y2
        Else
            commonLeg.switchEndC = Me
            Me.leverX1 = commonLeg.X2
            Me.leverY1 = commonLeg.Y2
            x2 = commonLeg.X1
            y2 = commonLeg.Y1
        End If

        ' Get end of normal leg
        Dim x3 As Integer
        Dim y3 As Integer
        ' If the normal leg's A or B connection is the common leg, its far end is taken as X2,Y2;
        ' otherwise it is X1,Y1.
        If normalLeg.ConnA = commonLeg Or normalLeg.ConnB = commonLeg Then
            x3 = normalLeg.X2
            y3 = normalLeg.Y2
        Else
            x3 = normalLeg.X1
            y3 = normalLeg.Y1
        End If

        ' Get angle between 0 and 360.
        Dim dX As Integer = x3 - x2
        Dim dY As Integer = y3 - y2
        Dim angle As Double = Math.Atan2(dY, dX) * 180 / Math.PI
        ' Atan2 gives -180 to 180 degrees, and this shift maps it to 0 to 360 so the sector chain
        ' below covers every direction. For example, dX=-3 and dY=-3 give -135, which becomes 225,
        ' so the SE branch sets the lever end to (+4,-4).
        If angle < 0 Then angle += 360

        ' Lever direction is chosen from the angle in 45 degree sectors.
        If angle < 22.5 Then ' N
            ' For example, dX=10 and dY=0 give angle 0, so the lever points straight along +Y by
            ' 5.
            Me.leverX2 = Me.leverX1
            Me.leverY2 = Me.leverY1 + Switch.SWITCH_LEVER_LEN_ALIGNED
        ElseIf angle < 67.5 Then ' Diagonal NW
            Me.leverX2 = Me.leverX1 - Switch.SWITCH_LEVER_LEN_DIAG
            Me.leverY2 = Me.leverY1 + Switch.SWITCH_LEVER_LEN_DIAG
        ElseIf angle < 112.5 Then ' W
            Me.leverX2 = Me.leverX1 - Switch.SWITCH_LEVER_LEN_ALIGNED
            Me.leverY2 = Me.leverY1
        ElseIf angle < 157.5 Then ' SW
            Me.leverX2 = Me.leverX1 - Switch.SWITCH_LEVER_LEN_DIAG
            Me.leverY2 = Me.leverY1 - Switch.SWITCH_LEVER_LEN_DIAG
        ElseIf angle < 202.5 Then ' S
            Me.leverX2 = Me.leverX1
            Me.leverY2 = Me.leverY1 - Switch.SWITCH_LEVER_LEN_ALIGNED
        ElseIf angle < 247.5 Then ' SE
            Me.leverX2 = Me.leverX1 + Switch.SWITCH_LEVER_LEN_DIAG
            Me.leverY2 = Me.leverY1 - Switch.SWITCH_LEVER_LEN_DIAG
        ElseIf angle < 292.5 Then ' E
            Me.leverX2 = Me.leverX1 + Switch.SWITCH_LEVER_LEN_ALIGNED
            Me.leverY2 = Me.leverY1
        ElseIf angle < 337.5 Then ' NE
            Me.leverX2 = Me.leverX1 + Switch.SWITCH_LEVER_LEN_DIAG
            Me.leverY2 = Me.leverY1 + Switch.SWITCH_LEVER_LEN_DIAG
        Else ' N
            Me.leverX2 = Me.leverX1
            Me.leverY2 = Me.leverY1 + Switch.SWITCH_LEVER_LEN_ALIGNED
        End If

    End Sub

    ' Predicates
    Public ReadOnly Property IsNormal() As Boolean
        Get
            Return _isSwitchNormal
        End Get
    End Property

    ' Accessors
    Public Function GetActiveLeg() As TrackSection
        If _isSwitchNormal Then
            Return normalLeg
        Else
            Return reverseLeg
        End If
    End Function
    Public Function GetInactiveLeg() As TrackSection
        If _isSwitchNormal Then
            Return reverseLeg
        Else
            Return normalLeg
        End If
    End Function

    ' Mutators
    Public Sub ChangeSwitch()
        ' Toggles the flag, so the next GetActiveLeg call returns the other leg.
        Me._isSwitchNormal = Not Me._isSwitchNormal
    End Sub
    Public Sub ForceNormal()
        Me._isSwitchNormal = True
    End Sub
    Public Sub ForceReverse()
        Me._isSwitchNormal = False
    End Sub

    ' Checks the switch is for a track section and endA
    Public Function IsSwitchFor(ByVal ts As TrackSection, ByVal endA As Boolean) As Boolean
        ' A null section never matches, so a missing neighbour gives False rather than failing.
        If ts Is Nothing Then
            Return False
        End If
        ' End A requires the normal leg to be ConnA and the reverse leg to be ConnB, and the other
        ' end requires ConnC and ConnD in that order, so swapped legs do not match.
        If endA Then
            Return commonLeg = ts AndAlso Me.normalLeg = ts.ConnA AndAlso Me.reverseLeg = ts.ConnB
        Else
            Return commonLeg = ts AndAlso Me.normalLeg = ts.ConnC AndAlso Me.reverseLeg = ts.ConnD
        End If
    End Function

    ' Returns switch as tuple of trackSectionIDs
    Public Function AsTuple() As Tuple(Of Integer, Integer, Integer)
        ' The ids are ordered common, normal, reverse.
        Return New Tuple(Of Integer, Integer, Integer)(Me.commonLeg.id, Me.normalLeg.id, Me.reverseLeg.id)
    End Function
End Class
