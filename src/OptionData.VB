Public Class OptionData

	Public name As String
	Public displayText As String
	Public optionType As String
	Public defaultValue As String
	Public validSettings As New List(Of String)

	Public Sub New(ByVal name As String, ByVal displayText As String, ByVal optionType As String, ByVal defaultValue As String, Optional ByVal validSettings As String() = Nothing)
		Me.name = name
		Me.displayText = displayText
		Me.optionType = optionType
		Me.defaultValue = defaultValue
		If Not IsNothing(validSettings) Then
			For Each s As String In validSettings
				Me.validSettings.Add(s)
			Next
		End If
	End Sub

End Class
