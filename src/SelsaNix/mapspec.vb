Namespace Global.SelsaNix
''' <summary>
''' Help window: shows the RTF document at Form1.strfiledownto.
''' </summary>
Public Class mapspec

    Private Sub mapspec_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        If IO.File.Exists(Form1.strfiledownto) Then
            DocumentRichTextBox.LoadFile(Form1.strfiledownto)
        End If
    End Sub
End Class
End Namespace
