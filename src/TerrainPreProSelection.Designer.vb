<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class TerrainPreProSelection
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(TerrainPreProSelection))
        Me.lblMethods = New System.Windows.Forms.Label
        Me.cboMethods = New System.Windows.Forms.ComboBox
        Me.lblCells = New System.Windows.Forms.Label
        Me.txtCells = New System.Windows.Forms.TextBox
        Me.btnOK = New System.Windows.Forms.Button
        Me.btnCancel = New System.Windows.Forms.Button
        Me.btnHelp = New System.Windows.Forms.Button
        Me.SuspendLayout()
        '
        'lblMethods
        '
        Me.lblMethods.Location = New System.Drawing.Point(12, 12)
        Me.lblMethods.Name = "lblMethods"
        Me.lblMethods.Size = New System.Drawing.Size(260, 20)
        Me.lblMethods.TabIndex = 0
        Me.lblMethods.Text = "Select terrain preprocessing method:"
        '
        'cboMethods
        '
        Me.cboMethods.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cboMethods.Location = New System.Drawing.Point(12, 36)
        Me.cboMethods.Name = "cboMethods"
        Me.cboMethods.Size = New System.Drawing.Size(260, 21)
        Me.cboMethods.TabIndex = 1
        '
        'lblCells
        '
        Me.lblCells.Location = New System.Drawing.Point(12, 72)
        Me.lblCells.Name = "lblCells"
        Me.lblCells.Size = New System.Drawing.Size(160, 20)
        Me.lblCells.TabIndex = 2
        Me.lblCells.Text = "Stream threshold (cells):"
        '
        'txtCells
        '
        Me.txtCells.Location = New System.Drawing.Point(172, 70)
        Me.txtCells.Name = "txtCells"
        Me.txtCells.Size = New System.Drawing.Size(100, 20)
        Me.txtCells.TabIndex = 3
        '
        'btnOK
        '
        Me.btnOK.Location = New System.Drawing.Point(28, 108)
        Me.btnOK.Name = "btnOK"
        Me.btnOK.Size = New System.Drawing.Size(64, 24)
        Me.btnOK.TabIndex = 4
        Me.btnOK.Text = "OK"
        '
        'btnCancel
        '
        Me.btnCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.btnCancel.Location = New System.Drawing.Point(110, 108)
        Me.btnCancel.Name = "btnCancel"
        Me.btnCancel.Size = New System.Drawing.Size(64, 24)
        Me.btnCancel.TabIndex = 5
        Me.btnCancel.Text = "Cancel"
        '
        'btnHelp
        '
        Me.btnHelp.Location = New System.Drawing.Point(192, 108)
        Me.btnHelp.Name = "btnHelp"
        Me.btnHelp.Size = New System.Drawing.Size(64, 24)
        Me.btnHelp.TabIndex = 6
        Me.btnHelp.Text = "Help"
        '
        'TerrainPreProSelection
        '
        Me.AutoScaleBaseSize = New System.Drawing.Size(5, 13)
        Me.CancelButton = Me.btnCancel
        Me.ClientSize = New System.Drawing.Size(286, 146)
        Me.Controls.Add(Me.lblMethods)
        Me.Controls.Add(Me.cboMethods)
        Me.Controls.Add(Me.lblCells)
        Me.Controls.Add(Me.txtCells)
        Me.Controls.Add(Me.btnOK)
        Me.Controls.Add(Me.btnCancel)
        Me.Controls.Add(Me.btnHelp)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "TerrainPreProSelection"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "Terrain Preprocessing"
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents lblMethods As System.Windows.Forms.Label
    Friend WithEvents cboMethods As System.Windows.Forms.ComboBox
    Friend WithEvents lblCells As System.Windows.Forms.Label
    Friend WithEvents txtCells As System.Windows.Forms.TextBox
    Friend WithEvents btnOK As System.Windows.Forms.Button
    Friend WithEvents btnCancel As System.Windows.Forms.Button
    Friend WithEvents btnHelp As System.Windows.Forms.Button
End Class
