''' <summary>
''' Describes a storage siding numbered 200 to 299 that accepts car types through two Long bit
''' masks, one for loaded cars and one for empty cars. LoadedCarsString and EmptyCarsString read and
''' write the same masks as semicolon-separated lists of parent car type names, mapped to bits
''' through GameData.ParentCarTypes.
''' </summary>
Public Class StorageSidingData
    Inherits SidingData

    Property LoadedMask As Long
    Property EmptyMask As Long

    Public Overrides Function ToFYMYardsString() As String
        ' The empty mask comes before the loaded mask here, the reverse of their declaration
        ' order.
        Return String.Format("Siding={0}:{1}:{2}:{3}:{4}:{5}", Number, EmptyMask, LoadedMask, IndustryName, Weight, CarRoutingGroupsString)
    End Function

    Public Overrides Function ToCarDestination(map As MapData) As CarDestination
        Dim myNewDest As New StorageDestination
        With myNewDest
            .Map = map
            .SidingNumber = Me.Number
            .IndustryName = Me.IndustryName
            .LoadedMask = Me.LoadedMask
            .EmptyMask = Me.EmptyMask
        End With
        myNewDest.SetWeight(Me.Weight, Nothing, False)
        Return myNewDest
    End Function

    Private Function MaskToString(ByVal mask As Long) As String
        ' Lists each parent car type that shares any bit with the mask, so a mask of 0 gives an
        ' empty string.
        Return String.Join(";", (From ct In GameData.ParentCarTypes Where (ct.BitMask And mask) <> 0 Select ct.Name))
    End Function

    Private Function StringToMask(ByVal value As String) As Long
        Dim mask As Long = 0
        If (value Is Nothing) Then Return mask
        Dim carnames As New HashSet(Of String)(value.Split(";"c))
        For Each ct In GameData.ParentCarTypes
            ' Unknown names are ignored, and repeated names count once because the HashSet drops
            ' duplicates, so "A;A" with A's bit 4 gives 4.
            If carnames.Contains(ct.Name) Then mask += ct.BitMask
        Next

        Return mask
    End Function

    Property LoadedCarsString As String
        Get
            Return MaskToString(LoadedMask)
        End Get
        Set(value As String)
            LoadedMask = StringToMask(value)
        End Set
    End Property

    Property EmptyCarsString As String
        Get
            Return MaskToString(EmptyMask)
        End Get
        Set(value As String)
            EmptyMask = StringToMask(value)
        End Set
    End Property

    ''' <summary>
    ''' Validate that the sidingnumber is correct
    ''' </summary>
    ''' <param name="number"></param>
    ''' <remarks></remarks>
    Protected Overrides Sub ValidateSidingNumber(number As Integer)

        If Not (200 <= number AndAlso number < 300) Then Throw New Exception("Invalid StorageSidingData number: " & number)

    End Sub

    Public Overrides Function ToString() As String
        Return String.Format("Storage Siding {0} ({1})", Number, IndustryName)
    End Function

End Class
