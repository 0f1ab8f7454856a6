Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq

''' <summary>
''' Json converter to allow custom serialisation of RepairTriggers. (serialises them as
''' the enum string value instead of as an int.)
''' </summary>
Public Class JSONRepairTriggerConverter
    Inherits JsonConverter

    ''' <summary>
    ''' Writes the member name, so renaming a RepairTrigger member changes what is written and stops
    ''' older stored names from parsing.
    ''' </summary>
    Public Overrides Sub WriteJson(writer As JsonWriter, value As Object, serializer As JsonSerializer)
        ' Serialise RepairTrigger as string rather than as default int value
        Dim trigger As RepairTrigger = value
        Dim strVal As New JValue(trigger.ToString())
        strVal.WriteTo(writer)
    End Sub

    Public Overrides Function ReadJson(reader As JsonReader, objectType As System.Type, existingValue As Object, serializer As JsonSerializer) As Object
        ' Deserialise
        Dim strToken As JValue = JToken.Load(reader)
        Dim eventTriggerType As RepairTrigger
        ' Enum.TryParse here is case-sensitive and also accepts numeric strings. Any other string
        ' throws.
        If Not [Enum].TryParse(CStr(strToken), eventTriggerType) Then Throw New Exception("Unrecognised VehicleActivity: " & CStr(strToken))

        ' Return the deserialised value
        Return eventTriggerType
    End Function

    Public Overrides Function CanConvert(ByVal objectType As System.Type) As Boolean
        Return objectType Is GetType(RepairTrigger)
    End Function
End Class
