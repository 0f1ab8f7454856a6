Option Strict On
Option Explicit On
Imports System.IO
Imports System.Globalization

''' <summary>
''' Holds every car load keyed by its ID. ID 0 is the null load, which is valid for every car type.
''' </summary>
Public Class CarLoadsManager
    Private carLoadDict As New Dictionary(Of Integer, CarLoad)  ' Indexed by load ID
    Private Const NULL_CAR_LOAD_ID As Integer = 0      ' ID of null car load object

    Public Sub New(ByVal carloadsFilePath As String)
        ReadCarLoads5(carloadsFilePath)
    End Sub

    Public Function GetCarLoad(ByVal c As Car, ByVal carLoadID As Integer) As CarLoad
        Return GetCarLoad(c.CarType, carLoadID, True)
    End Function

    ' If returnDefaultOnMissing is False, then the function returns Nothing if the combination of car type and load is invalid.
    Public Function GetCarLoad(ByVal ct As CarType, ByVal carLoadID As Integer, Optional ByVal returnDefaultOnMissing As Boolean = True) As CarLoad
        Dim cl As CarLoad = Nothing

        If IsCarLoadIDValid(ct, carLoadID) = False Then
            If returnDefaultOnMissing Then
                cl = GetNullCarLoad()
            Else
                cl = Nothing
            End If
        Else
            ' Reached only after IsCarLoadIDValid passes, so the key is present. This includes ID
            ' 0, since the null load is always added first.
            cl = carLoadDict(carLoadID)
        End If

        Return cl
    End Function

    ' Checks if the given car load ID is valid for the given car type
    Public Function IsCarLoadIDValid(ByVal ct As CarType, ByVal carLoadID As Integer) As Boolean
        ' The null load has no CarType, so it has to be accepted here before the parent-type
        ' comparison below.
        If carLoadID = NULL_CAR_LOAD_ID Then        ' NULL_CAR_LOAD_ID is valid for all car types
            Return True
        End If

        If carLoadDict.ContainsKey(carLoadID) = False Then
            Return False
        End If
        ' Loads are stored only against parent types, because child types are rejected while
        ' reading. A child car type is therefore checked through its parent.
        If carLoadDict(carLoadID).CarType <> ct.ParentType Then     ' Must match PARENT type, since children have the same loads as their parents
            Return False
        Else
            Return True
        End If
    End Function

    Public Function GetNullCarLoad() As CarLoad
        Return carLoadDict(NULL_CAR_LOAD_ID)
    End Function

    Public Function GetAllCarLoadsForType(ByVal ct As CarType) As IEnumerable(Of CarLoad)
        ' Child types share their parent's loads, so the lookup always goes by parent type ID.
        Return GetAllCarLoadsForType(ct.ParentTypeID)
    End Function

    Public Function GetAllCarLoadsForType(ByVal carTypeID As CarTypeID) As IEnumerable(Of CarLoad)
        ' The null load has CarType Nothing, so it is never part of this result.
        Return From carLoad As CarLoad In carLoadDict.Values Where (carLoad.CarType IsNot Nothing) AndAlso (carLoad.CarType.TypeID = carTypeID)
    End Function

    Private Sub AddCarLoad(ByVal carLoad As CarLoad)
        ' A repeated ID aborts the whole read. ID 0 is already taken by the null load before any
        ' file line is read.
        If carLoadDict.ContainsKey(carLoad.ID) Then ' Error checking:  dictionary key already exists
            Dim otherCarLoad = carLoadDict(carLoad.ID)
            Throw New Exception(String.Format(CultureInfo.InvariantCulture, "Car load {0} defined twice: {1} ({2}) and {3} ({4})", carLoad.ID, otherCarLoad.Name, otherCarLoad.CarType?.Name, carLoad.Name, carLoad.CarType.Name))
        End If

        carLoadDict(carLoad.ID) = carLoad
    End Sub

    Private Function ReadCarLoads5(ByVal filePath As String) As Boolean
        ' Clearing first and adding the null load before the file loop reserves ID 0 for it.
        carLoadDict.Clear()
        Dim data() As String = File.ReadAllLines(filePath)

        '  Create the null car load object
        Dim carLoad = New CarLoad
        With carLoad
            .ID = NULL_CAR_LOAD_ID
            .CarType = Nothing
            .Name = "Loaded"        ' Note that loads with this car load ID will inherit the type-specific load
            .MinWeightFactor = 1
            .MaxWeightFactor = 1
        End With
        AddCarLoad(carLoad)

        For Each line As String In data
            If SplitString.isBlankOrCommentLine(line) Then Continue For
            ' Quotes are stripped before the test, so both Ref and "Ref" header rows are skipped.
            If line.Replace(Chr(34), "").StartsWith("Ref") Then Continue For

            ' CInt throws on a non-numeric ID or car type field. The weight field is not read;
            ' both factors are always set to 1.
            Dim words() As String = SplitString.SplitColon(line)
            ' Lines for car types not defined in GameData are dropped silently rather than failing
            ' the read.
            If GameData.CarTypes.ContainsKey(CInt(words(1))) = False Then
                Continue For    ' 1:10:0:"MP Bananas"  -- skip undefined car type
            End If
            Dim ct As CarType = GameData.CarTypes(CInt(words(1)))
            ' One load on a child type aborts the whole read, which keeps the parent-only rule in
            ' IsCarLoadIDValid true.
            If ct.IsChildCarType Then
                Throw New Exception("Cannot define car loads for child car types - load " & words(3) & " for car type " & ct.Name)
            End If

            carLoad = New CarLoad
            With carLoad
                .ID = CInt(words(0))              ' 1:10:0:"MP Bananas"  -- ID, car type ID, weight min, name
                .CarType = ct
                .Name = words(3).Replace(Chr(34), "")
                .MinWeightFactor = 1
                .MaxWeightFactor = 1
            End With
            AddCarLoad(carLoad)
        Next
        Return True
    End Function
End Class
