''' <summary>
''' One stored waybill: its remaining carloads, car type and destination.
''' </summary>
Public Class Waybill
	Public Property NumCarloads As Integer
	Public Property CarType As CarType
	Public Property Destination As LoadOrUnloadDestination
End Class
