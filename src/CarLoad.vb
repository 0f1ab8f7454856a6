''' <summary>
''' Represents a type of load carryable by a Car.
''' </summary>
Public Class CarLoad

#Region "Instance Properties"
Public Property ID As Integer
Public Property CarType As CarType
Public Property Name As String

''' <summary>
''' Clamped to 0..1 on set, e.g. 1.4 gives 1.0 and -0.5 gives 0.0; defaults to 1.0.
''' </summary>
Public Property MinWeightFactor As Double
    Get
        Return Me._minWeightFactor
    End Get
    Set(ByVal value As Double)
        Me._minWeightFactor = Math.Min(1.0, Math.Max(0.0, value))
    End Set
End Property
    Private _minWeightFactor As Double = 1.0

''' <summary>
''' Clamped the same way, independently of MinWeightFactor, so the minimum can exceed the maximum.
''' </summary>
Public Property MaxWeightFactor As Double
    Get
        Return Me._maxWeightFactor
    End Get
    Set(ByVal value As Double)
        Me._maxWeightFactor = Math.Min(1.0, Math.Max(0.0, value))
    End Set
End Property
    Private _maxWeightFactor As Double = 1.0
#End Region

End Class
