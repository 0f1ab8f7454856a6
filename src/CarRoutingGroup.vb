' A named group that matches vehicles by reporting mark and car type, with JSON round-tripping
' both for a single group and for the list-based manager that holds many groups.
Imports Newtonsoft.Json

Public Class CarRoutingGroup
   <JsonConverter(GetType(JSONReportingMarkHashSetConverter))>
   Public Property ReportingMarks As HashSet(Of ReportingMark)
   <JsonConverter(GetType(JSONCarTypeHashSetConverter))>
   Public Property CarTypes As HashSet(Of CarType)
   Public Property Name As String
   ''' <summary>
   ''' Both sets start empty, so a deserialized group whose JSON lacks them matches everything
   ''' instead of holding Nothing.
   ''' </summary>
   Public Sub New()
      'for JSON deserialization
      ReportingMarks = New HashSet(Of ReportingMark)
      CarTypes = New HashSet(Of CarType)
   End Sub
   Public Sub New(groupName As String, reportingMarks As IEnumerable(Of ReportingMark), carTypes As IEnumerable(Of CarType))
      Name = groupName
      ' The inputs are copied into new sets, so later changes to the caller's collections do not
      ' affect the group.
      Me.ReportingMarks = New HashSet(Of ReportingMark)(reportingMarks)
      Me.CarTypes = New HashSet(Of CarType)(carTypes)
   End Sub
   Public Function Matches(mark As ReportingMark, ct As CarType) As Boolean
      ' An empty set acts as a wildcard: with no marks and only a boxcar type listed, any mark on
      ' a boxcar matches.
      If ReportingMarks.Count > 0 Then
         If ReportingMarks.Contains(mark) = False Then
            Return False
         End If
      End If

      If CarTypes.Count > 0 Then
         If CarTypes.Contains(ct) = False Then
            Return False
         End If
      End If

      Return True
   End Function
   Public Function Matches(veh As Vehicle) As Boolean
      ' Uses the parent type, so a child type matches a group that lists its parent.
      Return Matches(veh.ReportingMark, veh.CarType.ParentType)
   End Function
   Public Overrides Function ToString() As String
      Return Name
   End Function
   Public Function ToJSON() As String
      Return JsonConvert.SerializeObject(Me)
   End Function
   Public Shared Function FromJSON(json As String) As CarRoutingGroup
      Return DirectCast(JsonConvert.DeserializeObject(json, GetType(CarRoutingGroup)), CarRoutingGroup)
   End Function
End Class
Public Class CarRoutingGroupManager
   Inherits List(Of CarRoutingGroup)
   Public Sub New()
      'for JSON deserialization
   End Sub
   Public Function ToJSON() As String
      Return JsonConvert.SerializeObject(Me)
   End Function
   Public Shared Function FromJSON(json As String) As CarRoutingGroupManager
      Return DirectCast(JsonConvert.DeserializeObject(json, GetType(CarRoutingGroupManager)), CarRoutingGroupManager)
   End Function
End Class
