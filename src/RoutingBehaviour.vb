''' <summary>
''' Names five routing behaviours, implicitly numbered zero to four in declaration order.
''' </summary>
Public Enum RoutingBehaviour
    Passenger
    IMAutorack
    FreeRoam
    PreferOrigin
    PreferOriginArea
End Enum
