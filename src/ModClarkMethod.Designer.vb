<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> Partial Class ModClarkMethod
    Inherits System.Windows.Forms.Form

#Region "Windows Form Designer generated code "
    'Form overrides dispose to clean up the component list.
    Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing Then
            If Not components Is Nothing Then
                components.Dispose()
            End If
        End If
        MyBase.Dispose(disposing)
    End Sub
    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer
    Friend WithEvents btnHelp As System.Windows.Forms.Button
    Friend WithEvents btnCancel As System.Windows.Forms.Button
    Friend WithEvents GroupBox2 As System.Windows.Forms.GroupBox
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents btnOK As System.Windows.Forms.Button
    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    Friend WithEvents optHRAP As System.Windows.Forms.RadioButton
    Friend WithEvents optSHG As System.Windows.Forms.RadioButton
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents txtProjection As System.Windows.Forms.TextBox
    Friend WithEvents cmdChange As System.Windows.Forms.Button
    Friend WithEvents GroupBox1 As System.Windows.Forms.GroupBox
    Friend WithEvents cboCellSize As System.Windows.Forms.ComboBox
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(ModClarkMethod))
        Me.btnHelp = New System.Windows.Forms.Button
        Me.btnCancel = New System.Windows.Forms.Button
        Me.GroupBox2 = New System.Windows.Forms.GroupBox
        Me.cboCellSize = New System.Windows.Forms.ComboBox
        Me.Label1 = New System.Windows.Forms.Label
        Me.btnOK = New System.Windows.Forms.Button
        Me.optHRAP = New System.Windows.Forms.RadioButton
        Me.optSHG = New System.Windows.Forms.RadioButton
        Me.Label2 = New System.Windows.Forms.Label
        Me.Label3 = New System.Windows.Forms.Label
        Me.txtProjection = New System.Windows.Forms.TextBox
        Me.cmdChange = New System.Windows.Forms.Button
        Me.GroupBox1 = New System.Windows.Forms.GroupBox
        Me.SuspendLayout()
        '
        'btnHelp
        '
        Me.btnHelp.Location = New System.Drawing.Point(135, 240)
        Me.btnHelp.Name = "btnHelp"
        Me.btnHelp.Size = New System.Drawing.Size(56, 24)
        Me.btnHelp.TabIndex = 23
        Me.btnHelp.Text = "Help"
        '
        'btnCancel
        '
        Me.btnCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.btnCancel.Location = New System.Drawing.Point(213, 240)
        Me.btnCancel.Name = "btnCancel"
        Me.btnCancel.Size = New System.Drawing.Size(56, 24)
        Me.btnCancel.TabIndex = 22
        Me.btnCancel.Text = "Cancel"
        '
        'GroupBox2
        '
        Me.GroupBox2.Location = New System.Drawing.Point(15, 220)
        Me.GroupBox2.Name = "GroupBox2"
        Me.GroupBox2.Size = New System.Drawing.Size(296, 56)
        Me.GroupBox2.TabIndex = 24
        Me.GroupBox2.TabStop = False
        '
        'cboCellSize
        '
        Me.cboCellSize.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cboCellSize.Enabled = False
        Me.cboCellSize.Location = New System.Drawing.Point(24, 128)
        Me.cboCellSize.Name = "cboCellSize"
        Me.cboCellSize.Size = New System.Drawing.Size(272, 21)
        Me.cboCellSize.TabIndex = 21
        '
        'Label1
        '
        Me.Label1.Location = New System.Drawing.Point(20, 8)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(180, 20)
        Me.Label1.TabIndex = 20
        Me.Label1.Text = "Select the grid cell method:"
        '
        'btnOK
        '
        Me.btnOK.Location = New System.Drawing.Point(57, 240)
        Me.btnOK.Name = "btnOK"
        Me.btnOK.Size = New System.Drawing.Size(56, 24)
        Me.btnOK.TabIndex = 17
        Me.btnOK.Text = "OK"
        '
        'optHRAP
        '
        Me.optHRAP.Location = New System.Drawing.Point(24, 32)
        Me.optHRAP.Name = "optHRAP"
        Me.optHRAP.Size = New System.Drawing.Size(228, 20)
        Me.optHRAP.TabIndex = 25
        Me.optHRAP.Text = "HRAP"
        '
        'optSHG
        '
        Me.optSHG.Checked = True
        Me.optSHG.Location = New System.Drawing.Point(24, 56)
        Me.optSHG.Name = "optSHG"
        Me.optSHG.Size = New System.Drawing.Size(208, 24)
        Me.optSHG.TabIndex = 26
        Me.optSHG.TabStop = True
        Me.optSHG.Text = "SHG"
        '
        'Label2
        '
        Me.Label2.Location = New System.Drawing.Point(24, 108)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(152, 16)
        Me.Label2.TabIndex = 27
        Me.Label2.Text = "Select SHG grid cell:"
        '
        'Label3
        '
        Me.Label3.Location = New System.Drawing.Point(24, 156)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(112, 20)
        Me.Label3.TabIndex = 28
        Me.Label3.Text = "Select the projection:"
        '
        'txtProjection
        '
        Me.txtProjection.Enabled = False
        Me.txtProjection.Location = New System.Drawing.Point(24, 176)
        Me.txtProjection.Name = "txtProjection"
        Me.txtProjection.Size = New System.Drawing.Size(212, 20)
        Me.txtProjection.TabIndex = 29
        Me.txtProjection.Text = "Default (Albers Equal Area Conic USGS)"
        '
        'cmdChange
        '
        Me.cmdChange.Enabled = False
        Me.cmdChange.Location = New System.Drawing.Point(244, 176)
        Me.cmdChange.Name = "cmdChange"
        Me.cmdChange.Size = New System.Drawing.Size(64, 20)
        Me.cmdChange.TabIndex = 30
        Me.cmdChange.Text = "Change..."
        '
        'GroupBox1
        '
        Me.GroupBox1.Location = New System.Drawing.Point(12, 92)
        Me.GroupBox1.Name = "GroupBox1"
        Me.GroupBox1.Size = New System.Drawing.Size(308, 120)
        Me.GroupBox1.TabIndex = 31
        Me.GroupBox1.TabStop = False
        Me.GroupBox1.Text = "SHG Parameters"
        '
        'ModClarkMethod
        '
        Me.AutoScaleBaseSize = New System.Drawing.Size(5, 13)
        Me.CancelButton = Me.btnCancel
        Me.ClientSize = New System.Drawing.Size(333, 286)
        Me.Controls.Add(Me.cmdChange)
        Me.Controls.Add(Me.txtProjection)
        Me.Controls.Add(Me.Label3)
        Me.Controls.Add(Me.Label2)
        Me.Controls.Add(Me.optSHG)
        Me.Controls.Add(Me.optHRAP)
        Me.Controls.Add(Me.btnCancel)
        Me.Controls.Add(Me.cboCellSize)
        Me.Controls.Add(Me.Label1)
        Me.Controls.Add(Me.btnHelp)
        Me.Controls.Add(Me.btnOK)
        Me.Controls.Add(Me.GroupBox2)
        Me.Controls.Add(Me.GroupBox1)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.Fixed3D
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "ModClarkMethod"
        Me.Text = "Grid Cell Processing"
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
#End Region

End Class
