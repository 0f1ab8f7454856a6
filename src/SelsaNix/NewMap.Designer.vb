Namespace Global.SelsaNix
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class NewMap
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
        Me.YardNumberLabel = New System.Windows.Forms.Label()
        Me.YardNumberUpDown = New System.Windows.Forms.NumericUpDown()
        Me.YardNameLabel = New System.Windows.Forms.Label()
        Me.YardNameTextBox = New System.Windows.Forms.TextBox()
        Me.OKButton = New System.Windows.Forms.Button()
        Me.CancelButton = New System.Windows.Forms.Button()
        Me.SuspendLayout()
        '
        'YardNumberLabel
        '
        Me.YardNumberLabel.Location = New System.Drawing.Point(12, 15)
        Me.YardNumberLabel.Name = "YardNumberLabel"
        Me.YardNumberLabel.Size = New System.Drawing.Size(80, 20)
        Me.YardNumberLabel.Text = "Yard number"
        '
        'YardNumberUpDown
        '
        Me.YardNumberUpDown.Location = New System.Drawing.Point(98, 12)
        Me.YardNumberUpDown.Maximum = New Decimal(New Integer() {9998, 0, 0, 0})
        Me.YardNumberUpDown.Minimum = New Decimal(New Integer() {1, 0, 0, 0})
        Me.YardNumberUpDown.Name = "YardNumberUpDown"
        Me.YardNumberUpDown.Size = New System.Drawing.Size(80, 20)
        Me.YardNumberUpDown.TabIndex = 0
        Me.YardNumberUpDown.Value = New Decimal(New Integer() {1, 0, 0, 0})
        '
        'YardNameLabel
        '
        Me.YardNameLabel.Location = New System.Drawing.Point(12, 45)
        Me.YardNameLabel.Name = "YardNameLabel"
        Me.YardNameLabel.Size = New System.Drawing.Size(80, 20)
        Me.YardNameLabel.Text = "Yard name"
        '
        'YardNameTextBox
        '
        Me.YardNameTextBox.Location = New System.Drawing.Point(98, 42)
        Me.YardNameTextBox.Name = "YardNameTextBox"
        Me.YardNameTextBox.Size = New System.Drawing.Size(160, 20)
        Me.YardNameTextBox.TabIndex = 1
        '
        'OKButton
        '
        Me.OKButton.Location = New System.Drawing.Point(59, 80)
        Me.OKButton.Name = "OKButton"
        Me.OKButton.Size = New System.Drawing.Size(57, 23)
        Me.OKButton.TabIndex = 2
        Me.OKButton.Text = "OK"
        Me.OKButton.UseVisualStyleBackColor = True
        '
        'CancelButton
        '
        Me.CancelButton.Location = New System.Drawing.Point(149, 80)
        Me.CancelButton.Name = "CancelButton"
        Me.CancelButton.Size = New System.Drawing.Size(57, 23)
        Me.CancelButton.TabIndex = 3
        Me.CancelButton.Text = "Cancel"
        Me.CancelButton.UseVisualStyleBackColor = True
        '
        'NewMap
        '
        Me.AcceptButton = Me.OKButton
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(270, 115)
        Me.Controls.Add(Me.YardNumberLabel)
        Me.Controls.Add(Me.YardNumberUpDown)
        Me.Controls.Add(Me.YardNameLabel)
        Me.Controls.Add(Me.YardNameTextBox)
        Me.Controls.Add(Me.OKButton)
        Me.Controls.Add(Me.CancelButton)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.Name = "NewMap"
        Me.Text = "New map"
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

    Friend WithEvents YardNumberLabel As System.Windows.Forms.Label
    Friend WithEvents YardNumberUpDown As System.Windows.Forms.NumericUpDown
    Friend WithEvents YardNameLabel As System.Windows.Forms.Label
    Friend WithEvents YardNameTextBox As System.Windows.Forms.TextBox
    Friend WithEvents OKButton As System.Windows.Forms.Button
    Friend WithEvents CancelButton As System.Windows.Forms.Button
End Class
End Namespace
