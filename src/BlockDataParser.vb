Public Module BlockDataParser
    ''' <summary>
    ''' vals(0) is skipped. Then groups of five follow: first vehicle, last vehicle, map id,
    ''' block description, (unused). The last index is clamped, so 2..9 on a 5-vehicle train
    ''' covers 2..4.
    ''' </summary>
    Public Sub ParseTrainBlocks(ByVal trn As Train, ByVal blockDataString As String)
        If String.IsNullOrWhiteSpace(blockDataString) Then Exit Sub
        Dim vals() As String = SplitString.SplitColon(blockDataString)
        Dim iFromVehicle As Integer
        For i = 1 To vals.Length - 1 Step 5
            iFromVehicle = CInt(vals(i))
            Dim iToVehicle As Integer = Math.Min(CInt(vals(i + 1)), trn.NumVehicles - 1)
            If iFromVehicle < 0 Or iToVehicle < 0 Then Continue For
            If iFromVehicle > trn.NumVehicles Then Continue For
            ' A 0..0 range to map 0 is padding and is skipped; a block of vehicle 0 alone names its
            ' map.
            If iFromVehicle = 0 And iToVehicle = 0 And CInt(vals(i + 2)) = 0 Then Continue For
            Dim mapData As MapData = GameData.Maps(CInt(vals(i + 2)))
            Dim description As String = vals(i + 3)
            Dim blockData As New BlockData(mapData, description)
            For iv = iFromVehicle To iToVehicle
                trn(iv).BlockData = blockData
            Next
        Next
    End Sub

End Module
