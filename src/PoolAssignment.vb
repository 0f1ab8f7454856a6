''' <summary>
''' Pairs a car destination with a pool type, and ties the two together so that an unassigned
''' destination counts as having no pool. Routers use Parse and GetLike to build assignments, and
''' GetUnassigned to clear them. IsAssigned is True only when the pool type is not NoPool and the
''' destination is assigned.
''' </summary>
Public Class PoolAssignment
	Public Property Destination As LoadOrUnloadDestination
		Get
			Return _Destination
		End Get
		Set(value As LoadOrUnloadDestination)
			' Only an unassigned value resets the pool type. Assigning a real destination leaves
			' PoolType as it was.
			If value.IsUnassigned Then
				PoolType = ElroBex.PoolType.NoPool
			End If
			_Destination = value
		End Set
	End Property
	Private _Destination As LoadOrUnloadDestination
	Public Property PoolType As PoolType

	Public Shared Function Parse(ByVal dest As CarDestination, ByVal poolType As PoolType)
		' Non-reassignable destinations never start a pool. The poolType argument is then dropped.
		If dest.IsUnassigned OrElse Not dest.Reassignable Then
			Return GetUnassigned()
		Else
			Dim pa As New PoolAssignment
			pa.Destination = dest
			pa.PoolType = poolType
			Return pa
		End If
	End Function

	Public Shared Function GetUnassigned() As PoolAssignment
		Dim pa As New PoolAssignment
		pa.Destination = GameData.CarDestinations.UnassignedDestination
		pa.PoolType = ElroBex.PoolType.NoPool
		Return pa
	End Function

	Public Shared Function GetLike(ByVal assignment As PoolAssignment, ByVal dest As LoadOrUnloadDestination) As PoolAssignment
		If Not assignment.IsAssigned Then
			Return GetUnassigned()
		Else
			Dim ret As New PoolAssignment
			' PoolType is set after Destination, so the setter's reset to NoPool for an unassigned
			' dest is overwritten. IsAssigned still returns False in that case, because it also
			' checks the destination.
			ret.Destination = dest
			ret.PoolType = assignment.PoolType
			Return ret
		End If
	End Function

	Public ReadOnly Property IsAssigned As Boolean
		Get
			Return PoolType <> ElroBex.PoolType.NoPool AndAlso Destination.IsAssigned
		End Get
	End Property

	Public ReadOnly Property IsUnknownPoolType As Boolean
		Get
			Return PoolType = ElroBex.PoolType.UnknownPool
		End Get
	End Property

	Public Overrides Function ToString() As String
		Return String.Format("Pool Assignment {0} <{1}>", [Enum].GetName(GetType(PoolType), PoolType), Destination.ToString)
	End Function

	Public ReadOnly Property PoolTypeName As String
		Get
			Select Case PoolType
				Case PoolType.ShipperPool
					Return "Shipper pool"
				Case PoolType.DedicatedService
					Return "Dedicated service"
				Case PoolType.NoPool
					Return "No pool"
				Case PoolType.UnknownPool
					Return "Unknown pool"
				Case Else
					' Reached for any enum value other than the four handled above.
					Throw New Exception("Unknown pool type: " & PoolType)
			End Select
		End Get
	End Property
End Class
