Option Explicit On
Imports System.Linq

''' <summary>
''' Keeps destinations in a given state and on a given railroad. NO_STATE or Nothing removes that
''' constraint.
''' </summary>
Public Class CarDestinationFilter
    Private Const NO_STATE As Integer = 0

    Public Property State As Integer = NO_STATE
    Public Property Railroad As Railroad = Nothing

    Public Function DoesMatchFilter(ByVal dest As CarDestination) As Boolean
        If dest.IsUnassigned Then Return True
        ' Unassigned destination Is always allowed - it can never be filtered out
        If State <> NO_STATE Then
            If dest.Map.StateID <> State Then Return False
        End If
        If Railroad IsNot Nothing Then
            ' Railroads are compared by reference, not by value.
            If dest.Map.Railroad IsNot Railroad Then Return False
        End If
        Return True
    End Function

    Public Function FilterDestinations(ByVal dests As IEnumerable(Of CarDestination)) As IEnumerable(Of CarDestination)
        ' Evaluated lazily, so State and Railroad are read only when the result is enumerated.
        Return dests.Where(Function(dest As CarDestination) DoesMatchFilter(dest))
    End Function
End Class
