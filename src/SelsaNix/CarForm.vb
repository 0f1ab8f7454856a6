' Lets the user choose which parent car types are allowed on the currently selected track, stored
' as a bit mask in MapMake.ulMask at MapMake.SelectedTrackID. Load pre-selects the types whose bit
' is already set, and OK rebuilds the mask from the selection. Form1.CCKButton stays disabled
' while the form is open and is re-enabled on every way of closing.
Imports ElroBex
Namespace Global.SelsaNix
Public Class CarForm

    ''' <summary>
    ''' Filled in the same order as CarTypeListBox items, so a selected index maps straight back to
    ''' its car type.
    ''' </summary>
    Private carTypesListed As New List(Of ElroBex.CarType)

    Private Sub CancelButton_Click(sender As Object, e As EventArgs) Handles CancelButton.Click
        Form1.CCKButton.Enabled = True
        Close()
    End Sub

    Private Sub Carform_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        ' Make sure CCKButton has been disabled to avoid dumb clicks
        Form1.CCKButton.Enabled = False
        carTypesListed.Clear()
        For Each carType As ElroBex.CarType In ElroBex.GameData.ParentCarTypes
            carTypesListed.Add(carType)
            CarTypeListBox.Items.Add(carType.Name)
            If (MapMake.ulMask(MapMake.SelectedTrackID) And carType.BitMask) <> 0 Then
                CarTypeListBox.SetSelected(CarTypeListBox.Items.Count - 1, True)
            End If
        Next
    End Sub

    Private Sub OKButton_Click(sender As Object, e As EventArgs) Handles OKButton.Click
        Dim bitMask As Long = 0
        If CarTypeListBox.SelectedIndices.Count > 0 Then
            For i As Integer = 0 To CarTypeListBox.SelectedIndices.Count - 1
                Dim carBit As Long = carTypesListed(CarTypeListBox.SelectedIndices(i)).BitMask
                ' Adding works like OR when each type's BitMask is a distinct bit, e.g. masks 1
                ' and 4 selected give 5.
                bitMask += carBit
            Next
        End If
        ' With nothing selected the track's mask becomes 0.
        MapMake.ulMask(MapMake.SelectedTrackID) = bitMask
        Form1.CCKButton.Enabled = True
        Close()
    End Sub

    ' The window's close box closes the form without OK or Cancel.
    Private Sub CarForm_FormClosed(sender As Object, e As FormClosedEventArgs) Handles MyBase.FormClosed
        Form1.CCKButton.Enabled = True
    End Sub
End Class
End Namespace
