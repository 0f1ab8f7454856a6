Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq

''' <summary>
''' A JsonConversion utility which when serialising will serialise a CarRoutingGroup as its name (string)
''' When deserializing, will convert this string back to a CarRoutingGroup
''' </summary>
Public Class JSONCarRoutingGroupNameOnlyConverter
    Inherits JsonConverter

    ''' <summary>
    ''' Writes a list of routing groups as a JSON array of their names only.
    ''' </summary>
    Public Overrides Sub WriteJson(writer As JsonWriter, value As Object, serializer As JsonSerializer)
        Dim valArray As New JArray

        For Each crg As CarRoutingGroup In CType(value, List(Of CarRoutingGroup))
            valArray.Add(crg.Name)
        Next
        ' And serialise
        valArray.WriteTo(writer)
    End Sub

    Public Overrides Function ReadJson(reader As JsonReader, objectType As System.Type, existingValue As Object, serializer As JsonSerializer) As Object
        ' Deserialise
        Dim arr As List(Of CarRoutingGroup) = New List(Of CarRoutingGroup)

        ' A JSON null reads back as an empty list, not Nothing.
        If reader.TokenType = JsonToken.Null Then
            Return arr
        End If

        ' Each name must match, exactly and case-sensitively, a group already loaded in
        ' GameData.CarRoutingGroups. An unknown name throws KeyNotFoundException. Results are the
        ' shared instances, not copies.
        For Each val As String In JToken.ReadFrom(reader)
            Dim crg As CarRoutingGroup = Nothing
            For Each rg In GameData.CarRoutingGroups
                If rg.Name = val Then crg = rg : Exit For
            Next
            If crg Is Nothing Then Throw New KeyNotFoundException(String.Format("Could not find car routing group: '{0}'", val))
            arr.Add(crg)
        Next
        ' Return the deserialised value
        Return arr
    End Function

    Public Overrides Function CanConvert(ByVal objectType As System.Type) As Boolean
        Return objectType Is GetType(CarRoutingGroup)
    End Function
End Class
