''' <summary>
''' Maps reporting marks to registered car owners and their routing types. CarOwner keeps a set of
''' marks checked by ContainsMark, plus a primary mark whose railroad is resolved by name on first
''' read and then kept. CarOwnerLookup scans owners in registration order, returns the first whose
''' set holds the mark, and caches every answer, misses included. RegisterOwner and Clear empty that
''' cache.
''' </summary>
Public Class CarOwner
    Public Sub New()
    End Sub
    Property RoutingType As RoutingType
    Property PrimaryMark As ReportingMark
    ReadOnly Property PrimaryRR As Railroad
        Get
            If _PrimaryRR Is Nothing Then
                ' Not yet populated, so do it
                For Each r As Railroad In GameData.Railroads.Values
                    ' A railroad matches when its Name equals the mark text, and the first match
                    ' found is used. Once stored in _PrimaryRR, later changes to PrimaryMark have
                    ' no effect.
                    If r.Name = PrimaryMark.Mark Then
                        _PrimaryRR = r
                        Exit For
                    End If
                Next
                ' We haven't found a matching railroad.
                ' Fall back to railroad 0, because it has to be something.
                If _PrimaryRR Is Nothing Then
                    _PrimaryRR = GameData.Railroads.Item(0)
                End If
            End If
            Return _PrimaryRR
        End Get
    End Property
    Private _PrimaryRR As Railroad
    Private Property Marks As New HashSet(Of ReportingMark)
    Property Name

    ''' <summary>
    ''' Adds a reporting mark as alternate to the primary one.
    ''' </summary>
    ''' <param name="mark"></param>
    Public Sub AddMark(mark As ReportingMark)
        Marks.Add(mark)
    End Sub
    Public Function ContainsMark(mark As ReportingMark) As Boolean
        Return Marks.Contains(mark)
    End Function
End Class

Public Class CarOwnerLookup
    Public Sub New()

    End Sub

    Private cachedLookup As New Dictionary(Of ReportingMark, CarOwner)
    Private registeredOwners As New List(Of CarOwner)

    Public Function GetCarOwner(mark As ReportingMark) As CarOwner
        If mark Is Nothing Then
            Return Nothing
        End If
        ' A cached Nothing records a miss, and ContainsKey still finds it, so misses are not
        ' rescanned.
        If cachedLookup.ContainsKey(mark) Then
            Return cachedLookup(mark)
        End If

        Dim res As CarOwner = Nothing
        For Each owner In registeredOwners
            If owner.ContainsMark(mark) Then
                res = owner
                Exit For
            End If
        Next
        cachedLookup(mark) = res
        Return res
    End Function
    Public Function GetRoutingType(mark As ReportingMark) As RoutingType
        If mark Is Nothing Then
            Return RoutingType.PrivateOwner
        End If

        Return GetRoutingType(GetCarOwner(mark))
    End Function
    Public Function GetRoutingType(owner As CarOwner) As RoutingType
        If owner IsNot Nothing Then
            Return owner.RoutingType
        Else
            ' An unknown mark gets the same PrivateOwner result as a Nothing mark.
            Return RoutingType.PrivateOwner
        End If
    End Function

    Public Sub RegisterOwner(owner As CarOwner)
        registeredOwners.Add(owner)
        ' Clearing the cache lets a mark that was cached as a miss find the newly added owner.
        cachedLookup.Clear()
    End Sub

    Public Sub Clear()
        registeredOwners.Clear()
        cachedLookup.Clear()
    End Sub
End Class
