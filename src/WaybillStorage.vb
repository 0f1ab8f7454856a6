''' <summary>
''' Remembers recent routing decisions as waybills, so that successive cars of one parent type
''' leaving an origin go to the same place. Loaded and empty waybills are kept apart but handled by
''' the same pair of private helpers. Generating a waybill counts the triggering car as its first
''' carload, and each later lookup uses up carloads until the waybill is removed.
''' </summary>
Public Class WaybillStorage
	' Organizes by ct.ParentType
	Private StoredLoadedWaybills As New Dictionary(Of WaybillID, Waybill)
	Private StoredEmptyWaybills As New Dictionary(Of WaybillID, Waybill)

	''' <summary>
	''' Used as a dictionary key through the structure's default field-by-field equality on origin
	''' and car type.
	''' </summary>
	Private Structure WaybillID
		Dim origin As LoadOrUnloadDestination
		Dim ct As CarType
	End Structure

	Private Function GetWaybillID(ByVal origin As LoadOrUnloadDestination, ByVal ct As CarType) As WaybillID
		Return New WaybillID With {.origin = origin, .ct = ct.ParentType}
	End Function

	Private Function GetWaybillDestination(ByVal waybills As Dictionary(Of WaybillID, Waybill), ByVal origin As LoadOrUnloadDestination, ByVal ct As CarType, ByVal articSize As Integer) As LoadOrUnloadDestination
		Dim wID As WaybillID = GetWaybillID(origin, ct)
		If waybills.ContainsKey(wID) Then
			Dim ret As Waybill = waybills(wID)
			' The destination is still returned when this takes the count to zero or below. For
			' example, 1 remaining with articSize 2 leaves -1, removes the waybill, and returns
			' its destination.
			ret.NumCarloads -= articSize
			If ret.NumCarloads <= 0 Then
				waybills.Remove(wID)
			End If
			Return ret.Destination
		Else
			Return ElroBex.GameData.CarDestinations.UnassignedDestination
		End If
	End Function

	Public Function GetLoadedWaybillDestination(ByVal origin As LoadOrUnloadDestination, ByVal ct As CarType, Optional ByVal articSize As Integer = 1) As LoadOrUnloadDestination
		Return GetWaybillDestination(StoredLoadedWaybills, origin, ct, articSize)
	End Function

	Public Function GetEmptyWaybillDestination(ByVal origin As LoadOrUnloadDestination, ByVal ct As CarType, Optional ByVal articSize As Integer = 1) As LoadOrUnloadDestination
		Return GetWaybillDestination(StoredEmptyWaybills, origin, ct, articSize)
	End Function

	Private Sub GenerateWaybill(ByVal waybills As Dictionary(Of WaybillID, Waybill), ByVal origin As LoadOrUnloadDestination, ByVal dest As LoadOrUnloadDestination, ByVal ct As CarType, ByVal articSize As Integer)
		If dest.IsUnassigned Then
			Return
		End If
		' The triggering car counts against the random size. For example, a size of 4 with
		' articSize 1 stores 3 carloads for later cars, and a size of 1 stores nothing.
		Dim carloads As Integer = ct.GetRandomWaybillSize - articSize
		If carloads <= 0 Then
			Return
		End If
		Dim w As New Waybill With {.NumCarloads = carloads, .CarType = ct, .Destination = dest}
		Dim wID As WaybillID = GetWaybillID(origin, ct)
		' Replaces any existing waybill for the same origin and parent type.
		waybills(wID) = w
	End Sub

	Public Sub GenerateLoadedWaybill(ByVal origin As LoadOrUnloadDestination, ByVal dest As LoadOrUnloadDestination, ByVal ct As CarType, Optional ByVal articSize As Integer = 1)
		GenerateWaybill(StoredLoadedWaybills, origin, dest, ct, articSize)
	End Sub

	Public Sub GenerateEmptyWaybill(ByVal origin As LoadOrUnloadDestination, ByVal dest As LoadOrUnloadDestination, ByVal ct As CarType, Optional ByVal articSize As Integer = 1)
		GenerateWaybill(StoredEmptyWaybills, origin, dest, ct, articSize)
	End Sub
End Class
