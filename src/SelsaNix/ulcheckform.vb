Imports ElroBex
Namespace Global.SelsaNix
''' <summary>
''' Asks which car type Find should look for. The first row is no car type, which finds the load
''' and unload sections with an empty car mask.
''' </summary>
Public Class ulcheckform

    Private carTypesListed As New List(Of ElroBex.CarType)

    Private Sub ulcheckform_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        CarTypeListBox.Items.Add("(no car type)")
        carTypesListed.Add(Nothing)
        For Each carType As ElroBex.CarType In ElroBex.GameData.ParentCarTypes
            carTypesListed.Add(carType)
            CarTypeListBox.Items.Add(carType.Name)
        Next
        CarTypeListBox.SelectedIndex = 0
    End Sub

    Private Sub OKButton_Click(sender As Object, e As EventArgs) Handles OKButton.Click
        Close()
    End Sub

    Private Sub ulcheckform_FormClosing(sender As Object, e As FormClosingEventArgs) Handles Me.FormClosing
        MapMake.icarvalue = carTypesListed(Math.Max(CarTypeListBox.SelectedIndex, 0))
    End Sub
End Class
End Namespace
