Public NotInheritable Class TSARUtil
    ''' <summary>
    ''' Holds one database per TSARID for the whole process.
    ''' </summary>
    Public Shared ReadOnly TSARDatabases As New Dictionary(Of TSARID, TSARDatabase)

    Public Sub New()
    End Sub

    Public Shared Function GetTSARDatabase(tsarID As TSARID) As TSARDatabase
        ' Throws KeyNotFoundException for a TSARID that is not registered. GetTSAR checks for this
        ' instead.
        Return TSARDatabases(tsarID)
    End Function

    Public Shared Function GetTSAR(tsarIDString As String) As TSARRoute
        'get the tsar from the tsaridstring
        Dim tsarsplit As String() = tsarIDString.Split("-"c)
        If tsarsplit.Length <> 3 Then Return Nothing
        Dim tsarID As TSARID = CType([Enum].Parse(GetType(TSARID), tsarsplit(0)), TSARID)
        Dim routetypeid As Integer = CInt(tsarsplit(1))
        Dim routeid As Integer = CInt(tsarsplit(2))

        If Not TSARDatabases.ContainsKey(tsarID) Then Return Nothing

        Dim tdb As TSARDatabase = TSARDatabases(tsarID)

        Dim tsar As TSARRoute = tdb.GetTSARRoute(routetypeid, routeid)

        Return tsar
    End Function

    ''' <summary>
    ''' Checks if a TSAR is an interchange TSAR and returns true if it is.
    ''' </summary>
    ''' <param name="tsarRoute">The TSAR to be checked.</param>
    ''' <returns>True if the given TSAR is an interchange TSAR; false otherwise. </returns>
    Public Shared Function IsInterchangeTSAR(ByVal tsarRoute As TSARRoute) As Boolean
        ' Notes must not be Nothing.
        Return tsarRoute.Notes.StartsWith("*IC")
    End Function

    ''' <summary>
    ''' Given a TSAR that is an interchange TSAR, this function finds the interchange route and returns it.
    ''' </summary>
    ''' <param name="tsarRoute">The interchange TSAR to be checked.</param>
    ''' <returns>The interchange route associated with the given TSAR, or null if no such route exists, or
    ''' the given TSAR is not an interchange TSAR.</returns>
    Public Shared Function GetInterchangeTSAR(ByVal tsarRoute As TSARRoute) As TSARRoute
        ' The notes are split on "*", and the fourth field must hold a numeric
        ' "database-type-route" such as "2-3-12". This does not check IsInterchangeTSAR. The
        ' target database must be registered.
        Dim noteFields As String() = tsarRoute.Notes.Split("*"c)
        If noteFields.Length < 5 Then Return Nothing
        Dim routeIDParts As String() = noteFields(3).Split("-"c)

        Dim otherDB As TSARDatabase = GetTSARDatabase(CType(CInt(routeIDParts(0)), TSARID))

        Return otherDB.GetTSARRoute(CInt(routeIDParts(1)), CInt(routeIDParts(2)))
    End Function

End Class
