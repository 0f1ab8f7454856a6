Imports ElroBex
Namespace Global.SelsaNix
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class carcheckform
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
        Me.ExitButton = New System.Windows.Forms.Button()
        Me.LoadListBox = New System.Windows.Forms.ListBox()
        Me.UnloadListBox = New System.Windows.Forms.ListBox()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.SidingNumListBox = New System.Windows.Forms.ListBox()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.HighlightCarTypeCheckBox = New System.Windows.Forms.CheckBox()
        Me.HighlightSidingCheckBox = New System.Windows.Forms.CheckBox()
        Me.SuspendLayout()
        '
        'ExitButton
        '
        Me.ExitButton.Location = New System.Drawing.Point(340, 300)
        Me.ExitButton.Name = "ExitButton"
        Me.ExitButton.Size = New System.Drawing.Size(75, 23)
        Me.ExitButton.TabIndex = 0
        Me.ExitButton.Text = "Exit"
        Me.ExitButton.UseVisualStyleBackColor = True
        '
        'LoadListBox
        '
        Me.LoadListBox.FormattingEnabled = True
        Me.LoadListBox.Location = New System.Drawing.Point(12, 23)
        Me.LoadListBox.Name = "LoadListBox"
        Me.LoadListBox.Size = New System.Drawing.Size(198, 264)
        Me.LoadListBox.TabIndex = 1
        '
        'UnloadListBox
        '
        Me.UnloadListBox.FormattingEnabled = True
        Me.UnloadListBox.Location = New System.Drawing.Point(220, 23)
        Me.UnloadListBox.Name = "UnloadListBox"
        Me.UnloadListBox.Size = New System.Drawing.Size(198, 264)
        Me.UnloadListBox.TabIndex = 2
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(9, 7)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(36, 13)
        Me.Label1.TabIndex = 5
        Me.Label1.Text = "Loads"
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Location = New System.Drawing.Point(217, 7)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(46, 13)
        Me.Label2.TabIndex = 6
        Me.Label2.Text = "Unloads"
        '
        'SidingNumListBox
        '
        Me.SidingNumListBox.FormattingEnabled = True
        Me.SidingNumListBox.Location = New System.Drawing.Point(428, 23)
        Me.SidingNumListBox.Name = "SidingNumListBox"
        Me.SidingNumListBox.Size = New System.Drawing.Size(154, 290)
        Me.SidingNumListBox.TabIndex = 10
        '
        'Label3
        '
        Me.Label3.AutoSize = True
        Me.Label3.Location = New System.Drawing.Point(425, 7)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(41, 13)
        Me.Label3.TabIndex = 11
        Me.Label3.Text = "Sidings"
        '
        'HighlightCarTypeCheckBox
        '
        Me.HighlightCarTypeCheckBox.AutoSize = True
        Me.HighlightCarTypeCheckBox.Location = New System.Drawing.Point(16, 304)
        Me.HighlightCarTypeCheckBox.Name = "HighlightCarTypeCheckBox"
        Me.HighlightCarTypeCheckBox.Size = New System.Drawing.Size(113, 17)
        Me.HighlightCarTypeCheckBox.TabIndex = 12
        Me.HighlightCarTypeCheckBox.Text = "Highlight Car Type"
        Me.HighlightCarTypeCheckBox.UseVisualStyleBackColor = True
        '
        'HighlightSidingCheckBox
        '
        Me.HighlightSidingCheckBox.AutoSize = True
        Me.HighlightSidingCheckBox.Location = New System.Drawing.Point(135, 304)
        Me.HighlightSidingCheckBox.Name = "HighlightSidingCheckBox"
        Me.HighlightSidingCheckBox.Size = New System.Drawing.Size(99, 17)
        Me.HighlightSidingCheckBox.TabIndex = 13
        Me.HighlightSidingCheckBox.Text = "Highlight Siding"
        Me.HighlightSidingCheckBox.UseVisualStyleBackColor = True
        '
        'carcheckform
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(594, 335)
        Me.Controls.Add(Me.HighlightSidingCheckBox)
        Me.Controls.Add(Me.HighlightCarTypeCheckBox)
        Me.Controls.Add(Me.Label3)
        Me.Controls.Add(Me.SidingNumListBox)
        Me.Controls.Add(Me.Label2)
        Me.Controls.Add(Me.Label1)
        Me.Controls.Add(Me.UnloadListBox)
        Me.Controls.Add(Me.LoadListBox)
        Me.Controls.Add(Me.ExitButton)
        Me.MaximizeBox = False
        Me.Name = "carcheckform"
        Me.Text = "Car U/L Check"
        Me.TopMost = True
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents ExitButton As System.Windows.Forms.Button
    Friend WithEvents LoadListBox As System.Windows.Forms.ListBox
    Friend WithEvents UnloadListBox As System.Windows.Forms.ListBox
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents SidingNumListBox As System.Windows.Forms.ListBox
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents HighlightCarTypeCheckBox As System.Windows.Forms.CheckBox
    Friend WithEvents HighlightSidingCheckBox As System.Windows.Forms.CheckBox
End Class
End Namespace
