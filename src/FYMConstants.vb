''' <summary>
''' Holds shared string markers, the unit conversion factors, and the enums that say how a train
''' leaves a map and at what speed.
''' </summary>
Public Module FYMConstants
    Public Const YM_MAP_AVAILABLE_SUFFIX As String = "*"
    Public Const YARD_AVAILABLE_STR As String = " (Yard Available)"

    ' stuff in DA
    Public Const TRAIN_FILE_UID_STR As String = "[uid]"

    ' stuff for 1/02
    Public Const FEET_TO_METERS As Single = 0.3048F
    ''' <summary>
    ''' Multiplying meters by this gives miles, so a length in feet times FEET_TO_METERS times this
    ''' is in miles.
    ''' </summary>
    Public Const METERS_TO_MILES As Single = 0.0006213727F

    Public Enum TrainExitCode
        NoExit
        RideToNextMap
        LocalDelivery
        SaveToHD
        AbortExit
        ForceStayInMap
    End Enum

    Public Enum TrainExitSpeed
        Current
        Speed60
        Speed50
        Speed40
        Speed30
        Speed20
        Speed15
    End Enum
End Module
