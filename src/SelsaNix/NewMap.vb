Namespace Global.SelsaNix
''' <summary>
''' Asks for the new yard's number and name. OK hands them to Form1; any other way out leaves
''' Form1.yardNumber at 9999, so no project is created.
''' </summary>
Public Class NewMap

    Private Sub NewMap_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Form1.yardNumber = 9999
    End Sub

    Private Sub OKButton_Click(sender As Object, e As EventArgs) Handles OKButton.Click
        Form1.yardNumber = CInt(YardNumberUpDown.Value)
        Form1.yardName = YardNameTextBox.Text
        DialogResult = DialogResult.OK
        Close()
    End Sub

    Private Sub CancelButton_Click(sender As Object, e As EventArgs) Handles CancelButton.Click
        Close()
    End Sub
End Class
End Namespace
