''' <summary>
''' Class containing the data for a railroad in the database
''' </summary>
Public Class Railroad
    Public Overrides Function ToString() As String
        Return Mark.Mark
    End Function

    ''' <summary>
    ''' Equality is by ID alone. If either side is Nothing, the result is False, even when both are.
    ''' </summary>
    Public Shared Operator =(a As Railroad, b As Railroad) As Boolean
        If (a Is Nothing) OrElse (b Is Nothing) Then Return False
        Return (a.ID = b.ID)
    End Operator
    Public Shared Operator <>(a As Railroad, b As Railroad) As Boolean
        If (a Is Nothing) OrElse (b Is Nothing) Then Return False
        Return Not (a.ID = b.ID)
    End Operator

    ''' <summary>
    ''' Return if the RR shares at least one routing group with other.
    ''' </summary>
    Public Function IsSameRoutingGroup(other As Railroad) As Boolean
        ' RailroadRoutingGroup does not override equality, so Intersect matches only the same
        ' group instances, not groups with equal contents. An empty set on either side gives
        ' False.
        Return Me.ConnectingRRRoutingGroups.Intersect(other.ConnectingRRRoutingGroups).Count > 0
    End Function
    Public Function IsSameShortlineGroup(other As Railroad) As Boolean
        ' An empty group means no shortline group, so two railroads with no group are never
        ' treated as the same group.
        If Me.ShortlineGroup = "" OrElse other.ShortlineGroup = "" Then Return False
        Return Me.ShortlineGroup = other.ShortlineGroup
    End Function

    Public Property FullName As String
    Public Property Mark As ReportingMark

    ''' <summary>
    ''' 2 to 6 character reporting mark
    ''' </summary>
    Public ReadOnly Property Name As String
        Get
            Return Mark.Mark
        End Get
    End Property

    ''' <summary>
    ''' Railroad ID
    ''' </summary>
    Public Property ID As Integer


    Public Property Tags As RailroadTags

    Public Property ConnectingRRStrings As New List(Of String)
    ''' <summary>
    ''' HashSet Containing the RoutingGroup for each map this railroad is on
    ''' </summary>
    Public Property ConnectingRRRoutingGroups As New HashSet(Of RailroadRoutingGroup)

    Public Property ShortlineGroup As String = ""

    ''' <summary>
    ''' Returns TRUE if ClassOne tag is set
    ''' </summary>
    Public ReadOnly Property IsClassOne As Boolean
        Get
            Return Me.Tags.HasFlag(RailroadTags.ClassOne)
        End Get
    End Property

    Public Property IsMapOwningRailroad As Boolean = False
End Class

''' <summary>
''' A named set of railroads. Equality is by reference.
''' </summary>
Public Class RailroadRoutingGroup
    Inherits HashSet(Of Railroad)
    Public Property Name As String
End Class
