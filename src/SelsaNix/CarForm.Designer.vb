Imports ElroBex
Namespace Global.SelsaNix
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class CarForm
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing AndAlso components IsNot Nothing Then
            components.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.CarTypeListBox = New System.Windows.Forms.ListBox()
        Me.OKButton = New System.Windows.Forms.Button()
        Me.CancelButton = New System.Windows.Forms.Button()
        Me.SuspendLayout()
        '
        'CarTypeListBox
        '
        Me.CarTypeListBox.FormattingEnabled = True
        Me.CarTypeListBox.Location = New System.Drawing.Point(12, 12)
        Me.CarTypeListBox.Name = "CarTypeListBox"
        Me.CarTypeListBox.SelectionMode = System.Windows.Forms.SelectionMode.MultiExtended
        Me.CarTypeListBox.Size = New System.Drawing.Size(243, 225)
        Me.CarTypeListBox.TabIndex = 0
        '
        'OKButton
        '
        Me.OKButton.Location = New System.Drawing.Point(59, 256)
        Me.OKButton.Name = "OKButton"
        Me.OKButton.Size = New System.Drawing.Size(57, 23)
        Me.OKButton.TabIndex = 1
        Me.OKButton.Text = "OK"
        Me.OKButton.UseVisualStyleBackColor = True
        '
        'CancelButton
        '
        Me.CancelButton.Location = New System.Drawing.Point(149, 256)
        Me.CancelButton.Name = "CancelButton"
        Me.CancelButton.Size = New System.Drawing.Size(57, 23)
        Me.CancelButton.TabIndex = 2
        Me.CancelButton.Text = "Cancel"
        Me.CancelButton.UseVisualStyleBackColor = True
        '
        'CarForm
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(267, 290)
        Me.Controls.Add(Me.CancelButton)
        Me.Controls.Add(Me.OKButton)
        Me.Controls.Add(Me.CarTypeListBox)
        Me.Name = "CarForm"
        Me.Text = "CarForm"
        Me.ResumeLayout(False)

    End Sub

    Friend WithEvents CarTypeListBox As System.Windows.Forms.ListBox
    Friend WithEvents OKButton As System.Windows.Forms.Button
    Friend WithEvents CancelButton As System.Windows.Forms.Button
End Class
End Namespace
