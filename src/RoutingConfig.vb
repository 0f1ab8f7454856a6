''' <summary>
''' Holds distance bounds for routing loaded and empty cars, each as a minimum and a maximum.
''' </summary>
Public Structure RoutingConfig
    Public MinLoadDistance As Double
    Public MaxLoadDistance As Double
    Public MinEmptyDistance As Double
    Public MaxEmptyDistance As Double
End Structure
