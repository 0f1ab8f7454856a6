Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq
Imports System.Collections.Generic

Public Class JSONReportingMarkHashSetConverter
	Inherits JsonConverter

    Public Overrides Sub WriteJson(ByVal writer As JsonWriter, ByVal value As Object, ByVal serializer As JsonSerializer)
        Dim s As HashSet(Of ReportingMark) = CType(value, HashSet(Of ReportingMark))
        Dim jarr As New JArray(From mark In s Select mark.Mark)
        jarr.WriteTo(writer)
    End Sub

    Public Overrides Function ReadJson(ByVal reader As JsonReader, ByVal objectType As Type, ByVal existingValue As Object, ByVal serializer As JsonSerializer) As Object
        If reader.TokenType = JsonToken.Null Then Return New HashSet(Of ReportingMark)
        Dim jarr As JArray = JArray.Load(reader)
        Return New HashSet(Of ReportingMark)(From v As JValue In jarr Select ReportingMark.GetReportingMark(CStr(v)))
    End Function

    Public Overrides Function CanConvert(ByVal objectType As Type) As Boolean
        Return objectType Is GetType(HashSet(Of ReportingMark))
    End Function

End Class

Public Class JSONCarTypeHashSetConverter
	Inherits JsonConverter

	Public Overrides Sub WriteJson(ByVal writer As JsonWriter, ByVal value As Object, ByVal serializer As JsonSerializer)
		Dim s As HashSet(Of CarType) = CType(value, HashSet(Of CarType))
		Dim jarr As New JArray(From t In s Select CInt(t.TypeID))
		jarr.WriteTo(writer)
	End Sub

	Public Overrides Function ReadJson(ByVal reader As JsonReader, ByVal objectType As Type, ByVal existingValue As Object, ByVal serializer As JsonSerializer) As Object
		If reader.TokenType = JsonToken.Null Then Return New HashSet(Of CarType)
		Dim jarr As JArray = JArray.Load(reader)
		Return New HashSet(Of CarType)(From v As JValue In jarr Select GameData.CarTypes(CInt(v)))
	End Function

	Public Overrides Function CanConvert(ByVal objectType As Type) As Boolean
		Return objectType Is GetType(HashSet(Of CarType))
	End Function

End Class

Public Class JSONMapDataToIDConverter
    Inherits JsonConverter

    Public Overrides Sub WriteJson(ByVal writer As JsonWriter, ByVal value As Object, ByVal serializer As JsonSerializer)
        Dim m As MapData = CType(value, MapData)
        Dim jv As New JValue(CInt(m.ID))
        jv.WriteTo(writer)
    End Sub

    Public Overrides Function ReadJson(ByVal reader As JsonReader, ByVal objectType As Type, ByVal existingValue As Object, ByVal serializer As JsonSerializer) As Object
        Dim jv As JValue = CType(JToken.Load(reader), JValue)
        Dim id As MapID = MapID.FromInt(CInt(jv))
        If Not GameData.Maps.ContainsKey(id) Then Throw New KeyNotFoundException("Map ID " & id.ToString & " not found")
        Return GameData.Maps(id)
    End Function

    Public Overrides Function CanConvert(ByVal objectType As Type) As Boolean
        Return objectType Is GetType(MapData)
    End Function

End Class
