Imports ElroBex.SplitString

''' <summary>
''' The TSARType class is used for handling the root type of the TSAR system.
''' Default TSAR types include: Phase 1, Phase 2, Summer West, Summer East and Winter TSAR.
''' The TSARType class stores the name of the TSARType, the Symbol prefix, and a unique ID for reference.
''' </summary>
Public Class TSARType
    Implements IComparable
    Public ReadOnly Property Name As String
    Public ReadOnly Property SymbolPrefix As String
    Public ReadOnly Property ID As Integer
    Public ReadOnly Property TSARDB As TSARDatabase

    Public ReadOnly Property HPTRating As Double

    ''' <summary>
    ''' This constructor creates a TSARType object given the name of the type and the TSARDatabase object that the type
    ''' is associated with.
    ''' </summary>
    ''' <param name="name">Name of the TSARType.</param>
    ''' <param name="tsarDB">TSARDatabase that the TSARType is associated with.</param>
    Public Sub New(ByVal name As String, ByVal tsarDB As TSARDatabase)
        Me._Name = name
        Me._TSARDB = tsarDB

        ' ID 0 and an empty prefix stay in place unless a later constructor or an "_id=" or "_p="
        ' line sets them.
        Me._ID = 0              ' later assigned in the tsar file. An id docs NOT imply a specific type of TSAR such as phase 1 etc.
        Me._SymbolPrefix = ""   ' later assigned in the tsr file. The prefix has the form PWE-123-01*PxWB

        ' tsarDB must not be Nothing. This default holds until SetHPTRating is called.
        If tsarDB.ID = TSARID.Passenger Then
            Me._HPTRating = 4.95
        Else
            Me._HPTRating = 0.75
        End If
    End Sub

    ''' <summary>
    ''' This constructor creates a TSARType object given the name of the type, the database it is associated with,
    ''' the ID of the TSARType, and the prefix for routes in this type.
    ''' </summary>
    ''' <param name="name">Name of the TSARType.</param>
    ''' <param name="tsarDB">TSARDatabase that the TSARType is associated with.</param>
    ''' <param name="id">ID of the TSARType.</param>
    ''' <param name="prefix">The prefix used for routes in this TSARType.</param>
    Public Sub New(ByVal name As String, ByVal tsarDB As TSARDatabase, ByVal id As Integer, ByVal prefix As String)
        ' The chained constructor sets the defaults first, and the lines below then override ID
        ' and prefix.
        Me.New(name, tsarDB)
        Me._ID = id
        Me._SymbolPrefix = prefix
    End Sub

    ''' <summary>
    ''' This constructor creates a TSARType from a given name and database as well as a set of file lines.
    ''' </summary>
    ''' <param name="name">The name of the TSART ype.</param>
    ''' <param name="tsarDB">The database the TSARType is associated with.</param>
    ''' <param name="fileLines">The set of lines that define this TSARType.</param>
    Public Sub New(ByVal name As String, ByVal tsarDB As TSARDatabase, ByVal fileLines As IEnumerable(Of String))
        Me.New(name, tsarDB)

        ' Lines are matched by substring, and "_id=" is checked first, so a line holding both keys
        ' sets only the ID. Other lines are ignored. Without an "_id=" line the ID stays 0, and
        ' the database stores the type under key 0.
        For Each line As String In fileLines
            ' handle settings lines. Settings lines always begin with _
            If line.Contains("_id=") Then
                Me._ID = CInt(SplitEquals(line)(1))
            ElseIf line.Contains("_p=") Then
                Me._SymbolPrefix = SplitEquals(line)(1)
            End If
        Next
    End Sub

    ''' <summary>
    ''' This procedure is called by the TSARUtil on load to set the HPT ratings of the TSAR types.
    ''' If no call to this function is made, the HPTRating of a TSARType is 0.75, or 4.95 for passenger TSARs.
    ''' </summary>
    ''' <param name="hpt">The HPT rating of this TSARType.</param>
    Public Sub SetHPTRating(ByVal hpt As Double)
        _HPTRating = hpt
    End Sub

    ''' <summary>
    ''' This function implements the IComparable interface for TSARTypes. It compares two TSARTypes by name.
    ''' </summary>
    ''' <param name="obj">The object to be compared to.</param>
    ''' <returns></returns>
    Public Function CompareTo(obj As Object) As Integer Implements IComparable.CompareTo
        If IsNothing(obj) Then Return 1

        Dim other As TSARType = TryCast(obj, TSARType)
        If Not IsNothing(other) Then
            ' Sorts by Name using culture-sensitive comparison.
            Return Me.Name.CompareTo(other.Name)
        Else
            Throw New ArgumentException("Other object is not a TSARType")
        End If
    End Function

    Public Overrides Function Equals(obj As Object) As Boolean
        If Not TypeOf obj Is TSARType OrElse obj Is Nothing Then Return False

        Dim other As TSARType = DirectCast(obj, TSARType)
        ' Equal when the ID and the database both match. "And" evaluates both sides, so TSARDB
        ' must not be Nothing.
        Return other.ID = Me.ID And other.TSARDB.Equals(Me.TSARDB)
    End Function
End Class
