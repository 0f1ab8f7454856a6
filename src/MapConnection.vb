''' <summary>
''' Identity is the target map ID plus both exit numbers. FromMap and the ferry, reversal and vID
''' flags play no part in equality.
''' </summary>
Public Class MapConnection
    Implements IEquatable(Of MapConnection)

    ''' <summary>
    ''' Exit number for this yard/track from which the connection leaves from the maps side
    ''' </summary>
    Public Property FromExit() As Integer

    ''' <summary>
    ''' The map the connection leaves from
    ''' </summary>
    Public Property FromMap() As MapData

    ''' <summary>
    ''' ID of the map the connection leads to
    ''' </summary>
    Public Property ToMapID() As MapID

    ''' <summary>
    ''' The map the connection leads to
    ''' </summary>
    Public ReadOnly Property ToMap() As MapData
        Get
            ' Looked up on every call, so it throws if ToMapID is not in GameData.Maps.
            Return GameData.Maps(ToMapID)
        End Get
    End Property

    ''' <summary>
    ''' Exit number on the map the connection leads to
    ''' </summary>
    Public Property ToExit() As Integer

    ''' <summary>
    ''' returns the to exit id formatted as a string to properly display vID exit crossings.
    ''' </summary>
    Public ReadOnly Property ToExitDisplay() As String
        Get
            ' vID connections show "vID" in place of their exit number.
            If IsVIDConn = True Then
                Return "vID"

            Else
                Return Me.ToExit.ToString

            End If
        End Get
    End Property

    ''' <summary>
    ''' Flagged if the connection is an ferry crossing
    ''' </summary>
    Public Property IsFerry() As Boolean

    ''' <summary>
    ''' Flagged if the connection includes a reversal
    ''' </summary>
    Public Property IncludesReversal() As Boolean

    ''' <summary>
    ''' Flagged if the connection is an exit to a VID card
    ''' </summary>
    Public Property IsVIDConn() As Boolean

    Public Overrides Function ToString() As String
        Return "Exit " & Me.FromExit & " to " & Me.ToMap.ID & " Exit " & Me.ToExitDisplay
    End Function

    Public Overrides Function GetHashCode() As Integer
        ' This calls ToMap, so hashing needs the target map loaded. XOR makes FromExit 1/ToExit 2
        ' and FromExit 2/ToExit 1 hash alike for the same map.
        Return FromExit.GetHashCode Xor ToMap.GetHashCode Xor ToExit.GetHashCode
    End Function

    Public Overrides Function Equals(obj As Object) As Boolean
        ' Returns False for Nothing or any other type without reaching the operator.
        If TypeOf obj Is MapConnection Then
            Return Me = CType(obj, MapConnection)
        Else
            Return False
        End If
    End Function

    Private Function IEquatable_Equals(other As MapConnection) As Boolean Implements IEquatable(Of MapConnection).Equals
        Return Me = other
    End Function

    Public Shared Operator =(a As MapConnection, b As MapConnection)
        ' Neither operand may be Nothing, because both are dereferenced.
        Return a.ToMapID = b.ToMapID AndAlso a.FromExit = b.FromExit AndAlso a.ToExit = b.ToExit
    End Operator

    Public Shared Operator <>(a As MapConnection, b As MapConnection)
        Return Not (a = b)
    End Operator

End Class
