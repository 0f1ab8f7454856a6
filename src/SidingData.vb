' Reads and writes the colon-separated "Siding=" lines of a map's yard data and models three
' siding kinds. The factory strips the prefix, splits on colons and picks the subclass by siding
' number: 0-99 industry, 100-199 repair, 200-299 storage. Each kind is read in its fixed token
' order, with optional trailing fields. The base class normalises the industry name and the
' semicolon list of car routing group names, which ToCarDestination resolves against GameData when
' it builds a destination.
Imports System.Collections.Generic

Public Class SidingDataFactory

    Public Shared Function FromFYMYardsString(ByVal sidingDataLine As String) As SidingData
        ' Remove(0, 7) drops the seven-character "Siding=" prefix that ToFYMYardsString writes.
        ' For example, "Siding=150:Shop:1.5" gives the tokens 150, Shop and 1.5 and is read as a
        ' repair siding.
        Dim tokens() As String = SplitString.SplitColon(sidingDataLine.Trim.Remove(0, 7))
        Dim sidingNum As Integer = CInt(tokens(0))
        If sidingNum < 0 Then
            Throw New NotImplementedException("Cannot convert siding data for map - bad siding number: " & CStr(sidingNum))
        ElseIf sidingNum < 100 Then
            Return ParseIndustrySidingData(tokens)
        ElseIf sidingNum < 200 Then
            Return ParseRepairSidingData(tokens)
        ElseIf sidingNum < 300 Then
            Return ParseStorageSidingData(tokens)
        Else
            Throw New NotImplementedException("Cannot convert siding data for map - bad siding number: " & CStr(sidingNum))
        End If
    End Function

    ''' <summary>
    ''' Token order is number, unload mask, load mask, name, weight, then optional routing groups,
    ''' matching IndustrySidingData.ToFYMYardsString.
    ''' </summary>
    Private Shared Function ParseIndustrySidingData(ByVal SidingDataTokens() As String) As IndustrySidingData
        Dim newIndustry As New IndustrySidingData()
        newIndustry.Number = CInt(SidingDataTokens(0))
        newIndustry.UnloadMask = CLng(SidingDataTokens(1))
        newIndustry.LoadMask = CLng(SidingDataTokens(2))
        newIndustry.IndustryName = SidingDataTokens(3)
        newIndustry.Weight = CSng(SidingDataTokens(4))
        If SidingDataTokens.Count > 5 Then
            newIndustry.CarRoutingGroupsString = SidingDataTokens(5)
        End If
        Return newIndustry
    End Function
    ''' <summary>
    ''' Repair lines carry no masks: number, name, weight, then optional routing groups and an
    ''' optional owner reporting mark.
    ''' </summary>
    Private Shared Function ParseRepairSidingData(ByVal SidingDataTokens() As String) As RepairSidingData
        Dim newIndustry As New RepairSidingData()
        newIndustry.Number = CInt(SidingDataTokens(0))
        newIndustry.IndustryName = SidingDataTokens(1)
        newIndustry.Weight = CSng(SidingDataTokens(2))
        If SidingDataTokens.Count > 3 Then
            newIndustry.CarRoutingGroupsString = SidingDataTokens(3)
        End If
        If SidingDataTokens.Count > 4 Then
            newIndustry.OwnerReportingMark = SidingDataTokens(4)
        End If
        Return newIndustry
    End Function
    ''' <summary>
    ''' Same layout as industry lines, but with the empty and loaded masks in the two mask
    ''' positions.
    ''' </summary>
    Private Shared Function ParseStorageSidingData(ByVal SidingDataTokens() As String) As StorageSidingData
        Dim newIndustry As New StorageSidingData()
        newIndustry.Number = CInt(SidingDataTokens(0))
        newIndustry.EmptyMask = CLng(SidingDataTokens(1))
        newIndustry.LoadedMask = CLng(SidingDataTokens(2))
        newIndustry.IndustryName = SidingDataTokens(3)
        newIndustry.Weight = CSng(SidingDataTokens(4))
        If SidingDataTokens.Count > 5 Then
            newIndustry.CarRoutingGroupsString = SidingDataTokens(5)
        End If
        Return newIndustry
    End Function

End Class

Public MustInherit Class SidingData

    Public Property Number As Integer
    Private _IndustryName As String
    Public Property IndustryName As String
        Get
            Return _IndustryName
        End Get
        Set(value As String)
            ' Colons become spaces so the name cannot split into extra tokens when the line is
            ' written back.
            _IndustryName = value.Replace(":", " ")
        End Set
    End Property
    Public Property Weight As Single = 1.0
    Public Property CarRoutingGroupNames As New List(Of String)
    ''' <summary>
    ''' Keeps only names that match a group in GameData.CarRoutingGroups, taking the first match for
    ''' each and following the order of the names; unknown names are dropped.
    ''' </summary>
    Public Function ParseCarRoutingGroups() As List(Of CarRoutingGroup)
        Dim result As New List(Of CarRoutingGroup)
        For Each CRGname As String In CarRoutingGroupNames
            For Each CRG As CarRoutingGroup In GameData.CarRoutingGroups
                If CRG.Name = CRGname Then
                    result.Add(CRG)
                    Exit For
                End If
            Next
        Next
        Return result
    End Function
    Public Property CarRoutingGroupsString As String
        Get
            Return String.Join(";", CarRoutingGroupNames)
        End Get
        Set(value As String)
            If value Is Nothing Then
                CarRoutingGroupNames = New List(Of String)
            Else
                ' Splits on ';', removes duplicates through the HashSet, drops blank entries and
                ' sorts. For example, "B;A;;B" becomes [A, B] and reads back as "A;B". Nothing
                ' gives an empty list.
                CarRoutingGroupNames = New List(Of String)(New HashSet(Of String)(value.Split(";"c)))
                CarRoutingGroupNames = (From s As String In CarRoutingGroupNames Where Not String.IsNullOrWhiteSpace(s)).ToList
                CarRoutingGroupNames.Sort()
            End If
        End Set
    End Property

    Protected MustOverride Sub ValidateSidingNumber(ByVal number As Integer)

    Public MustOverride Function ToFYMYardsString() As String
    Public MustOverride Function ToCarDestination(ByVal map As MapData) As CarDestination

End Class

Public Class IndustrySidingData
    Inherits SidingData

    Public Property LoadMask As Long
    Public Property UnloadMask As Long

    ''' <summary>
    ''' Lists each non-child car type whose bit overlaps the mask, in GameData.CarTypes enumeration
    ''' order, joined with "; " using each type's ToString.
    ''' </summary>
    Public Shared Function GetMatchingCarTypeList(ByVal mask As Long) As String
        Dim matches As New List(Of CarType)
        For Each ct In GameData.CarTypes.Values
            If ct.IsChildCarType Then
                Continue For
            End If
            If (ct.BitMask And mask) <> 0 Then
                matches.Add(ct)
            End If
        Next
        Return String.Join("; ", matches)

    End Function

    Public Overrides Function ToFYMYardsString() As String
        Return String.Format("Siding={0}:{1}:{2}:{3}:{4}:{5}", Number, UnloadMask, LoadMask, IndustryName, Weight, CarRoutingGroupsString)
    End Function
    Public Overrides Function ToCarDestination(ByVal map As MapData) As CarDestination
        Dim newDest As New SpecificSidingDestination() With {
            .Map = map,
            .SidingNumber = Number,
            .LoadMask = LoadMask,
            .UnloadMask = UnloadMask,
            .IndustryName = IndustryName,
            .CarRoutingGroups = ParseCarRoutingGroups()
        }
        newDest.SetWeight(Weight, Nothing, False)
        Return newDest
    End Function
    Protected Overrides Sub ValidateSidingNumber(ByVal number As Integer)
        ' Accepts 0 to 99, the same range that FromFYMYardsString sends to industry sidings.
        If Not (0 <= number And number < 100) Then
            Throw New Exception("Invalid IndustrySidingData number: " & CStr(number))
        End If
    End Sub
    Public ReadOnly Property LoadCarTypes As String
        Get
            Return IndustrySidingData.GetMatchingCarTypeList(LoadMask)
        End Get
    End Property
    Public ReadOnly Property UnloadCarTypes As String
        Get
            Return IndustrySidingData.GetMatchingCarTypeList(UnloadMask)
        End Get
    End Property
    Public ReadOnly Property LoadUnloadCarTypes As String
        Get
            ' The prefix is "L", "U" or "LU". The car list comes from the load types unless that
            ' list is empty, and otherwise from the unload types. LoadMask 0 with UnloadMask 4
            ' gives "U " plus the unload types; with both masks zero the result is a single space.
            Dim LUSpec As String = ""
            Dim TypeSpec As String = ""
            If LoadMask <> 0 Then
                LUSpec &= "L"
                TypeSpec = LoadCarTypes
            End If
            If UnloadMask <> 0 Then
                LUSpec &= "U"
                If String.IsNullOrEmpty(TypeSpec) Then
                    TypeSpec = UnloadCarTypes
                End If
            End If
            Return LUSpec & " " & TypeSpec
        End Get
    End Property
    Public Overrides Function ToString() As String
        Return String.Format("Siding {0} ({1} - U {2} / L {3})", Number, IndustryName, UnloadMask, LoadMask)
    End Function

End Class
