' Provides the vehicle type codes and limits, a factory that builds the right vehicle subclass
' from its one-letter type code, color formatting for saved data, and the grouping of consecutive
' articulated cars into carsets. AddCarToArticCarset takes each vehicle together with the vehicle
' before it, because it decides from that pair whether the car continues the previous carset or
' starts a new one. So it depends on being fed vehicles in train order.
Option Explicit On

Public Module VehicleUtilities
    Public Const VEHICLE_TYPE_FREIGHTCAR As String = "F"
    Public Const VEHICLE_TYPE_LOCOMOTIVE As String = "E"
    Public Const VEHICLE_TYPE_CABOOSE As String = "C"
    Public Const VEHICLE_TYPE_IMCRANE As String = "I"

    Public Const CAR_TYPE_ID_LOCOMOTIVE As Integer = 1
    Public Const CAR_TYPE_ID_CABOOSE As Integer = 3
    Public Const CAR_TYPE_ID_IMCRANE As Integer = 16

    ''' <summary>
    ''' These set the locomotive fuel range in miles and the number of history lines kept per car
    ''' and per locomotive.
    ''' </summary>
    Public Const MAX_LOCO_FUEL_MILES As Single = 3000.0F
    Public Const MAX_CAR_HISTORY_LINES As Integer = 100
    Public Const MAX_LOCO_HISTORY_LINES As Integer = 500

    Public Enum ArticType
        Unarticulated
        Artic5_Unit1of5_A
        Artic5_Unit2of5_E
        Artic5_Unit3of5_D
        Artic5_Unit4of5_C
        Artic5_Unit5of5_B
        Artic3_Unit1of3_A
        Artic3_Unit2of3_C
        Artic3_Unit3of3_B
        Artic2_Unit1of2_A
        Artic2_Unit2of2_B
    End Enum

    ''' <summary>
    ''' Maps each one-letter code to a new instance of its subclass; any other string throws.
    ''' </summary>
    Public Function CreateVehicle(ByVal vehicleTypeString As String) As Vehicle
        If vehicleTypeString = VEHICLE_TYPE_FREIGHTCAR Then
            Return New Car
        ElseIf vehicleTypeString = VEHICLE_TYPE_LOCOMOTIVE Then
            Return New Locomotive
        ElseIf vehicleTypeString = VEHICLE_TYPE_CABOOSE Then
            Return New Caboose
        ElseIf vehicleTypeString = VEHICLE_TYPE_IMCRANE Then
            Return New IntermodalCrane
        Else
            Throw New Exception("Unknown vehicle car type: '" & vehicleTypeString & "'")
        End If
    End Function

    ''' <summary>
    ''' Creates a new vehicle of the same kind as the given one, chosen by that vehicle's TypeGroup
    ''' code.
    ''' </summary>
    Public Function CreateVehicle(ByVal vehicle As Vehicle) As Vehicle
        Return CreateVehicle(vehicle.TypeGroup)
    End Function


    ''' <summary>
    ''' Each color becomes "&amp;H" plus the hex of its OLE value, which holds red in the low byte,
    ''' and the three results are joined with colons.
    ''' </summary>
    Public Function FormatColorString(ByVal color1 As Color, ByVal color2 As Color, ByVal color3 As Color) As String
        Dim sa As String() = {"", "", ""}

        Dim ix As Integer = 0
        For Each c As Color In {color1, color2, color3}
            sa(ix) = "&H" & ColorConvert.Hex(ColorTranslator.ToOle(c))
            ix += 1
        Next

        Return String.Join(":", sa)
    End Function

    ''' <summary>
    ''' Non-articulated cars are ignored; every other car either joins the carset of the car before
    ''' it or starts a new carset.
    ''' </summary>
    Public Sub AddCarToArticCarset(ByVal veh As Vehicle, ByVal prevVeh As Vehicle)
        If Not veh.IsArticulated Then
            Return
        End If

        If IsNothing(prevVeh) OrElse Not prevVeh.IsArticulated Then ' first car of an artic set, or standalone single
            Dim artics As New ArticulatedCarset(veh) : Return
        End If

        If veh.ArticUnitLength <> prevVeh.ArticUnitLength OrElse veh.CarType <> prevVeh.CarType Then ' two different artic types next to one another (ex. 2 TTAX's articed to each other)
            ' The previous carset is marked completed before a new carset starts with this car.
            prevVeh.ArticCarset.MarkCarsetCompleted : Dim artics As New ArticulatedCarset(veh) : Return
        End If

        Dim vArtics As ArticulatedCarset = prevVeh.ArticCarset
        ' Split with no arguments breaks on whitespace, so a name with no space gives one piece
        ' and is treated as having no reporting mark.
        Dim rr() As String = veh.Name.Split
        If Not veh.IsArticEndUnit OrElse rr.Length < 2 Then ' middle of an artic set, length+laterals don't have a reporting mark
            vArtics.AddCar(veh) : Return
        End If

        ' An end unit whose name contains the current set's reporting mark joins that set; any
        ' other end unit marks the old set completed and starts a new one.
        If veh.Name.Contains(vArtics.ReportingMark) Then
            vArtics.AddCar(veh)
        Else
            vArtics.MarkCarsetCompleted()
            Dim artics As New ArticulatedCarset(veh)
        End If
    End Sub

End Module
