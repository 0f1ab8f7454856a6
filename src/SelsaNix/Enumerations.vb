' Declares the enums shared across the program: timer commands, track kinds with their color and
' label IDs, map and railroad classifications, repair triggers, pool types and vehicle activities.
' TrackType, IMRailroads and CarBehaviours use power-of-two values so that members combine and
' test bitwise. Only IMRailroads and CarBehaviours carry FlagsAttribute, so only their combined
' values print as lists of names.
Imports ElroBex
Namespace Global.SelsaNix
''' <summary>
''' It has the same seven members in the same order as FYMDirectXTimer, so the two enums match by
''' integer value.
''' </summary>
Public Enum DirectXTimer
    Reset
    Start
    ''' <summary>
    ''' Stop is bracketed because it is a VB keyword.
    ''' </summary>
    [Stop]
    Advance
    GetAbsoluteTime
    GetApplicationTime
    GetElapsedTime
End Enum
End Namespace

''' <summary>
''' Each value is a power of two, so one track can be several kinds at once; Normal is 0, meaning no
''' bits are set, so test it by equality rather than with And.
''' </summary>
Public Enum TrackType
    Normal = 0
    Hidden = 1
    Mainline = 2
    Unload = 4
    Turntable = 8
    Crossing = 16
    Hump = 32
    Load = 64
    Fuel = 128
    Wash = 256
    Repair = 512
    Inspect = 1024
    Retarder = 2048
    Highway = 4096
    TTLead = 8192
    Electric = 16384
End Enum

''' <summary>
''' These are not flags: Load Or Unload would give 15, which is Inspect, so the combined case has
''' its own value, LoadUnload = 9.
''' </summary>
Public Enum TrackColorID
    Normal = 0

    Mainline = 1

    Unload = 7
    Load = 8
    LoadUnload = 9
    ConnectedExit = 10
    LocalExit = 11

    Fuel = 12
    Wash = 13
    Repair = 14
    Inspect = 15

    TTLead = 16
End Enum

Public Enum TrackLabelTypeID
    NoLabel = -1

    Building = 0
    Track = 1
    Street = 2
    Area = 3
    City = 4
    Railroad = 5
End Enum

Public Enum TrackTextColorID
    Normal = 0

    Unload = 22
    Load = 23
    LoadUnload = 24
End Enum

''' <summary>
''' Some is 0, so an OptionalState field that was never set reads as Some.
''' </summary>
Public Enum OptionalState
    Some
    None
End Enum

Public Enum RepairTrigger
    RandomWithDistance
    TerminalInspection
    Loading
    Unloading
    Collision
    PreTerminalInspection
End Enum

Public Enum ParentChildState
    Parent
    MappedChild
    VirtualChild
End Enum

Public Enum MapClassification
    MajorYard
    MediumYard
    SmallYard
    IMHub
    IMTerminal
    LargeIndustry
    MediumIndustry
    SmallIndustry
    Child
    Virtual
End Enum

Public Enum TrainFileFormat
    V1
    V2
End Enum

''' <summary>
''' Members up to Shortline take the values 0 through 8 in order, and Tutorial and Default are set
''' apart at 1000 and -1.
''' </summary>
Public Enum TSARID
    Passenger
    BNSF
    CN
    CPKC
    CSX
    KCS
    NS
    UP
    Shortline

    Tutorial = 1000
    ''' <summary>
    ''' Default is bracketed because it is a VB keyword.
    ''' </summary>
    [Default] = -1
End Enum

Public Enum RailroadTags
    None = 0
    ClassOne = 1
End Enum

Public Enum FYMDirectXTimer
    Reset
    Start
    [Stop]
    Advance
    GetAbsoluteTime
    GetApplicationTime
    GetElapsedTime
End Enum

''' <summary>
''' UnknownPool is 0, so it is the value of any pool field that was never set.
''' </summary>
Public Enum PoolType
    UnknownPool
    NoPool
    ShipperPool
    DedicatedService
End Enum

''' <summary>
''' Railroads combine with Or; for example, NS Or UP gives 68, and None (0) means no railroad.
''' </summary>
<FlagsAttribute()> Public Enum IMRailroads
    None = 0
    CPKC = 1
    CN = 2
    NS = 4
    CSXT = 8
    KCS = 16
    BNSF = 32
    UP = 64
    FEC = 128
    IAIS = 256
End Enum

<FlagsAttribute()> Public Enum CarBehaviours
    None = 0
    Passenger = 1
    Intermodal = 2
    Autorack = 4
    Roadrailer = 8
    FreeRoam = 16
End Enum

Public Enum VehicleActivity
    Repaired
    HomeShopped
    Serviced
    Collision
    BadOrdered
    RefusedForLoading
    RouteToShopAfterUnloading
    Loaded
    Unloaded
End Enum

''' <summary>
''' The values start at 1, so the default value 0 matches no member.
''' </summary>
Public Enum TimedActivityID
    TimedRepairActivity = 1
End Enum
