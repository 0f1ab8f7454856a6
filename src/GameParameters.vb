''' <summary>
''' Tunable bad-order rates and inspection distance, shared through GameData.GameParameters.
''' </summary>
Public Class GameParameters
    Public Property BadOrderRateOnInspection As Double = 0
    Public Property BadOrderRatePerMile As Double = 0.000001
    Public Property MinDistanceForInspection As Integer = 150
End Class
