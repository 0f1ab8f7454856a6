''' <summary>
''' Names four routing types, implicitly valued zero to three in listed order.
''' </summary>
Public Enum RoutingType
    Railroad
    Pool
    Leasor
    PrivateOwner
End Enum
