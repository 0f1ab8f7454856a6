''' <summary>
''' Vehicle filters. CarFilter turns away every non-Car vehicle and hands cars to _Allows, which the
''' subclasses implement by reporting mark or by exact car type.
''' </summary>
Public MustInherit Class VehicleFilter
   Public MustOverride Function Allows(veh As Vehicle) As Boolean

End Class
Public MustInherit Class CarFilter
   Inherits VehicleFilter
   Protected MustOverride Function _Allows(c As Car) As Boolean

   Public Overrides Function Allows(veh As Vehicle) As Boolean
      If TypeOf veh IsNot Car Then
         Return False
      Else
         Return _Allows(veh)
      End If
   End Function
End Class
Public Class ReportingMarkCarFilter
   Inherits CarFilter
   Private _ReportingMarks As New HashSet(Of String)

   Public Sub AddReportingMark(mark As String)
      _ReportingMarks.Add(mark.ToUpper)
   End Sub
   Public Sub AddReportingMarks(marks As IEnumerable(Of String))
      For Each mark As String In marks
         AddReportingMark(mark)
      Next
   End Sub
   Protected Overrides Function _Allows(c As Car) As Boolean
      ' The mark is the first whitespace-separated word of the car name, upper-cased like the
      ' stored marks, so "abc 123" matches a stored ABC.
      Dim reportingMark As String = c.Name.Split()(0).ToUpper
      Return _ReportingMarks.Contains(reportingMark)
   End Function
End Class
Public Class CarTypeFilter
   Inherits CarFilter
   Private _CarTypes As New HashSet(Of CarType)

   Public Sub AddCarType(ct As CarType)
      _CarTypes.Add(ct)
   End Sub
   Protected Overrides Function _Allows(c As Car) As Boolean
      ' Matches the exact type only, with no parent-type mapping.
      Return _CarTypes.Contains(c.CarType)
   End Function
End Class
