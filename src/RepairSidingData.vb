''' <summary>
''' Describes a repair siding numbered 100 to 199 whose cars are tied to an owner reporting mark. It
''' writes itself as a colon-separated Siding= line and builds a HomeShopForRepairDestination
''' carrying the same number, industry name, routing groups, weight and owner mark.
''' </summary>
Public Class RepairSidingData
    Inherits SidingData

    Property OwnerReportingMark As String = ""

    Public Overrides Function ToFYMYardsString() As String
        ' The owner mark comes last, after the routing groups, so an empty mark still leaves a
        ' trailing colon.
        Return String.Format("Siding={0}:{1}:{2}:{3}:{4}", Number, IndustryName, Weight, CarRoutingGroupsString, OwnerReportingMark)
    End Function

    Public Overrides Function ToCarDestination(map As MapData) As CarDestination
        Dim dest As New HomeShopForRepairDestination
        With dest
            .Map = map
            .SidingNumber = Me.Number
            .IndustryName = Me.IndustryName
            .CarRoutingGroups = Me.ParseCarRoutingGroups()
            .OwnerReportingMark = New ReportingMark(OwnerReportingMark)
        End With
        dest.SetWeight(Me.Weight, Nothing, False)
        Return dest
    End Function

    ''' <summary>
    ''' Validate that the sidingnumber is correct
    ''' </summary>
    ''' <param name="number"></param>
    ''' <remarks></remarks>
    Protected Overrides Sub ValidateSidingNumber(number As Integer)

        ' Accepts 100 through 199 inclusive, so 200 throws.
        If Not (100 <= number AndAlso number < 200) Then Throw New Exception("Invalid RepairSidingData number: " & number)

    End Sub

    Public Overrides Function ToString() As String
        Return String.Format("Repair Siding {0} ({1})", Number, IndustryName)
    End Function

End Class
