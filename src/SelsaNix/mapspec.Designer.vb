Namespace Global.SelsaNix
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class mapspec
    Inherits System.Windows.Forms.Form

    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing AndAlso components IsNot Nothing Then
            components.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub

    Private components As System.ComponentModel.IContainer

    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.DocumentRichTextBox = New System.Windows.Forms.RichTextBox()
        Me.SuspendLayout()
        '
        'DocumentRichTextBox
        '
        Me.DocumentRichTextBox.Dock = System.Windows.Forms.DockStyle.Fill
        Me.DocumentRichTextBox.Name = "DocumentRichTextBox"
        Me.DocumentRichTextBox.ReadOnly = True
        Me.DocumentRichTextBox.TabIndex = 0
        '
        'mapspec
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(640, 480)
        Me.Controls.Add(Me.DocumentRichTextBox)
        Me.Name = "mapspec"
        Me.Text = "Map Specification"
        Me.ResumeLayout(False)

    End Sub

    Friend WithEvents DocumentRichTextBox As System.Windows.Forms.RichTextBox
End Class
End Namespace
