Imports ElroBex
Namespace Global.SelsaNix
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class Form1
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(Form1))
        Me.GroupBox1 = New System.Windows.Forms.GroupBox()
        Me.Label4 = New System.Windows.Forms.Label()
        Me.GroupBox12 = New System.Windows.Forms.GroupBox()
        Me.MIMComboBox = New System.Windows.Forms.ComboBox()
        Me.MIMCheckBox = New System.Windows.Forms.CheckBox()
        Me.ChatTextBox = New System.Windows.Forms.TextBox()
        Me.GroupBox11 = New System.Windows.Forms.GroupBox()
        Me.OutputLabel1 = New System.Windows.Forms.Label()
        Me.OutputLabel2 = New System.Windows.Forms.Label()
        Me.OutputLabel3 = New System.Windows.Forms.Label()
        Me.OutputLabel4 = New System.Windows.Forms.Label()
        Me.OutputLabel5 = New System.Windows.Forms.Label()
        Me.OutputTextBox5 = New System.Windows.Forms.TextBox()
        Me.OutputTextBox4 = New System.Windows.Forms.TextBox()
        Me.OutputTextBox3 = New System.Windows.Forms.TextBox()
        Me.OutputTextBox2 = New System.Windows.Forms.TextBox()
        Me.OutputTextBox1 = New System.Windows.Forms.TextBox()
        Me.GroupBox10 = New System.Windows.Forms.GroupBox()
        Me.GrowShrinkComboBox = New System.Windows.Forms.ComboBox()
        Me.ShrinkButton = New System.Windows.Forms.Button()
        Me.GrowButton = New System.Windows.Forms.Button()
        Me.MoveLeftButton = New System.Windows.Forms.Button()
        Me.MoveDownButton = New System.Windows.Forms.Button()
        Me.MoveRightButton = New System.Windows.Forms.Button()
        Me.MoveUpButton = New System.Windows.Forms.Button()
        Me.SwapButton = New System.Windows.Forms.Button()
        Me.RLinComboBox = New System.Windows.Forms.ComboBox()
        Me.RLinButton = New System.Windows.Forms.Button()
        Me.GroupBox9 = New System.Windows.Forms.GroupBox()
        Me.SOPButton = New System.Windows.Forms.Button()
        Me.SCKButton = New System.Windows.Forms.Button()
        Me.CTButton = New System.Windows.Forms.Button()
        Me.DTButton = New System.Windows.Forms.Button()
        Me.GroupBox8 = New System.Windows.Forms.GroupBox()
        Me.SaveButton = New System.Windows.Forms.Button()
        Me.MaximizeButton = New System.Windows.Forms.Button()
        Me.MinimizeButton = New System.Windows.Forms.Button()
        Me.GroupBox7 = New System.Windows.Forms.GroupBox()
        Me.CopyTrackUpLeftButton = New System.Windows.Forms.Button()
        Me.CopyTrackLeftButton = New System.Windows.Forms.Button()
        Me.CopyTrackDownLeftButton = New System.Windows.Forms.Button()
        Me.CopyTrackDownButton = New System.Windows.Forms.Button()
        Me.CopyTrackDownRightButton = New System.Windows.Forms.Button()
        Me.CopyTrackRightButton = New System.Windows.Forms.Button()
        Me.CopyTrackUpRightButton = New System.Windows.Forms.Button()
        Me.CopyTrackUpButton = New System.Windows.Forms.Button()
        Me.label2 = New System.Windows.Forms.Label()
        Me.CopyTrackForwardButton = New System.Windows.Forms.Button()
        Me.CopyTrackBackwardButton = New System.Windows.Forms.Button()
        Me.GroupBox6 = New System.Windows.Forms.GroupBox()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.XOPButton = New System.Windows.Forms.Button()
        Me.SwapABLegsButton = New System.Windows.Forms.Button()
        Me.SwitchLengthComboBox = New System.Windows.Forms.ComboBox()
        Me.SwapCDLegsButton = New System.Windows.Forms.Button()
        Me.GroupBox5 = New System.Windows.Forms.GroupBox()
        Me.FindButton = New System.Windows.Forms.Button()
        Me.CCKButton = New System.Windows.Forms.Button()
        Me.CarTypesButton = New System.Windows.Forms.Button()
        Me.SidingNumberComboBox = New System.Windows.Forms.ComboBox()
        Me.UnloadSidingCheckBox = New System.Windows.Forms.CheckBox()
        Me.LoadSidingCheckBox = New System.Windows.Forms.CheckBox()
        Me.SetTrackLabelButton = New System.Windows.Forms.Button()
        Me.TrackLabelTextBox = New System.Windows.Forms.TextBox()
        Me.TrackLabelTypeComboBox = New System.Windows.Forms.ComboBox()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.GroupBox4 = New System.Windows.Forms.GroupBox()
        Me.TTLeadCheckBox = New System.Windows.Forms.CheckBox()
        Me.CopyForwardButton = New System.Windows.Forms.Button()
        Me.CopyBackwardButton = New System.Windows.Forms.Button()
        Me.ClearTrackSettingsButton = New System.Windows.Forms.Button()
        Me.RepairCheckBox = New System.Windows.Forms.CheckBox()
        Me.WashCheckBox = New System.Windows.Forms.CheckBox()
        Me.FuelCheckBox = New System.Windows.Forms.CheckBox()
        Me.TurntableCheckBox = New System.Windows.Forms.CheckBox()
        Me.RetardCheckBox = New System.Windows.Forms.CheckBox()
        Me.HumpCheckBox = New System.Windows.Forms.CheckBox()
        Me.XingCheckBox = New System.Windows.Forms.CheckBox()
        Me.HideCheckBox = New System.Windows.Forms.CheckBox()
        Me.MainlineCheckBox = New System.Windows.Forms.CheckBox()
        Me.GroupBox3 = New System.Windows.Forms.GroupBox()
        Me.ExitNumberComboBox = New System.Windows.Forms.ComboBox()
        Me.ExitCheckBox = New System.Windows.Forms.CheckBox()
        Me.VFYMButton = New System.Windows.Forms.Button()
        Me.HideAllCheckBox = New System.Windows.Forms.CheckBox()
        Me.PictureBox1 = New System.Windows.Forms.PictureBox()
        Me.GroupBox2 = New System.Windows.Forms.GroupBox()
        Me.PictureBox4 = New System.Windows.Forms.PictureBox()
        Me.PictureBox3 = New System.Windows.Forms.PictureBox()
        Me.PictureBox2 = New System.Windows.Forms.PictureBox()
        Me.TrackDeleteButton = New System.Windows.Forms.Button()
        Me.TrackDButton = New System.Windows.Forms.Button()
        Me.TrackCButton = New System.Windows.Forms.Button()
        Me.TrackBButton = New System.Windows.Forms.Button()
        Me.TrackAButton = New System.Windows.Forms.Button()
        Me.OpenFileDialog1 = New System.Windows.Forms.OpenFileDialog()
        Me.MenuStrip1 = New System.Windows.Forms.MenuStrip()
        Me.ProgramToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.QuitToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.MapFilesToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.NewYRDFileToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.EditYRDToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.CommunicationsToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.ChatToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.HelpToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.HotkeysToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.MapSpecToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolStripSeparator1 = New System.Windows.Forms.ToolStripSeparator()
        Me.AboutToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.GroupBox1.SuspendLayout()
        Me.GroupBox12.SuspendLayout()
        Me.GroupBox11.SuspendLayout()
        Me.GroupBox10.SuspendLayout()
        Me.GroupBox9.SuspendLayout()
        Me.GroupBox8.SuspendLayout()
        Me.GroupBox7.SuspendLayout()
        Me.GroupBox6.SuspendLayout()
        Me.GroupBox5.SuspendLayout()
        Me.GroupBox4.SuspendLayout()
        Me.GroupBox3.SuspendLayout()
        CType(Me.PictureBox1, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.GroupBox2.SuspendLayout()
        CType(Me.PictureBox4, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.PictureBox3, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.PictureBox2, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.MenuStrip1.SuspendLayout()
        Me.SuspendLayout()
        '
        'GroupBox1
        '
        Me.GroupBox1.Anchor = CType(((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.GroupBox1.Controls.Add(Me.Label4)
        Me.GroupBox1.Controls.Add(Me.GroupBox12)
        Me.GroupBox1.Controls.Add(Me.ChatTextBox)
        Me.GroupBox1.Controls.Add(Me.GroupBox11)
        Me.GroupBox1.Controls.Add(Me.GroupBox10)
        Me.GroupBox1.Controls.Add(Me.GroupBox9)
        Me.GroupBox1.Controls.Add(Me.GroupBox8)
        Me.GroupBox1.Controls.Add(Me.GroupBox7)
        Me.GroupBox1.Controls.Add(Me.GroupBox6)
        Me.GroupBox1.Controls.Add(Me.GroupBox5)
        Me.GroupBox1.Controls.Add(Me.SetTrackLabelButton)
        Me.GroupBox1.Controls.Add(Me.TrackLabelTextBox)
        Me.GroupBox1.Controls.Add(Me.TrackLabelTypeComboBox)
        Me.GroupBox1.Controls.Add(Me.Label1)
        Me.GroupBox1.Controls.Add(Me.GroupBox4)
        Me.GroupBox1.Controls.Add(Me.GroupBox3)
        Me.GroupBox1.Controls.Add(Me.PictureBox1)
        Me.GroupBox1.Controls.Add(Me.GroupBox2)
        Me.GroupBox1.Location = New System.Drawing.Point(0, 310)
        Me.GroupBox1.Name = "GroupBox1"
        Me.GroupBox1.Size = New System.Drawing.Size(1270, 148)
        Me.GroupBox1.TabIndex = 1
        Me.GroupBox1.TabStop = False
        '
        'Label4
        '
        Me.Label4.AutoSize = True
        Me.Label4.Location = New System.Drawing.Point(7, 126)
        Me.Label4.Name = "Label4"
        Me.Label4.Size = New System.Drawing.Size(29, 13)
        Me.Label4.TabIndex = 17
        Me.Label4.Text = "Chat"
        '
        'GroupBox12
        '
        Me.GroupBox12.Controls.Add(Me.MIMComboBox)
        Me.GroupBox12.Controls.Add(Me.MIMCheckBox)
        Me.GroupBox12.Location = New System.Drawing.Point(937, 8)
        Me.GroupBox12.Name = "GroupBox12"
        Me.GroupBox12.Size = New System.Drawing.Size(77, 136)
        Me.GroupBox12.TabIndex = 16
        Me.GroupBox12.TabStop = False
        Me.GroupBox12.Text = "MIMs"
        '
        'MIMComboBox
        '
        Me.MIMComboBox.FormattingEnabled = True
        Me.MIMComboBox.Location = New System.Drawing.Point(6, 50)
        Me.MIMComboBox.Name = "MIMComboBox"
        Me.MIMComboBox.Size = New System.Drawing.Size(65, 21)
        Me.MIMComboBox.TabIndex = 7
        '
        'MIMCheckBox
        '
        Me.MIMCheckBox.AutoSize = True
        Me.MIMCheckBox.Location = New System.Drawing.Point(20, 27)
        Me.MIMCheckBox.Name = "MIMCheckBox"
        Me.MIMCheckBox.Size = New System.Drawing.Size(47, 17)
        Me.MIMCheckBox.TabIndex = 12
        Me.MIMCheckBox.Text = "MIM"
        Me.MIMCheckBox.UseVisualStyleBackColor = True
        '
        'ChatTextBox
        '
        Me.ChatTextBox.Location = New System.Drawing.Point(36, 123)
        Me.ChatTextBox.Name = "ChatTextBox"
        Me.ChatTextBox.Size = New System.Drawing.Size(798, 20)
        Me.ChatTextBox.TabIndex = 8
        '
        'GroupBox11
        '
        Me.GroupBox11.Controls.Add(Me.OutputLabel1)
        Me.GroupBox11.Controls.Add(Me.OutputLabel2)
        Me.GroupBox11.Controls.Add(Me.OutputLabel3)
        Me.GroupBox11.Controls.Add(Me.OutputLabel4)
        Me.GroupBox11.Controls.Add(Me.OutputLabel5)
        Me.GroupBox11.Controls.Add(Me.OutputTextBox5)
        Me.GroupBox11.Controls.Add(Me.OutputTextBox4)
        Me.GroupBox11.Controls.Add(Me.OutputTextBox3)
        Me.GroupBox11.Controls.Add(Me.OutputTextBox2)
        Me.GroupBox11.Controls.Add(Me.OutputTextBox1)
        Me.GroupBox11.Location = New System.Drawing.Point(1020, 8)
        Me.GroupBox11.Name = "GroupBox11"
        Me.GroupBox11.Size = New System.Drawing.Size(196, 136)
        Me.GroupBox11.TabIndex = 15
        Me.GroupBox11.TabStop = False
        Me.GroupBox11.Text = "Output"
        '
        'OutputLabel1
        '
        Me.OutputLabel1.AutoSize = True
        Me.OutputLabel1.Location = New System.Drawing.Point(81, 19)
        Me.OutputLabel1.Name = "OutputLabel1"
        Me.OutputLabel1.Size = New System.Drawing.Size(71, 13)
        Me.OutputLabel1.TabIndex = 14
        Me.OutputLabel1.Text = "OutputLabel1"
        '
        'OutputLabel2
        '
        Me.OutputLabel2.AutoSize = True
        Me.OutputLabel2.Location = New System.Drawing.Point(81, 40)
        Me.OutputLabel2.Name = "OutputLabel2"
        Me.OutputLabel2.Size = New System.Drawing.Size(71, 13)
        Me.OutputLabel2.TabIndex = 13
        Me.OutputLabel2.Text = "OutputLabel2"
        '
        'OutputLabel3
        '
        Me.OutputLabel3.AutoSize = True
        Me.OutputLabel3.Location = New System.Drawing.Point(81, 62)
        Me.OutputLabel3.Name = "OutputLabel3"
        Me.OutputLabel3.Size = New System.Drawing.Size(71, 13)
        Me.OutputLabel3.TabIndex = 12
        Me.OutputLabel3.Text = "OutputLabel3"
        '
        'OutputLabel4
        '
        Me.OutputLabel4.AutoSize = True
        Me.OutputLabel4.Location = New System.Drawing.Point(81, 84)
        Me.OutputLabel4.Name = "OutputLabel4"
        Me.OutputLabel4.Size = New System.Drawing.Size(71, 13)
        Me.OutputLabel4.TabIndex = 11
        Me.OutputLabel4.Text = "OutputLabel4"
        '
        'OutputLabel5
        '
        Me.OutputLabel5.AutoSize = True
        Me.OutputLabel5.Location = New System.Drawing.Point(81, 106)
        Me.OutputLabel5.Name = "OutputLabel5"
        Me.OutputLabel5.Size = New System.Drawing.Size(71, 13)
        Me.OutputLabel5.TabIndex = 10
        Me.OutputLabel5.Text = "OutputLabel5"
        '
        'OutputTextBox5
        '
        Me.OutputTextBox5.Location = New System.Drawing.Point(5, 103)
        Me.OutputTextBox5.Name = "OutputTextBox5"
        Me.OutputTextBox5.Size = New System.Drawing.Size(70, 20)
        Me.OutputTextBox5.TabIndex = 9
        '
        'OutputTextBox4
        '
        Me.OutputTextBox4.Location = New System.Drawing.Point(5, 81)
        Me.OutputTextBox4.Name = "OutputTextBox4"
        Me.OutputTextBox4.Size = New System.Drawing.Size(70, 20)
        Me.OutputTextBox4.TabIndex = 9
        '
        'OutputTextBox3
        '
        Me.OutputTextBox3.Location = New System.Drawing.Point(4, 59)
        Me.OutputTextBox3.Name = "OutputTextBox3"
        Me.OutputTextBox3.Size = New System.Drawing.Size(70, 20)
        Me.OutputTextBox3.TabIndex = 9
        '
        'OutputTextBox2
        '
        Me.OutputTextBox2.Location = New System.Drawing.Point(4, 37)
        Me.OutputTextBox2.Name = "OutputTextBox2"
        Me.OutputTextBox2.Size = New System.Drawing.Size(70, 20)
        Me.OutputTextBox2.TabIndex = 9
        '
        'OutputTextBox1
        '
        Me.OutputTextBox1.Location = New System.Drawing.Point(4, 15)
        Me.OutputTextBox1.Name = "OutputTextBox1"
        Me.OutputTextBox1.Size = New System.Drawing.Size(70, 20)
        Me.OutputTextBox1.TabIndex = 8
        '
        'GroupBox10
        '
        Me.GroupBox10.Controls.Add(Me.GrowShrinkComboBox)
        Me.GroupBox10.Controls.Add(Me.ShrinkButton)
        Me.GroupBox10.Controls.Add(Me.GrowButton)
        Me.GroupBox10.Controls.Add(Me.MoveLeftButton)
        Me.GroupBox10.Controls.Add(Me.MoveDownButton)
        Me.GroupBox10.Controls.Add(Me.MoveRightButton)
        Me.GroupBox10.Controls.Add(Me.MoveUpButton)
        Me.GroupBox10.Controls.Add(Me.SwapButton)
        Me.GroupBox10.Controls.Add(Me.RLinComboBox)
        Me.GroupBox10.Controls.Add(Me.RLinButton)
        Me.GroupBox10.Location = New System.Drawing.Point(835, 8)
        Me.GroupBox10.Name = "GroupBox10"
        Me.GroupBox10.Size = New System.Drawing.Size(96, 136)
        Me.GroupBox10.TabIndex = 14
        Me.GroupBox10.TabStop = False
        Me.GroupBox10.Text = "Rpt + Move"
        '
        'GrowShrinkComboBox
        '
        Me.GrowShrinkComboBox.FormattingEnabled = True
        Me.GrowShrinkComboBox.Location = New System.Drawing.Point(25, 87)
        Me.GrowShrinkComboBox.Name = "GrowShrinkComboBox"
        Me.GrowShrinkComboBox.Size = New System.Drawing.Size(46, 21)
        Me.GrowShrinkComboBox.TabIndex = 9
        '
        'ShrinkButton
        '
        Me.ShrinkButton.Location = New System.Drawing.Point(49, 109)
        Me.ShrinkButton.Name = "ShrinkButton"
        Me.ShrinkButton.Size = New System.Drawing.Size(46, 23)
        Me.ShrinkButton.TabIndex = 5
        Me.ShrinkButton.Text = "Shrink"
        Me.ShrinkButton.UseVisualStyleBackColor = True
        '
        'GrowButton
        '
        Me.GrowButton.Location = New System.Drawing.Point(2, 109)
        Me.GrowButton.Name = "GrowButton"
        Me.GrowButton.Size = New System.Drawing.Size(46, 23)
        Me.GrowButton.TabIndex = 4
        Me.GrowButton.Text = "Grow"
        Me.GrowButton.UseVisualStyleBackColor = True
        '
        'MoveLeftButton
        '
        Me.MoveLeftButton.BackgroundImage = CType(resources.GetObject("MoveLeftButton.BackgroundImage"), System.Drawing.Image)
        Me.MoveLeftButton.Location = New System.Drawing.Point(71, 40)
        Me.MoveLeftButton.Name = "MoveLeftButton"
        Me.MoveLeftButton.Size = New System.Drawing.Size(23, 23)
        Me.MoveLeftButton.TabIndex = 13
        Me.MoveLeftButton.UseVisualStyleBackColor = True
        '
        'MoveDownButton
        '
        Me.MoveDownButton.BackgroundImage = CType(resources.GetObject("MoveDownButton.BackgroundImage"), System.Drawing.Image)
        Me.MoveDownButton.Location = New System.Drawing.Point(48, 40)
        Me.MoveDownButton.Name = "MoveDownButton"
        Me.MoveDownButton.Size = New System.Drawing.Size(23, 23)
        Me.MoveDownButton.TabIndex = 13
        Me.MoveDownButton.UseVisualStyleBackColor = True
        '
        'MoveRightButton
        '
        Me.MoveRightButton.BackgroundImage = CType(resources.GetObject("MoveRightButton.BackgroundImage"), System.Drawing.Image)
        Me.MoveRightButton.Location = New System.Drawing.Point(25, 40)
        Me.MoveRightButton.Name = "MoveRightButton"
        Me.MoveRightButton.Size = New System.Drawing.Size(23, 23)
        Me.MoveRightButton.TabIndex = 13
        Me.MoveRightButton.UseVisualStyleBackColor = True
        '
        'MoveUpButton
        '
        Me.MoveUpButton.BackgroundImage = CType(resources.GetObject("MoveUpButton.BackgroundImage"), System.Drawing.Image)
        Me.MoveUpButton.Location = New System.Drawing.Point(2, 40)
        Me.MoveUpButton.Name = "MoveUpButton"
        Me.MoveUpButton.Size = New System.Drawing.Size(23, 23)
        Me.MoveUpButton.TabIndex = 13
        Me.MoveUpButton.UseVisualStyleBackColor = True
        '
        'SwapButton
        '
        Me.SwapButton.Location = New System.Drawing.Point(25, 63)
        Me.SwapButton.Name = "SwapButton"
        Me.SwapButton.Size = New System.Drawing.Size(46, 23)
        Me.SwapButton.TabIndex = 14
        Me.SwapButton.Text = "Swap"
        Me.SwapButton.UseVisualStyleBackColor = True
        '
        'RLinComboBox
        '
        Me.RLinComboBox.FormattingEnabled = True
        Me.RLinComboBox.Location = New System.Drawing.Point(49, 17)
        Me.RLinComboBox.Name = "RLinComboBox"
        Me.RLinComboBox.Size = New System.Drawing.Size(46, 21)
        Me.RLinComboBox.TabIndex = 8
        '
        'RLinButton
        '
        Me.RLinButton.Location = New System.Drawing.Point(2, 16)
        Me.RLinButton.Name = "RLinButton"
        Me.RLinButton.Size = New System.Drawing.Size(46, 23)
        Me.RLinButton.TabIndex = 13
        Me.RLinButton.Text = "R-Lin"
        Me.RLinButton.UseVisualStyleBackColor = True
        '
        'GroupBox9
        '
        Me.GroupBox9.Controls.Add(Me.SOPButton)
        Me.GroupBox9.Controls.Add(Me.SCKButton)
        Me.GroupBox9.Controls.Add(Me.CTButton)
        Me.GroupBox9.Controls.Add(Me.DTButton)
        Me.GroupBox9.Location = New System.Drawing.Point(744, 47)
        Me.GroupBox9.Name = "GroupBox9"
        Me.GroupBox9.Size = New System.Drawing.Size(90, 71)
        Me.GroupBox9.TabIndex = 13
        Me.GroupBox9.TabStop = False
        Me.GroupBox9.Text = "Review"
        '
        'SOPButton
        '
        Me.SOPButton.Location = New System.Drawing.Point(46, 42)
        Me.SOPButton.Name = "SOPButton"
        Me.SOPButton.Size = New System.Drawing.Size(38, 23)
        Me.SOPButton.TabIndex = 13
        Me.SOPButton.Text = "SOP"
        Me.SOPButton.UseVisualStyleBackColor = True
        '
        'SCKButton
        '
        Me.SCKButton.Location = New System.Drawing.Point(3, 42)
        Me.SCKButton.Name = "SCKButton"
        Me.SCKButton.Size = New System.Drawing.Size(38, 23)
        Me.SCKButton.TabIndex = 12
        Me.SCKButton.Text = "SCK"
        Me.SCKButton.UseVisualStyleBackColor = True
        '
        'CTButton
        '
        Me.CTButton.Location = New System.Drawing.Point(46, 16)
        Me.CTButton.Name = "CTButton"
        Me.CTButton.Size = New System.Drawing.Size(38, 23)
        Me.CTButton.TabIndex = 12
        Me.CTButton.Text = "C-T"
        Me.CTButton.UseVisualStyleBackColor = True
        '
        'DTButton
        '
        Me.DTButton.Location = New System.Drawing.Point(4, 16)
        Me.DTButton.Name = "DTButton"
        Me.DTButton.Size = New System.Drawing.Size(38, 23)
        Me.DTButton.TabIndex = 11
        Me.DTButton.Text = "D-T"
        Me.DTButton.UseVisualStyleBackColor = True
        '
        'GroupBox8
        '
        Me.GroupBox8.Controls.Add(Me.SaveButton)
        Me.GroupBox8.Controls.Add(Me.MaximizeButton)
        Me.GroupBox8.Controls.Add(Me.MinimizeButton)
        Me.GroupBox8.Location = New System.Drawing.Point(744, 9)
        Me.GroupBox8.Name = "GroupBox8"
        Me.GroupBox8.Size = New System.Drawing.Size(90, 37)
        Me.GroupBox8.TabIndex = 12
        Me.GroupBox8.TabStop = False
        Me.GroupBox8.Text = "Form + Save"
        '
        'SaveButton
        '
        Me.SaveButton.BackColor = System.Drawing.SystemColors.Control
        Me.SaveButton.Image = CType(resources.GetObject("SaveButton.Image"), System.Drawing.Image)
        Me.SaveButton.Location = New System.Drawing.Point(61, 12)
        Me.SaveButton.Name = "SaveButton"
        Me.SaveButton.Size = New System.Drawing.Size(23, 23)
        Me.SaveButton.TabIndex = 12
        Me.SaveButton.UseVisualStyleBackColor = False
        '
        'MaximizeButton
        '
        Me.MaximizeButton.BackColor = System.Drawing.SystemColors.Control
        Me.MaximizeButton.Image = CType(resources.GetObject("MaximizeButton.Image"), System.Drawing.Image)
        Me.MaximizeButton.Location = New System.Drawing.Point(32, 12)
        Me.MaximizeButton.Name = "MaximizeButton"
        Me.MaximizeButton.Size = New System.Drawing.Size(23, 23)
        Me.MaximizeButton.TabIndex = 11
        Me.MaximizeButton.UseVisualStyleBackColor = False
        '
        'MinimizeButton
        '
        Me.MinimizeButton.BackColor = System.Drawing.SystemColors.Control
        Me.MinimizeButton.Image = CType(resources.GetObject("MinimizeButton.Image"), System.Drawing.Image)
        Me.MinimizeButton.Location = New System.Drawing.Point(3, 12)
        Me.MinimizeButton.Name = "MinimizeButton"
        Me.MinimizeButton.Size = New System.Drawing.Size(23, 23)
        Me.MinimizeButton.TabIndex = 10
        Me.MinimizeButton.UseVisualStyleBackColor = False
        '
        'GroupBox7
        '
        Me.GroupBox7.Controls.Add(Me.CopyTrackUpLeftButton)
        Me.GroupBox7.Controls.Add(Me.CopyTrackLeftButton)
        Me.GroupBox7.Controls.Add(Me.CopyTrackDownLeftButton)
        Me.GroupBox7.Controls.Add(Me.CopyTrackDownButton)
        Me.GroupBox7.Controls.Add(Me.CopyTrackDownRightButton)
        Me.GroupBox7.Controls.Add(Me.CopyTrackRightButton)
        Me.GroupBox7.Controls.Add(Me.CopyTrackUpRightButton)
        Me.GroupBox7.Controls.Add(Me.CopyTrackUpButton)
        Me.GroupBox7.Controls.Add(Me.label2)
        Me.GroupBox7.Controls.Add(Me.CopyTrackForwardButton)
        Me.GroupBox7.Controls.Add(Me.CopyTrackBackwardButton)
        Me.GroupBox7.Location = New System.Drawing.Point(657, 9)
        Me.GroupBox7.Name = "GroupBox7"
        Me.GroupBox7.Size = New System.Drawing.Size(86, 109)
        Me.GroupBox7.TabIndex = 8
        Me.GroupBox7.TabStop = False
        Me.GroupBox7.Text = "Copy Track"
        '
        'CopyTrackUpLeftButton
        '
        Me.CopyTrackUpLeftButton.BackgroundImage = CType(resources.GetObject("CopyTrackUpLeftButton.BackgroundImage"), System.Drawing.Image)
        Me.CopyTrackUpLeftButton.Location = New System.Drawing.Point(6, 37)
        Me.CopyTrackUpLeftButton.Name = "CopyTrackUpLeftButton"
        Me.CopyTrackUpLeftButton.Size = New System.Drawing.Size(23, 23)
        Me.CopyTrackUpLeftButton.TabIndex = 15
        Me.CopyTrackUpLeftButton.UseVisualStyleBackColor = True
        '
        'CopyTrackLeftButton
        '
        Me.CopyTrackLeftButton.BackgroundImage = CType(resources.GetObject("CopyTrackLeftButton.BackgroundImage"), System.Drawing.Image)
        Me.CopyTrackLeftButton.Location = New System.Drawing.Point(6, 59)
        Me.CopyTrackLeftButton.Name = "CopyTrackLeftButton"
        Me.CopyTrackLeftButton.Size = New System.Drawing.Size(23, 23)
        Me.CopyTrackLeftButton.TabIndex = 15
        Me.CopyTrackLeftButton.UseVisualStyleBackColor = True
        '
        'CopyTrackDownLeftButton
        '
        Me.CopyTrackDownLeftButton.BackgroundImage = CType(resources.GetObject("CopyTrackDownLeftButton.BackgroundImage"), System.Drawing.Image)
        Me.CopyTrackDownLeftButton.Location = New System.Drawing.Point(6, 83)
        Me.CopyTrackDownLeftButton.Name = "CopyTrackDownLeftButton"
        Me.CopyTrackDownLeftButton.Size = New System.Drawing.Size(23, 23)
        Me.CopyTrackDownLeftButton.TabIndex = 15
        Me.CopyTrackDownLeftButton.UseVisualStyleBackColor = True
        '
        'CopyTrackDownButton
        '
        Me.CopyTrackDownButton.BackgroundImage = CType(resources.GetObject("CopyTrackDownButton.BackgroundImage"), System.Drawing.Image)
        Me.CopyTrackDownButton.Location = New System.Drawing.Point(29, 83)
        Me.CopyTrackDownButton.Name = "CopyTrackDownButton"
        Me.CopyTrackDownButton.Size = New System.Drawing.Size(23, 23)
        Me.CopyTrackDownButton.TabIndex = 15
        Me.CopyTrackDownButton.UseVisualStyleBackColor = True
        '
        'CopyTrackDownRightButton
        '
        Me.CopyTrackDownRightButton.BackgroundImage = CType(resources.GetObject("CopyTrackDownRightButton.BackgroundImage"), System.Drawing.Image)
        Me.CopyTrackDownRightButton.Location = New System.Drawing.Point(52, 83)
        Me.CopyTrackDownRightButton.Name = "CopyTrackDownRightButton"
        Me.CopyTrackDownRightButton.Size = New System.Drawing.Size(23, 23)
        Me.CopyTrackDownRightButton.TabIndex = 15
        Me.CopyTrackDownRightButton.UseVisualStyleBackColor = True
        '
        'CopyTrackRightButton
        '
        Me.CopyTrackRightButton.BackgroundImage = CType(resources.GetObject("CopyTrackRightButton.BackgroundImage"), System.Drawing.Image)
        Me.CopyTrackRightButton.Location = New System.Drawing.Point(52, 60)
        Me.CopyTrackRightButton.Name = "CopyTrackRightButton"
        Me.CopyTrackRightButton.Size = New System.Drawing.Size(23, 23)
        Me.CopyTrackRightButton.TabIndex = 15
        Me.CopyTrackRightButton.UseVisualStyleBackColor = True
        '
        'CopyTrackUpRightButton
        '
        Me.CopyTrackUpRightButton.BackgroundImage = CType(resources.GetObject("CopyTrackUpRightButton.BackgroundImage"), System.Drawing.Image)
        Me.CopyTrackUpRightButton.Location = New System.Drawing.Point(52, 37)
        Me.CopyTrackUpRightButton.Name = "CopyTrackUpRightButton"
        Me.CopyTrackUpRightButton.Size = New System.Drawing.Size(23, 23)
        Me.CopyTrackUpRightButton.TabIndex = 15
        Me.CopyTrackUpRightButton.UseVisualStyleBackColor = True
        '
        'CopyTrackUpButton
        '
        Me.CopyTrackUpButton.BackgroundImage = CType(resources.GetObject("CopyTrackUpButton.BackgroundImage"), System.Drawing.Image)
        Me.CopyTrackUpButton.Location = New System.Drawing.Point(29, 37)
        Me.CopyTrackUpButton.Name = "CopyTrackUpButton"
        Me.CopyTrackUpButton.Size = New System.Drawing.Size(23, 23)
        Me.CopyTrackUpButton.TabIndex = 14
        Me.CopyTrackUpButton.UseVisualStyleBackColor = True
        '
        'label2
        '
        Me.label2.AutoSize = True
        Me.label2.Location = New System.Drawing.Point(32, 66)
        Me.label2.Name = "label2"
        Me.label2.Size = New System.Drawing.Size(20, 13)
        Me.label2.TabIndex = 9
        Me.label2.Text = "Cp"
        '
        'CopyTrackForwardButton
        '
        Me.CopyTrackForwardButton.BackColor = System.Drawing.Color.FromArgb(CType(CType(255, Byte), Integer), CType(CType(128, Byte), Integer), CType(CType(255, Byte), Integer))
        Me.CopyTrackForwardButton.Location = New System.Drawing.Point(44, 13)
        Me.CopyTrackForwardButton.Name = "CopyTrackForwardButton"
        Me.CopyTrackForwardButton.Size = New System.Drawing.Size(34, 23)
        Me.CopyTrackForwardButton.TabIndex = 10
        Me.CopyTrackForwardButton.UseVisualStyleBackColor = False
        '
        'CopyTrackBackwardButton
        '
        Me.CopyTrackBackwardButton.BackColor = System.Drawing.Color.Cyan
        Me.CopyTrackBackwardButton.Location = New System.Drawing.Point(4, 13)
        Me.CopyTrackBackwardButton.Name = "CopyTrackBackwardButton"
        Me.CopyTrackBackwardButton.Size = New System.Drawing.Size(34, 23)
        Me.CopyTrackBackwardButton.TabIndex = 9
        Me.CopyTrackBackwardButton.UseVisualStyleBackColor = False
        '
        'GroupBox6
        '
        Me.GroupBox6.Controls.Add(Me.Label3)
        Me.GroupBox6.Controls.Add(Me.XOPButton)
        Me.GroupBox6.Controls.Add(Me.SwapABLegsButton)
        Me.GroupBox6.Controls.Add(Me.SwitchLengthComboBox)
        Me.GroupBox6.Controls.Add(Me.SwapCDLegsButton)
        Me.GroupBox6.Location = New System.Drawing.Point(482, 68)
        Me.GroupBox6.Name = "GroupBox6"
        Me.GroupBox6.Size = New System.Drawing.Size(174, 51)
        Me.GroupBox6.TabIndex = 11
        Me.GroupBox6.TabStop = False
        Me.GroupBox6.Text = "Switches"
        '
        'Label3
        '
        Me.Label3.AutoSize = True
        Me.Label3.Location = New System.Drawing.Point(99, 8)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(60, 13)
        Me.Label3.TabIndex = 12
        Me.Label3.Text = "Swap Legs"
        '
        'XOPButton
        '
        Me.XOPButton.Location = New System.Drawing.Point(51, 22)
        Me.XOPButton.Name = "XOPButton"
        Me.XOPButton.Size = New System.Drawing.Size(38, 23)
        Me.XOPButton.TabIndex = 11
        Me.XOPButton.Text = "XOP"
        Me.XOPButton.UseVisualStyleBackColor = True
        '
        'SwapABLegsButton
        '
        Me.SwapABLegsButton.BackColor = System.Drawing.Color.Cyan
        Me.SwapABLegsButton.Location = New System.Drawing.Point(91, 22)
        Me.SwapABLegsButton.Name = "SwapABLegsButton"
        Me.SwapABLegsButton.Size = New System.Drawing.Size(38, 23)
        Me.SwapABLegsButton.TabIndex = 11
        Me.SwapABLegsButton.Text = "AB"
        Me.SwapABLegsButton.UseVisualStyleBackColor = False
        '
        'SwitchLengthComboBox
        '
        Me.SwitchLengthComboBox.FormattingEnabled = True
        Me.SwitchLengthComboBox.Location = New System.Drawing.Point(6, 23)
        Me.SwitchLengthComboBox.Name = "SwitchLengthComboBox"
        Me.SwitchLengthComboBox.Size = New System.Drawing.Size(42, 21)
        Me.SwitchLengthComboBox.TabIndex = 8
        '
        'SwapCDLegsButton
        '
        Me.SwapCDLegsButton.BackColor = System.Drawing.Color.Violet
        Me.SwapCDLegsButton.Location = New System.Drawing.Point(130, 22)
        Me.SwapCDLegsButton.Name = "SwapCDLegsButton"
        Me.SwapCDLegsButton.Size = New System.Drawing.Size(38, 23)
        Me.SwapCDLegsButton.TabIndex = 10
        Me.SwapCDLegsButton.Text = "CD"
        Me.SwapCDLegsButton.UseVisualStyleBackColor = False
        '
        'GroupBox5
        '
        Me.GroupBox5.Controls.Add(Me.FindButton)
        Me.GroupBox5.Controls.Add(Me.CCKButton)
        Me.GroupBox5.Controls.Add(Me.CarTypesButton)
        Me.GroupBox5.Controls.Add(Me.SidingNumberComboBox)
        Me.GroupBox5.Controls.Add(Me.UnloadSidingCheckBox)
        Me.GroupBox5.Controls.Add(Me.LoadSidingCheckBox)
        Me.GroupBox5.Location = New System.Drawing.Point(480, 9)
        Me.GroupBox5.Name = "GroupBox5"
        Me.GroupBox5.Size = New System.Drawing.Size(176, 59)
        Me.GroupBox5.TabIndex = 10
        Me.GroupBox5.TabStop = False
        Me.GroupBox5.Text = "Load/Unload"
        '
        'FindButton
        '
        Me.FindButton.Location = New System.Drawing.Point(124, 34)
        Me.FindButton.Name = "FindButton"
        Me.FindButton.Size = New System.Drawing.Size(38, 23)
        Me.FindButton.TabIndex = 11
        Me.FindButton.Text = "Find"
        Me.FindButton.UseVisualStyleBackColor = True
        '
        'CCKButton
        '
        Me.CCKButton.Location = New System.Drawing.Point(76, 34)
        Me.CCKButton.Name = "CCKButton"
        Me.CCKButton.Size = New System.Drawing.Size(38, 23)
        Me.CCKButton.TabIndex = 10
        Me.CCKButton.Text = "CCK"
        Me.CCKButton.UseVisualStyleBackColor = True
        '
        'CarTypesButton
        '
        Me.CarTypesButton.Location = New System.Drawing.Point(124, 10)
        Me.CarTypesButton.Name = "CarTypesButton"
        Me.CarTypesButton.Size = New System.Drawing.Size(38, 23)
        Me.CarTypesButton.TabIndex = 9
        Me.CarTypesButton.Text = "Cars"
        Me.CarTypesButton.UseVisualStyleBackColor = True
        '
        'SidingNumberComboBox
        '
        Me.SidingNumberComboBox.FormattingEnabled = True
        Me.SidingNumberComboBox.Location = New System.Drawing.Point(76, 10)
        Me.SidingNumberComboBox.Name = "SidingNumberComboBox"
        Me.SidingNumberComboBox.Size = New System.Drawing.Size(42, 21)
        Me.SidingNumberComboBox.TabIndex = 5
        '
        'UnloadSidingCheckBox
        '
        Me.UnloadSidingCheckBox.AutoSize = True
        Me.UnloadSidingCheckBox.Location = New System.Drawing.Point(7, 36)
        Me.UnloadSidingCheckBox.Name = "UnloadSidingCheckBox"
        Me.UnloadSidingCheckBox.Size = New System.Drawing.Size(64, 17)
        Me.UnloadSidingCheckBox.TabIndex = 12
        Me.UnloadSidingCheckBox.Text = "UnLoad"
        Me.UnloadSidingCheckBox.UseVisualStyleBackColor = True
        '
        'LoadSidingCheckBox
        '
        Me.LoadSidingCheckBox.AutoSize = True
        Me.LoadSidingCheckBox.Location = New System.Drawing.Point(7, 19)
        Me.LoadSidingCheckBox.Name = "LoadSidingCheckBox"
        Me.LoadSidingCheckBox.Size = New System.Drawing.Size(50, 17)
        Me.LoadSidingCheckBox.TabIndex = 12
        Me.LoadSidingCheckBox.Text = "Load"
        Me.LoadSidingCheckBox.UseVisualStyleBackColor = True
        '
        'SetTrackLabelButton
        '
        Me.SetTrackLabelButton.Location = New System.Drawing.Point(439, 98)
        Me.SetTrackLabelButton.Name = "SetTrackLabelButton"
        Me.SetTrackLabelButton.Size = New System.Drawing.Size(38, 23)
        Me.SetTrackLabelButton.TabIndex = 8
        Me.SetTrackLabelButton.Text = "Set"
        Me.SetTrackLabelButton.UseVisualStyleBackColor = True
        '
        'TrackLabelTextBox
        '
        Me.TrackLabelTextBox.Location = New System.Drawing.Point(36, 98)
        Me.TrackLabelTextBox.Name = "TrackLabelTextBox"
        Me.TrackLabelTextBox.Size = New System.Drawing.Size(325, 20)
        Me.TrackLabelTextBox.TabIndex = 8
        '
        'TrackLabelTypeComboBox
        '
        Me.TrackLabelTypeComboBox.FormattingEnabled = True
        Me.TrackLabelTypeComboBox.Location = New System.Drawing.Point(366, 98)
        Me.TrackLabelTypeComboBox.Name = "TrackLabelTypeComboBox"
        Me.TrackLabelTypeComboBox.Size = New System.Drawing.Size(71, 21)
        Me.TrackLabelTypeComboBox.TabIndex = 4
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(7, 101)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(28, 13)
        Me.Label1.TabIndex = 8
        Me.Label1.Text = "Text"
        '
        'GroupBox4
        '
        Me.GroupBox4.Controls.Add(Me.TTLeadCheckBox)
        Me.GroupBox4.Controls.Add(Me.CopyForwardButton)
        Me.GroupBox4.Controls.Add(Me.CopyBackwardButton)
        Me.GroupBox4.Controls.Add(Me.ClearTrackSettingsButton)
        Me.GroupBox4.Controls.Add(Me.RepairCheckBox)
        Me.GroupBox4.Controls.Add(Me.WashCheckBox)
        Me.GroupBox4.Controls.Add(Me.FuelCheckBox)
        Me.GroupBox4.Controls.Add(Me.TurntableCheckBox)
        Me.GroupBox4.Controls.Add(Me.RetardCheckBox)
        Me.GroupBox4.Controls.Add(Me.HumpCheckBox)
        Me.GroupBox4.Controls.Add(Me.XingCheckBox)
        Me.GroupBox4.Controls.Add(Me.HideCheckBox)
        Me.GroupBox4.Controls.Add(Me.MainlineCheckBox)
        Me.GroupBox4.Location = New System.Drawing.Point(228, 9)
        Me.GroupBox4.Name = "GroupBox4"
        Me.GroupBox4.Size = New System.Drawing.Size(250, 86)
        Me.GroupBox4.TabIndex = 9
        Me.GroupBox4.TabStop = False
        Me.GroupBox4.Text = "Special Tracks"
        '
        'TTLeadCheckBox
        '
        Me.TTLeadCheckBox.AutoSize = True
        Me.TTLeadCheckBox.Location = New System.Drawing.Point(109, 63)
        Me.TTLeadCheckBox.Name = "TTLeadCheckBox"
        Me.TTLeadCheckBox.Size = New System.Drawing.Size(53, 17)
        Me.TTLeadCheckBox.TabIndex = 12
        Me.TTLeadCheckBox.Text = "Tlead"
        Me.TTLeadCheckBox.UseVisualStyleBackColor = True
        '
        'CopyForwardButton
        '
        Me.CopyForwardButton.BackColor = System.Drawing.Color.FromArgb(CType(CType(255, Byte), Integer), CType(CType(128, Byte), Integer), CType(CType(255, Byte), Integer))
        Me.CopyForwardButton.Location = New System.Drawing.Point(213, 40)
        Me.CopyForwardButton.Name = "CopyForwardButton"
        Me.CopyForwardButton.Size = New System.Drawing.Size(34, 20)
        Me.CopyForwardButton.TabIndex = 11
        Me.CopyForwardButton.UseVisualStyleBackColor = False
        '
        'CopyBackwardButton
        '
        Me.CopyBackwardButton.BackColor = System.Drawing.Color.Cyan
        Me.CopyBackwardButton.Location = New System.Drawing.Point(213, 62)
        Me.CopyBackwardButton.Name = "CopyBackwardButton"
        Me.CopyBackwardButton.Size = New System.Drawing.Size(34, 20)
        Me.CopyBackwardButton.TabIndex = 10
        Me.CopyBackwardButton.UseVisualStyleBackColor = False
        '
        'ClearTrackSettingsButton
        '
        Me.ClearTrackSettingsButton.Location = New System.Drawing.Point(212, 18)
        Me.ClearTrackSettingsButton.Name = "ClearTrackSettingsButton"
        Me.ClearTrackSettingsButton.Size = New System.Drawing.Size(34, 20)
        Me.ClearTrackSettingsButton.TabIndex = 9
        Me.ClearTrackSettingsButton.Text = "Clr"
        Me.ClearTrackSettingsButton.UseVisualStyleBackColor = True
        '
        'RepairCheckBox
        '
        Me.RepairCheckBox.AutoSize = True
        Me.RepairCheckBox.Location = New System.Drawing.Point(162, 63)
        Me.RepairCheckBox.Name = "RepairCheckBox"
        Me.RepairCheckBox.Size = New System.Drawing.Size(57, 17)
        Me.RepairCheckBox.TabIndex = 11
        Me.RepairCheckBox.Text = "Repair"
        Me.RepairCheckBox.UseVisualStyleBackColor = True
        '
        'WashCheckBox
        '
        Me.WashCheckBox.AutoSize = True
        Me.WashCheckBox.Location = New System.Drawing.Point(162, 41)
        Me.WashCheckBox.Name = "WashCheckBox"
        Me.WashCheckBox.Size = New System.Drawing.Size(54, 17)
        Me.WashCheckBox.TabIndex = 11
        Me.WashCheckBox.Text = "Wash"
        Me.WashCheckBox.UseVisualStyleBackColor = True
        '
        'FuelCheckBox
        '
        Me.FuelCheckBox.AutoSize = True
        Me.FuelCheckBox.Location = New System.Drawing.Point(162, 20)
        Me.FuelCheckBox.Name = "FuelCheckBox"
        Me.FuelCheckBox.Size = New System.Drawing.Size(46, 17)
        Me.FuelCheckBox.TabIndex = 11
        Me.FuelCheckBox.Text = "Fuel"
        Me.FuelCheckBox.UseVisualStyleBackColor = True
        '
        'TurntableCheckBox
        '
        Me.TurntableCheckBox.AutoSize = True
        Me.TurntableCheckBox.Location = New System.Drawing.Point(54, 63)
        Me.TurntableCheckBox.Name = "TurntableCheckBox"
        Me.TurntableCheckBox.Size = New System.Drawing.Size(45, 17)
        Me.TurntableCheckBox.TabIndex = 11
        Me.TurntableCheckBox.Text = "T/T"
        Me.TurntableCheckBox.UseVisualStyleBackColor = True
        '
        'RetardCheckBox
        '
        Me.RetardCheckBox.AutoSize = True
        Me.RetardCheckBox.Location = New System.Drawing.Point(54, 42)
        Me.RetardCheckBox.Name = "RetardCheckBox"
        Me.RetardCheckBox.Size = New System.Drawing.Size(58, 17)
        Me.RetardCheckBox.TabIndex = 11
        Me.RetardCheckBox.Text = "Retard"
        Me.RetardCheckBox.UseVisualStyleBackColor = True
        '
        'HumpCheckBox
        '
        Me.HumpCheckBox.AutoSize = True
        Me.HumpCheckBox.Location = New System.Drawing.Point(54, 20)
        Me.HumpCheckBox.Name = "HumpCheckBox"
        Me.HumpCheckBox.Size = New System.Drawing.Size(54, 17)
        Me.HumpCheckBox.TabIndex = 11
        Me.HumpCheckBox.Text = "Hump"
        Me.HumpCheckBox.UseVisualStyleBackColor = True
        '
        'XingCheckBox
        '
        Me.XingCheckBox.AutoSize = True
        Me.XingCheckBox.Location = New System.Drawing.Point(4, 63)
        Me.XingCheckBox.Name = "XingCheckBox"
        Me.XingCheckBox.Size = New System.Drawing.Size(47, 17)
        Me.XingCheckBox.TabIndex = 11
        Me.XingCheckBox.Text = "Xing"
        Me.XingCheckBox.UseVisualStyleBackColor = True
        '
        'HideCheckBox
        '
        Me.HideCheckBox.AutoSize = True
        Me.HideCheckBox.Location = New System.Drawing.Point(4, 42)
        Me.HideCheckBox.Name = "HideCheckBox"
        Me.HideCheckBox.Size = New System.Drawing.Size(48, 17)
        Me.HideCheckBox.TabIndex = 11
        Me.HideCheckBox.Text = "Hide"
        Me.HideCheckBox.UseVisualStyleBackColor = True
        '
        'MainlineCheckBox
        '
        Me.MainlineCheckBox.AutoSize = True
        Me.MainlineCheckBox.Location = New System.Drawing.Point(4, 19)
        Me.MainlineCheckBox.Name = "MainlineCheckBox"
        Me.MainlineCheckBox.Size = New System.Drawing.Size(46, 17)
        Me.MainlineCheckBox.TabIndex = 10
        Me.MainlineCheckBox.Text = "M/L"
        Me.MainlineCheckBox.UseVisualStyleBackColor = True
        '
        'GroupBox3
        '
        Me.GroupBox3.Controls.Add(Me.ExitNumberComboBox)
        Me.GroupBox3.Controls.Add(Me.ExitCheckBox)
        Me.GroupBox3.Controls.Add(Me.VFYMButton)
        Me.GroupBox3.Controls.Add(Me.HideAllCheckBox)
        Me.GroupBox3.Location = New System.Drawing.Point(7, 57)
        Me.GroupBox3.Name = "GroupBox3"
        Me.GroupBox3.Size = New System.Drawing.Size(219, 38)
        Me.GroupBox3.TabIndex = 8
        Me.GroupBox3.TabStop = False
        Me.GroupBox3.Text = "View + Exits"
        '
        'ExitNumberComboBox
        '
        Me.ExitNumberComboBox.FormattingEnabled = True
        Me.ExitNumberComboBox.Location = New System.Drawing.Point(170, 13)
        Me.ExitNumberComboBox.Name = "ExitNumberComboBox"
        Me.ExitNumberComboBox.Size = New System.Drawing.Size(41, 21)
        Me.ExitNumberComboBox.TabIndex = 6
        '
        'ExitCheckBox
        '
        Me.ExitCheckBox.AutoSize = True
        Me.ExitCheckBox.Location = New System.Drawing.Point(125, 15)
        Me.ExitCheckBox.Name = "ExitCheckBox"
        Me.ExitCheckBox.Size = New System.Drawing.Size(43, 17)
        Me.ExitCheckBox.TabIndex = 9
        Me.ExitCheckBox.Text = "Exit"
        Me.ExitCheckBox.UseVisualStyleBackColor = True
        '
        'VFYMButton
        '
        Me.VFYMButton.Location = New System.Drawing.Point(72, 12)
        Me.VFYMButton.Name = "VFYMButton"
        Me.VFYMButton.Size = New System.Drawing.Size(47, 23)
        Me.VFYMButton.TabIndex = 7
        Me.VFYMButton.Text = "V-FYM"
        Me.VFYMButton.UseVisualStyleBackColor = True
        '
        'HideAllCheckBox
        '
        Me.HideAllCheckBox.AutoSize = True
        Me.HideAllCheckBox.Location = New System.Drawing.Point(6, 15)
        Me.HideAllCheckBox.Name = "HideAllCheckBox"
        Me.HideAllCheckBox.Size = New System.Drawing.Size(62, 17)
        Me.HideAllCheckBox.TabIndex = 9
        Me.HideAllCheckBox.Text = "Hide All"
        Me.HideAllCheckBox.UseVisualStyleBackColor = True
        '
        'PictureBox1
        '
        Me.PictureBox1.BackColor = System.Drawing.Color.Green
        Me.PictureBox1.Location = New System.Drawing.Point(25, 22)
        Me.PictureBox1.Name = "PictureBox1"
        Me.PictureBox1.Size = New System.Drawing.Size(6, 6)
        Me.PictureBox1.TabIndex = 7
        Me.PictureBox1.TabStop = False
        '
        'GroupBox2
        '
        Me.GroupBox2.Controls.Add(Me.PictureBox4)
        Me.GroupBox2.Controls.Add(Me.PictureBox3)
        Me.GroupBox2.Controls.Add(Me.PictureBox2)
        Me.GroupBox2.Controls.Add(Me.TrackDeleteButton)
        Me.GroupBox2.Controls.Add(Me.TrackDButton)
        Me.GroupBox2.Controls.Add(Me.TrackCButton)
        Me.GroupBox2.Controls.Add(Me.TrackBButton)
        Me.GroupBox2.Controls.Add(Me.TrackAButton)
        Me.GroupBox2.Location = New System.Drawing.Point(6, 9)
        Me.GroupBox2.Name = "GroupBox2"
        Me.GroupBox2.Size = New System.Drawing.Size(220, 48)
        Me.GroupBox2.TabIndex = 0
        Me.GroupBox2.TabStop = False
        Me.GroupBox2.Text = "Track Scheme"
        '
        'PictureBox4
        '
        Me.PictureBox4.BackColor = System.Drawing.Color.Red
        Me.PictureBox4.Location = New System.Drawing.Point(132, 13)
        Me.PictureBox4.Name = "PictureBox4"
        Me.PictureBox4.Size = New System.Drawing.Size(6, 6)
        Me.PictureBox4.TabIndex = 8
        Me.PictureBox4.TabStop = False
        '
        'PictureBox3
        '
        Me.PictureBox3.BackColor = System.Drawing.Color.Green
        Me.PictureBox3.Location = New System.Drawing.Point(95, 13)
        Me.PictureBox3.Name = "PictureBox3"
        Me.PictureBox3.Size = New System.Drawing.Size(6, 6)
        Me.PictureBox3.TabIndex = 8
        Me.PictureBox3.TabStop = False
        '
        'PictureBox2
        '
        Me.PictureBox2.BackColor = System.Drawing.Color.Red
        Me.PictureBox2.Location = New System.Drawing.Point(55, 13)
        Me.PictureBox2.Name = "PictureBox2"
        Me.PictureBox2.Size = New System.Drawing.Size(6, 6)
        Me.PictureBox2.TabIndex = 8
        Me.PictureBox2.TabStop = False
        '
        'TrackDeleteButton
        '
        Me.TrackDeleteButton.Location = New System.Drawing.Point(158, 20)
        Me.TrackDeleteButton.Name = "TrackDeleteButton"
        Me.TrackDeleteButton.Size = New System.Drawing.Size(56, 23)
        Me.TrackDeleteButton.TabIndex = 7
        Me.TrackDeleteButton.Text = "Delete"
        Me.TrackDeleteButton.UseVisualStyleBackColor = True
        '
        'TrackDButton
        '
        Me.TrackDButton.BackColor = System.Drawing.Color.FromArgb(CType(CType(192, Byte), Integer), CType(CType(0, Byte), Integer), CType(CType(192, Byte), Integer))
        Me.TrackDButton.Location = New System.Drawing.Point(120, 20)
        Me.TrackDButton.Name = "TrackDButton"
        Me.TrackDButton.Size = New System.Drawing.Size(32, 23)
        Me.TrackDButton.TabIndex = 7
        Me.TrackDButton.Text = "D"
        Me.TrackDButton.UseVisualStyleBackColor = False
        '
        'TrackCButton
        '
        Me.TrackCButton.BackColor = System.Drawing.Color.FromArgb(CType(CType(255, Byte), Integer), CType(CType(128, Byte), Integer), CType(CType(255, Byte), Integer))
        Me.TrackCButton.Location = New System.Drawing.Point(82, 20)
        Me.TrackCButton.Name = "TrackCButton"
        Me.TrackCButton.Size = New System.Drawing.Size(32, 23)
        Me.TrackCButton.TabIndex = 7
        Me.TrackCButton.Text = "C"
        Me.TrackCButton.UseVisualStyleBackColor = False
        '
        'TrackBButton
        '
        Me.TrackBButton.BackColor = System.Drawing.Color.FromArgb(CType(CType(0, Byte), Integer), CType(CType(192, Byte), Integer), CType(CType(192, Byte), Integer))
        Me.TrackBButton.Location = New System.Drawing.Point(44, 20)
        Me.TrackBButton.Name = "TrackBButton"
        Me.TrackBButton.Size = New System.Drawing.Size(32, 23)
        Me.TrackBButton.TabIndex = 7
        Me.TrackBButton.Text = "B"
        Me.TrackBButton.UseVisualStyleBackColor = False
        '
        'TrackAButton
        '
        Me.TrackAButton.BackColor = System.Drawing.Color.Cyan
        Me.TrackAButton.Location = New System.Drawing.Point(6, 20)
        Me.TrackAButton.Name = "TrackAButton"
        Me.TrackAButton.Size = New System.Drawing.Size(32, 23)
        Me.TrackAButton.TabIndex = 0
        Me.TrackAButton.Text = "A"
        Me.TrackAButton.UseVisualStyleBackColor = False
        '
        'MenuStrip1
        '
        Me.MenuStrip1.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.ProgramToolStripMenuItem, Me.MapFilesToolStripMenuItem, Me.CommunicationsToolStripMenuItem, Me.HelpToolStripMenuItem})
        Me.MenuStrip1.Location = New System.Drawing.Point(0, 0)
        Me.MenuStrip1.Name = "MenuStrip1"
        Me.MenuStrip1.Size = New System.Drawing.Size(1262, 24)
        Me.MenuStrip1.TabIndex = 2
        Me.MenuStrip1.Text = "MenuStrip1"
        '
        'ProgramToolStripMenuItem
        '
        Me.ProgramToolStripMenuItem.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.QuitToolStripMenuItem})
        Me.ProgramToolStripMenuItem.Name = "ProgramToolStripMenuItem"
        Me.ProgramToolStripMenuItem.Size = New System.Drawing.Size(65, 20)
        Me.ProgramToolStripMenuItem.Text = "Program"
        '
        'QuitToolStripMenuItem
        '
        Me.QuitToolStripMenuItem.Name = "QuitToolStripMenuItem"
        Me.QuitToolStripMenuItem.Size = New System.Drawing.Size(97, 22)
        Me.QuitToolStripMenuItem.Text = "Quit"
        '
        'MapFilesToolStripMenuItem
        '
        Me.MapFilesToolStripMenuItem.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.NewYRDFileToolStripMenuItem, Me.EditYRDToolStripMenuItem})
        Me.MapFilesToolStripMenuItem.Name = "MapFilesToolStripMenuItem"
        Me.MapFilesToolStripMenuItem.Size = New System.Drawing.Size(69, 20)
        Me.MapFilesToolStripMenuItem.Text = "Map Files"
        '
        'NewYRDFileToolStripMenuItem
        '
        Me.NewYRDFileToolStripMenuItem.Name = "NewYRDFileToolStripMenuItem"
        Me.NewYRDFileToolStripMenuItem.Size = New System.Drawing.Size(125, 22)
        Me.NewYRDFileToolStripMenuItem.Text = "New map"
        '
        'EditYRDToolStripMenuItem
        '
        Me.EditYRDToolStripMenuItem.Name = "EditYRDToolStripMenuItem"
        Me.EditYRDToolStripMenuItem.Size = New System.Drawing.Size(125, 22)
        Me.EditYRDToolStripMenuItem.Text = "Edit map"
        '
        'CommunicationsToolStripMenuItem
        '
        Me.CommunicationsToolStripMenuItem.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.ChatToolStripMenuItem})
        Me.CommunicationsToolStripMenuItem.Name = "CommunicationsToolStripMenuItem"
        Me.CommunicationsToolStripMenuItem.Size = New System.Drawing.Size(111, 20)
        Me.CommunicationsToolStripMenuItem.Text = "Communications"
        '
        'ChatToolStripMenuItem
        '
        Me.ChatToolStripMenuItem.Name = "ChatToolStripMenuItem"
        Me.ChatToolStripMenuItem.Size = New System.Drawing.Size(99, 22)
        Me.ChatToolStripMenuItem.Text = "Chat"
        '
        'HelpToolStripMenuItem
        '
        Me.HelpToolStripMenuItem.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.HotkeysToolStripMenuItem, Me.MapSpecToolStripMenuItem, Me.ToolStripSeparator1, Me.AboutToolStripMenuItem})
        Me.HelpToolStripMenuItem.Name = "HelpToolStripMenuItem"
        Me.HelpToolStripMenuItem.Size = New System.Drawing.Size(44, 20)
        Me.HelpToolStripMenuItem.Text = "Help"
        '
        'HotkeysToolStripMenuItem
        '
        Me.HotkeysToolStripMenuItem.Name = "HotkeysToolStripMenuItem"
        Me.HotkeysToolStripMenuItem.Size = New System.Drawing.Size(169, 22)
        Me.HotkeysToolStripMenuItem.Text = "Hotkeys"
        '
        'MapSpecToolStripMenuItem
        '
        Me.MapSpecToolStripMenuItem.Name = "MapSpecToolStripMenuItem"
        Me.MapSpecToolStripMenuItem.Size = New System.Drawing.Size(169, 22)
        Me.MapSpecToolStripMenuItem.Text = "Map Specification"
        '
        'ToolStripSeparator1
        '
        Me.ToolStripSeparator1.Name = "ToolStripSeparator1"
        Me.ToolStripSeparator1.Size = New System.Drawing.Size(166, 6)
        '
        'AboutToolStripMenuItem
        '
        Me.AboutToolStripMenuItem.Name = "AboutToolStripMenuItem"
        Me.AboutToolStripMenuItem.Size = New System.Drawing.Size(169, 22)
        Me.AboutToolStripMenuItem.Text = "About"
        '
        'Form1
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(1262, 459)
        Me.Controls.Add(Me.GroupBox1)
        Me.Controls.Add(Me.MenuStrip1)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.IsMdiContainer = True
        Me.Name = "Form1"
        Me.Text = "SelsaNix"
        Me.WindowState = System.Windows.Forms.FormWindowState.Maximized
        Me.GroupBox1.ResumeLayout(False)
        Me.GroupBox1.PerformLayout()
        Me.GroupBox12.ResumeLayout(False)
        Me.GroupBox12.PerformLayout()
        Me.GroupBox11.ResumeLayout(False)
        Me.GroupBox11.PerformLayout()
        Me.GroupBox10.ResumeLayout(False)
        Me.GroupBox9.ResumeLayout(False)
        Me.GroupBox8.ResumeLayout(False)
        Me.GroupBox7.ResumeLayout(False)
        Me.GroupBox7.PerformLayout()
        Me.GroupBox6.ResumeLayout(False)
        Me.GroupBox6.PerformLayout()
        Me.GroupBox5.ResumeLayout(False)
        Me.GroupBox5.PerformLayout()
        Me.GroupBox4.ResumeLayout(False)
        Me.GroupBox4.PerformLayout()
        Me.GroupBox3.ResumeLayout(False)
        Me.GroupBox3.PerformLayout()
        CType(Me.PictureBox1, System.ComponentModel.ISupportInitialize).EndInit()
        Me.GroupBox2.ResumeLayout(False)
        CType(Me.PictureBox4, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.PictureBox3, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.PictureBox2, System.ComponentModel.ISupportInitialize).EndInit()
        Me.MenuStrip1.ResumeLayout(False)
        Me.MenuStrip1.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents GroupBox1 As System.Windows.Forms.GroupBox
    Friend WithEvents OpenFileDialog1 As System.Windows.Forms.OpenFileDialog
    Friend WithEvents MenuStrip1 As System.Windows.Forms.MenuStrip
    Friend WithEvents ProgramToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents QuitToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents MapFilesToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents NewYRDFileToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents EditYRDToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents CommunicationsToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ChatToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents HelpToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents AboutToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents GroupBox2 As System.Windows.Forms.GroupBox
    Friend WithEvents TrackBButton As System.Windows.Forms.Button
    Friend WithEvents TrackAButton As System.Windows.Forms.Button
    Friend WithEvents PictureBox1 As System.Windows.Forms.PictureBox
    Friend WithEvents TrackDeleteButton As System.Windows.Forms.Button
    Friend WithEvents TrackDButton As System.Windows.Forms.Button
    Friend WithEvents TrackCButton As System.Windows.Forms.Button
    Friend WithEvents PictureBox4 As System.Windows.Forms.PictureBox
    Friend WithEvents PictureBox3 As System.Windows.Forms.PictureBox
    Friend WithEvents PictureBox2 As System.Windows.Forms.PictureBox
    Friend WithEvents GroupBox3 As System.Windows.Forms.GroupBox
    Friend WithEvents VFYMButton As System.Windows.Forms.Button
    Friend WithEvents HideAllCheckBox As System.Windows.Forms.CheckBox
    Friend WithEvents GroupBox4 As System.Windows.Forms.GroupBox
    Friend WithEvents SetTrackLabelButton As System.Windows.Forms.Button
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents GroupBox5 As System.Windows.Forms.GroupBox
    Friend WithEvents CarTypesButton As System.Windows.Forms.Button
    Friend WithEvents GroupBox6 As System.Windows.Forms.GroupBox
    Friend WithEvents SwapCDLegsButton As System.Windows.Forms.Button
    Friend WithEvents XOPButton As System.Windows.Forms.Button
    Friend WithEvents SwapABLegsButton As System.Windows.Forms.Button
    Friend WithEvents GroupBox7 As System.Windows.Forms.GroupBox
    Friend WithEvents CopyTrackForwardButton As System.Windows.Forms.Button
    Friend WithEvents CopyTrackBackwardButton As System.Windows.Forms.Button
    Friend WithEvents GroupBox8 As System.Windows.Forms.GroupBox
    Friend WithEvents GroupBox9 As System.Windows.Forms.GroupBox
    Friend WithEvents SaveButton As System.Windows.Forms.Button
    Friend WithEvents MaximizeButton As System.Windows.Forms.Button
    Friend WithEvents MinimizeButton As System.Windows.Forms.Button
    Friend WithEvents SOPButton As System.Windows.Forms.Button
    Friend WithEvents SCKButton As System.Windows.Forms.Button
    Friend WithEvents CTButton As System.Windows.Forms.Button
    Friend WithEvents DTButton As System.Windows.Forms.Button
    Friend WithEvents GroupBox10 As System.Windows.Forms.GroupBox
    Friend WithEvents MoveLeftButton As System.Windows.Forms.Button
    Friend WithEvents MoveDownButton As System.Windows.Forms.Button
    Friend WithEvents MoveRightButton As System.Windows.Forms.Button
    Friend WithEvents MoveUpButton As System.Windows.Forms.Button
    Friend WithEvents RLinButton As System.Windows.Forms.Button
    Friend WithEvents GroupBox11 As System.Windows.Forms.GroupBox
    Friend WithEvents CopyForwardButton As System.Windows.Forms.Button
    Friend WithEvents CopyBackwardButton As System.Windows.Forms.Button
    Friend WithEvents ClearTrackSettingsButton As System.Windows.Forms.Button
    Friend WithEvents ShrinkButton As System.Windows.Forms.Button
    Friend WithEvents GrowButton As System.Windows.Forms.Button
    Friend WithEvents CCKButton As System.Windows.Forms.Button
    Friend WithEvents FindButton As System.Windows.Forms.Button
    Friend WithEvents MapSpecToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ToolStripSeparator1 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents GroupBox12 As System.Windows.Forms.GroupBox
    Public WithEvents TTLeadCheckBox As System.Windows.Forms.CheckBox
    Public WithEvents MIMCheckBox As CheckBox
    Public WithEvents MainlineCheckBox As System.Windows.Forms.CheckBox
    Public WithEvents RepairCheckBox As System.Windows.Forms.CheckBox
    Public WithEvents ExitCheckBox As System.Windows.Forms.CheckBox
    Public WithEvents TurntableCheckBox As System.Windows.Forms.CheckBox
    Public WithEvents RetardCheckBox As System.Windows.Forms.CheckBox
    Public WithEvents HumpCheckBox As System.Windows.Forms.CheckBox
    Public WithEvents XingCheckBox As System.Windows.Forms.CheckBox
    Public WithEvents HideCheckBox As System.Windows.Forms.CheckBox
    Public WithEvents WashCheckBox As System.Windows.Forms.CheckBox
    Public WithEvents FuelCheckBox As System.Windows.Forms.CheckBox
    Public WithEvents UnloadSidingCheckBox As System.Windows.Forms.CheckBox
    Public WithEvents LoadSidingCheckBox As System.Windows.Forms.CheckBox
    Public WithEvents SwapButton As System.Windows.Forms.Button
    Public WithEvents CopyTrackRightButton As System.Windows.Forms.Button
    Public WithEvents CopyTrackUpRightButton As System.Windows.Forms.Button
    Public WithEvents CopyTrackUpButton As System.Windows.Forms.Button
    Public WithEvents CopyTrackDownRightButton As System.Windows.Forms.Button
    Public WithEvents CopyTrackUpLeftButton As System.Windows.Forms.Button
    Public WithEvents CopyTrackLeftButton As System.Windows.Forms.Button
    Public WithEvents CopyTrackDownLeftButton As System.Windows.Forms.Button
    Public WithEvents CopyTrackDownButton As System.Windows.Forms.Button
    Public WithEvents TrackLabelTypeComboBox As System.Windows.Forms.ComboBox
    Public WithEvents SidingNumberComboBox As System.Windows.Forms.ComboBox
    Public WithEvents ExitNumberComboBox As System.Windows.Forms.ComboBox
    Public WithEvents RLinComboBox As System.Windows.Forms.ComboBox
    Public WithEvents SwitchLengthComboBox As System.Windows.Forms.ComboBox
    Public WithEvents GrowShrinkComboBox As System.Windows.Forms.ComboBox
    Public WithEvents label2 As System.Windows.Forms.Label
    Public WithEvents OutputTextBox1 As System.Windows.Forms.TextBox
    Public WithEvents OutputTextBox2 As System.Windows.Forms.TextBox
    Public WithEvents OutputTextBox3 As System.Windows.Forms.TextBox
    Public WithEvents OutputTextBox4 As System.Windows.Forms.TextBox
    Public WithEvents OutputTextBox5 As System.Windows.Forms.TextBox
    Public WithEvents ChatTextBox As System.Windows.Forms.TextBox
    Public WithEvents TrackLabelTextBox As System.Windows.Forms.TextBox
    Public WithEvents MIMComboBox As ComboBox
    Friend WithEvents Label4 As System.Windows.Forms.Label
    Friend WithEvents OutputLabel1 As System.Windows.Forms.Label
    Friend WithEvents OutputLabel2 As System.Windows.Forms.Label
    Friend WithEvents OutputLabel3 As System.Windows.Forms.Label
    Friend WithEvents OutputLabel4 As System.Windows.Forms.Label
    Friend WithEvents OutputLabel5 As System.Windows.Forms.Label
    Friend WithEvents HotkeysToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem

End Class
End Namespace
