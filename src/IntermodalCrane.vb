''' <summary>
''' Models an intermodal crane as a vehicle with a fixed name, description, horsepower (50), length
''' (10) and weight (2000). The constructor takes its car type from the game data's car-type table,
''' and the type group is always "I".
''' </summary>
Public NotInheritable Class IntermodalCrane
    Inherits Vehicle

    Const IM_CRANE_REPORTING_MARK = "IM Crane"

    Public Overrides ReadOnly Property TypeGroup As String = "I"
    Public Overrides Property CarType As CarType

    Public Overrides Property Name As String
        Get
            Return MyBase.Name
        End Get
        Set(value As String)
            ' The value passed in is ignored, so any assignment, including the constructor's,
            ' stores the fixed crane mark.
            MyBase.Name = IM_CRANE_REPORTING_MARK
        End Set
    End Property

    Public Overrides ReadOnly Property HP As Integer
        Get
            Return 50
        End Get
    End Property
    Public Overrides ReadOnly Property Length As Integer
        Get
            Return 10
        End Get
    End Property
    Public Overrides ReadOnly Property Weight As Integer
        Get
            Return 2000
        End Get
    End Property

    Sub New()
        MyBase.New()
        Me.CarType = GameData.CarTypes.Item(VehicleUtilities.CAR_TYPE_ID_IMCRANE)
        Me.Name = IM_CRANE_REPORTING_MARK
    End Sub

    Public Overrides Function GetDescription() As String
        Return IM_CRANE_REPORTING_MARK
    End Function

End Class
