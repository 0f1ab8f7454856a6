''' <summary>
''' Carries what happened to a vehicle and the map where it happened; both values are set once in
''' the constructor and are read-only afterwards.
''' </summary>
Public Class VehicleActivityEventArgs
    Inherits EventArgs

    Public ReadOnly Property Location As MapData
    Public ReadOnly Property Activity As VehicleActivity

    Public Sub New(ByVal activity As VehicleActivity, ByVal location As MapData)
        Me.Activity = activity
        Me.Location = location
    End Sub

End Class
