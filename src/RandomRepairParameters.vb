''' <summary>
''' Bundles the inputs for a random repair check: distance travelled, yard and shop presence, and
''' car type.
''' </summary>
Public Structure RandomRepairParameters
    Public milesTravelled As Double
    Public isTerminalYard As Boolean
    Public isShopPresent As Boolean
    Public carType As CarType
End Structure
