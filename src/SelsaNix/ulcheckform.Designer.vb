Namespace Global.SelsaNix
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class ulcheckform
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
        Me.CarTypeListBox = New System.Windows.Forms.ListBox()
        Me.OKButton = New System.Windows.Forms.Button()
        Me.SuspendLayout()
        '
        'CarTypeListBox
        '
        Me.CarTypeListBox.FormattingEnabled = True
        Me.CarTypeListBox.Location = New System.Drawing.Point(12, 12)
        Me.CarTypeListBox.Name = "CarTypeListBox"
        Me.CarTypeListBox.Size = New System.Drawing.Size(243, 225)
        Me.CarTypeListBox.TabIndex = 0
        '
        'OKButton
        '
        Me.OKButton.Location = New System.Drawing.Point(105, 256)
        Me.OKButton.Name = "OKButton"
        Me.OKButton.Size = New System.Drawing.Size(57, 23)
        Me.OKButton.TabIndex = 1
        Me.OKButton.Text = "OK"
        Me.OKButton.UseVisualStyleBackColor = True
        '
        'ulcheckform
        '
        Me.AcceptButton = Me.OKButton
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(267, 290)
        Me.Controls.Add(Me.OKButton)
        Me.Controls.Add(Me.CarTypeListBox)
        Me.Name = "ulcheckform"
        Me.Text = "Find sidings for a car type"
        Me.ResumeLayout(False)

    End Sub

    Friend WithEvents CarTypeListBox As System.Windows.Forms.ListBox
    Friend WithEvents OKButton As System.Windows.Forms.Button
End Class
End Namespace
