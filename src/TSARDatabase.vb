Imports ElroBex.SplitString

Public Class TSARDatabase
    Public Const TUTORIAL_TSAR_TYPE_NAME As String = "Tutorial"
    Public ReadOnly Property ID As TSARID
    Private _tsarTypes As New Dictionary(Of Integer, TSARType)
    Private _tsarRoutes As New Dictionary(Of String, TSARRoute)

    Public Sub New(ByVal filepath As String, ByVal tsarID As TSARID, ByVal logger As SOLVONEXLogger)
        Me.ID = tsarID
        ReadTSARFile(filepath, logger)
    End Sub

    Private Sub ReadTSARFile(ByVal filepath As String, ByVal logger As SOLVONEXLogger)
        ' Every parse step consumes lines from the front of this queue. Types must be parsed
        ' before routes, because each route header looks its type up in _tsarTypes.
        Dim fileLines As New Queue(Of String)(System.IO.File.ReadAllLines(filepath))

        ' The first line is dropped without being checked.
        fileLines.Dequeue()      ' [Routes]

        Dim numRoutes As Integer = CInt(SplitEquals(fileLines.Dequeue())(1))

        Me.ParseTSARTypes(fileLines)
        Me.ParseTSARs(fileLines, logger)
    End Sub

    Public Sub ParseTSARTypes(ByRef fileLines As Queue(Of String))
        ' .. first line gives number of routes
        ' The format for the number of route types for TSAR is: NumRoutes=X;Y;Z where X, Y and Z are arbitrary numbers of TSAR route types.
        ' Therefore we split by equals and then split by the semicolon to give each route type

        Dim typeIDs As String() = SplitEquals(fileLines.Dequeue())(1).Split(";"c)

        ' Each type takes exactly four lines. A block of any other length shifts every later
        ' block, and running out of lines makes Dequeue throw.
        Dim lines As New List(Of String)()
        For Each typeID As String In typeIDs
            lines.Clear()
            lines.Add(fileLines.Dequeue())
            lines.Add(fileLines.Dequeue())
            lines.Add(fileLines.Dequeue())
            lines.Add(fileLines.Dequeue())
            ' The type's name is the entry from the list. Its integer ID comes from the "_id="
            ' line, and a repeated ID replaces the earlier type.
            Dim tsarT As New TSARType(typeID, Me, lines)
            _tsarTypes(tsarT.ID) = tsarT
        Next
    End Sub

    Public Sub ParseTSARs(ByRef fileLines As Queue(Of String), ByVal logger As SOLVONEXLogger)
        Dim fileLinesForOneTSAR As New List(Of String)()

        ' parse the rest of the file into train paths
        While fileLines.Count > 0 AndAlso (Not fileLines.Peek.StartsWith("["))
            fileLines.Dequeue()
        End While

        While fileLines.Count > 0
            fileLinesForOneTSAR.Clear()

            ' A header has the form [Name_TypeID_RouteID]. A name containing "_" shifts the
            ' fields, and a TypeID that was not parsed above throws KeyNotFoundException.
            Dim header As String = fileLines.Dequeue()
            header = header.Replace("[", "").Replace("]", "")

            Dim typeName As String = header.Split("_"c)(0)
            Dim typeNumID As Integer = CInt(header.Split("_"c)(1))
            Dim routeID As Integer = CInt(header.Split("_"c)(2))
            Dim tsarType As TSARType = _tsarTypes(typeNumID)

            ' All lines up to the next "[" belong to this route.
            While fileLines.Count > 0 AndAlso (Not fileLines.Peek.StartsWith("["))
                fileLinesForOneTSAR.Add(fileLines.Dequeue())
            End While

            Dim tsar As New TSARRoute(fileLinesForOneTSAR, routeID, tsarType, logger)
            ' A repeated type and route pair replaces the earlier route.
            Me._tsarRoutes(GetTSARTypeRouteID(tsar)) = tsar
        End While
    End Sub

    Public Function GetTSARRoute(ByVal typeID As Integer, ByVal routeID As Integer) As TSARRoute
        Dim id As String = GetTSARTypeRouteID(typeID, routeID)

        If _tsarRoutes.ContainsKey(id) Then
            Return _tsarRoutes(id)
        End If
        Return Nothing
    End Function

    Public Function GetTSARTypeRouteID(ByVal tsarRoute As TSARRoute) As String
        Return GetTSARTypeRouteID(tsarRoute.TSARType.ID, tsarRoute.ID)
    End Function

    ''' <summary>
    ''' For example, type 3 and route 12 give the key "3-12".
    ''' </summary>
    Public Function GetTSARTypeRouteID(ByVal typeID As Integer, ByVal routeID As Integer) As String
        Return String.Format("{0}-{1}", typeID, routeID)
    End Function

    Public ReadOnly Property TSARTypes As List(Of TSARType)
        Get
            Dim tList As New List(Of TSARType)

            For Each tt As TSARType In _tsarTypes.Values
                tList.Add(tt)
            Next

            ' Returns a new list sorted by type Name on every call.
            tList.Sort()

            Return tList
        End Get
    End Property

    Public Function GetTSARType(ByVal tsarTypeID As Integer) As TSARType
        ' Throws KeyNotFoundException for an unknown ID. Check with ContainsTSARType first.
        Return _tsarTypes(tsarTypeID)
    End Function

    Public Function ContainsTSARType(ByVal tsarTypeID As Integer) As Boolean
        Return _tsarTypes.ContainsKey(tsarTypeID)
    End Function

    Public ReadOnly Property TSARRoutes As List(Of TSARRoute)
        Get
            Dim tList As New List(Of TSARRoute)

            For Each tr As TSARRoute In _tsarRoutes.Values
                tList.Add(tr)
            Next

            tList.Sort()

            Return tList
        End Get
    End Property

    Public Sub AddTutorialTSARs(ByVal tsarRoutes As IEnumerable(Of TSARRoute))
        ' Create the Tutorial TSARType
        Dim tt As New TSARType(TUTORIAL_TSAR_TYPE_NAME, Me, 1000, "")

        ' The TSARType must first be added to the _tsarTypes so other data in _tsarRoutes can be referenced
        Me._tsarTypes(tt.ID) = tt

        ' The function receives an IEnumerable of TSARRoutes to add.
        ' This occurs on sim start when TSARs are loaded from the Tutorial file
        For Each tr As TSARRoute In tsarRoutes
            ' The type must be set before the key is built, because the key uses the type's ID.
            tr.SetTSARType(tt)
            _tsarRoutes(GetTSARTypeRouteID(tr)) = tr
        Next

    End Sub

    Public Overrides Function Equals(obj As Object) As Boolean
        If Not TypeOf obj Is TSARDatabase OrElse obj Is Nothing Then Return False
        ' Databases are equal when their TSARID matches.
        Return Me.ID = DirectCast(obj, TSARDatabase).ID
    End Function

End Class
