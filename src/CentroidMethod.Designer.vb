<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class CentroidMethod
  Inherits System.Windows.Forms.Form

  'Component overrides dispose to clean up the component list.
  Protected Overrides Sub Dispose(ByVal disposing As Boolean)
    If disposing Then
      If Not (components Is Nothing) Then
        components.Dispose()
      End If
    End If
    MyBase.Dispose(disposing)
  End Sub
  'Required by the Windows Form Designer
  Private components As System.ComponentModel.IContainer
  'NOTE: The following procedure is required by the Windows Form Designer
  'It can be modified using the Windows Form Designer.
  'Do not modify it using the code editor.
  Friend WithEvents btnHelp As System.Windows.Forms.Button
  Friend WithEvents btnCancel As System.Windows.Forms.Button
  Friend WithEvents btnOK As System.Windows.Forms.Button
  Friend WithEvents GroupBox2 As System.Windows.Forms.GroupBox
  Friend WithEvents Label1 As System.Windows.Forms.Label
  Friend WithEvents optCG As System.Windows.Forms.RadioButton
  Friend WithEvents optFP As System.Windows.Forms.RadioButton
  Friend WithEvents optArea As System.Windows.Forms.RadioButton
  <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
    Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(CentroidMethod))
    Me.btnHelp = New System.Windows.Forms.Button
    Me.btnCancel = New System.Windows.Forms.Button
    Me.btnOK = New System.Windows.Forms.Button
    Me.GroupBox2 = New System.Windows.Forms.GroupBox
    Me.Label1 = New System.Windows.Forms.Label
    Me.optCG = New System.Windows.Forms.RadioButton
    Me.optFP = New System.Windows.Forms.RadioButton
    Me.optArea = New System.Windows.Forms.RadioButton
    Me.SuspendLayout()
    '
    'btnHelp
    '
    Me.btnHelp.Location = New System.Drawing.Point(117, 153)
    Me.btnHelp.Name = "btnHelp"
    Me.btnHelp.Size = New System.Drawing.Size(56, 24)
    Me.btnHelp.TabIndex = 22
    Me.btnHelp.Text = "Help"
    '
    'btnCancel
    '
    Me.btnCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel
    Me.btnCancel.Location = New System.Drawing.Point(197, 153)
    Me.btnCancel.Name = "btnCancel"
    Me.btnCancel.Size = New System.Drawing.Size(55, 24)
    Me.btnCancel.TabIndex = 21
    Me.btnCancel.Text = "Cancel"
    '
    'btnOK
    '
    Me.btnOK.Location = New System.Drawing.Point(37, 153)
    Me.btnOK.Name = "btnOK"
    Me.btnOK.Size = New System.Drawing.Size(56, 24)
    Me.btnOK.TabIndex = 20
    Me.btnOK.Text = "OK"
    '
    'GroupBox2
    '
    Me.GroupBox2.Location = New System.Drawing.Point(23, 139)
    Me.GroupBox2.Name = "GroupBox2"
    Me.GroupBox2.Size = New System.Drawing.Size(240, 47)
    Me.GroupBox2.TabIndex = 23
    Me.GroupBox2.TabStop = False
    '
    'Label1
    '
    Me.Label1.Location = New System.Drawing.Point(16, 16)
    Me.Label1.Name = "Label1"
    Me.Label1.Size = New System.Drawing.Size(200, 24)
    Me.Label1.TabIndex = 24
    Me.Label1.Text = "Select Centroid Method:"
    '
    'optCG
    '
    Me.optCG.Checked = True
    Me.optCG.Location = New System.Drawing.Point(36, 36)
    Me.optCG.Name = "optCG"
    Me.optCG.Size = New System.Drawing.Size(248, 36)
    Me.optCG.TabIndex = 25
    Me.optCG.TabStop = True
    Me.optCG.Text = "Center of Gravity Method "
    '
    'optFP
    '
    Me.optFP.Location = New System.Drawing.Point(36, 76)
    Me.optFP.Name = "optFP"
    Me.optFP.Size = New System.Drawing.Size(180, 24)
    Me.optFP.TabIndex = 26
    Me.optFP.Text = "Longest Flow Path Method"
    '
    'optArea
    '
    Me.optArea.Location = New System.Drawing.Point(37, 107)
    Me.optArea.Name = "optArea"
    Me.optArea.Size = New System.Drawing.Size(180, 24)
    Me.optArea.TabIndex = 27
    Me.optArea.Text = "50% Area Method"
    '
    'CentroidMethod
    '
    Me.AutoScaleBaseSize = New System.Drawing.Size(5, 13)
    Me.CancelButton = Me.btnCancel
    Me.ClientSize = New System.Drawing.Size(278, 193)
    Me.Controls.Add(Me.optArea)
    Me.Controls.Add(Me.optFP)
    Me.Controls.Add(Me.optCG)
    Me.Controls.Add(Me.Label1)
    Me.Controls.Add(Me.btnHelp)
    Me.Controls.Add(Me.btnCancel)
    Me.Controls.Add(Me.btnOK)
    Me.Controls.Add(Me.GroupBox2)
    Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.Fixed3D
    Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
    Me.MaximizeBox = False
    Me.MinimizeBox = False
    Me.Name = "CentroidMethod"
    Me.Text = "Centroid Computation Method"
    Me.ResumeLayout(False)

  End Sub
End Class
