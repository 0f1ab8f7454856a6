Namespace Global.SelsaNix
''' <summary>
''' Help window: shows the RTF document at Form1.strfiledownto. Form1 reuses a live window for the
''' other document, so the document is read again when the window comes up for another file.
''' </summary>
Public Class mapspec

    Private shownFile As String

    Private Sub mapspec_Activated(sender As Object, e As EventArgs) Handles MyBase.Load, MyBase.Activated
        If Form1.strfiledownto <> shownFile AndAlso IO.File.Exists(Form1.strfiledownto) Then
            DocumentRichTextBox.LoadFile(Form1.strfiledownto)
            shownFile = Form1.strfiledownto
        End If
    End Sub
End Class
End Namespace
