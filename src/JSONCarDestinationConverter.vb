Imports Newtonsoft.Json
Imports Newtonsoft.Json.Converters
Imports Newtonsoft.Json.Linq

''' <summary>
''' Picks the concrete CarDestination subclass whose class Name equals the JSON "Type" value. Only
''' types listed in DestinationTypes can be created.
''' </summary>
Public Class JSONCarDestinationConverter
    Inherits CustomCreationConverter(Of CarDestination)

    ''' <summary>
    ''' Custom destination classes
    ''' </summary>
    Private Shared ReadOnly DestinationTypes() As System.Type = {GetType(HomeShopForRepairDestination)}

    ' Uses the "Type" property to override object type
    Private _objectType As System.Type = Nothing

    Public Overrides Function ReadJson(ByVal reader As JsonReader, _
      ByVal objectType As Type, ByVal existingValue As Object, _
      ByVal serializer As JsonSerializer) As Object

        ' load JObject from stream
        Dim jsonObject As JObject = JObject.ReadFrom(reader)

        ' determine type based on file protocol
        Dim objectName As String = jsonObject("Type").ToString()

        'Look for custom car destinations
        _objectType = Nothing
        For Each desttype As System.Type In DestinationTypes
            If desttype.Name = objectName Then
                _objectType = desttype
                Exit For
            End If
        Next desttype

        'If we didn't find it, throw an error (we could just use GenericCarDestination here), but I'd like to know when something new is added)
        If _objectType Is Nothing Then
            ' An unlisted Type value fails loudly rather than falling back to a default type.
            Throw New NotImplementedException("Unknown destination type: " & objectName)
        End If

        ' call base.ReadJson() to do actual object creation, 
        ' exploiting default serialization behavior
        Return MyBase.ReadJson( _
          jsonObject.CreateReader(), objectType, existingValue, serializer _
          )
    End Function

    ''' <summary>
    ''' Create an instance of the derived type
    ''' </summary>
    Public Overrides Function Create(objectType As System.Type) As CarDestination
        ' The chosen type needs a public parameterless constructor.
        Return _objectType.GetConstructor(New System.Type() {}).Invoke(New Object() {})
    End Function
End Class
