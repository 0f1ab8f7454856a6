Imports ElroBex
Namespace Global.SelsaNix
    <Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
    Partial Class MapMake
        Inherits ElroBex.GameViewForm

        'Form overrides dispose to clean up the component list.
        <System.Diagnostics.DebuggerNonUserCode()>
        Protected Overrides Sub Dispose(ByVal disposing As Boolean)
            If disposing AndAlso components IsNot Nothing Then components.Dispose()
            MyBase.Dispose(disposing)
        End Sub

        'Required by the Windows Form Designer
        Private components As System.ComponentModel.IContainer

        <System.Diagnostics.DebuggerStepThrough()>
        Private Sub InitializeComponent()
            Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(MapMake))
            Me.SuspendLayout()
            '
            'MapMake
            '
            Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
            Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
            Me.ClientSize = New System.Drawing.Size(292, 271)
            Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
            Me.MinimumSize = New System.Drawing.Size(150, 50)
            Me.Name = "MapMake"
            Me.Text = "SelsaNix"
            Me.ResumeLayout(False)

        End Sub
    End Class
End Namespace
