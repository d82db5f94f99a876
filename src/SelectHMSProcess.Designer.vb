<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class SelectHMSProcess
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing Then
            If Not (components Is Nothing) Then
                components.Dispose()
            End If
        End If
        MyBase.Dispose(disposing)
    End Sub
    Friend WithEvents cmdOK As System.Windows.Forms.Button
    Friend WithEvents cmdHelp As System.Windows.Forms.Button
    Friend WithEvents cmdCancel As System.Windows.Forms.Button
    Friend WithEvents cboLoss As System.Windows.Forms.ComboBox
    Friend WithEvents cboTrans As System.Windows.Forms.ComboBox
    Friend WithEvents cboBaseflow As System.Windows.Forms.ComboBox
    Friend WithEvents lblLoss As System.Windows.Forms.Label
    Friend WithEvents lblTrans As System.Windows.Forms.Label
    Friend WithEvents lblBaseflow As System.Windows.Forms.Label
    Friend WithEvents GroupBox1 As System.Windows.Forms.GroupBox
    Friend WithEvents cboRoute As System.Windows.Forms.ComboBox
    Friend WithEvents lblRoute As System.Windows.Forms.Label
    Friend WithEvents River As System.Windows.Forms.GroupBox

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(SelectHMSProcess))
        Me.cmdOK = New System.Windows.Forms.Button
        Me.cmdHelp = New System.Windows.Forms.Button
        Me.cmdCancel = New System.Windows.Forms.Button
        Me.lblLoss = New System.Windows.Forms.Label
        Me.lblTrans = New System.Windows.Forms.Label
        Me.cboLoss = New System.Windows.Forms.ComboBox
        Me.cboTrans = New System.Windows.Forms.ComboBox
        Me.cboBaseflow = New System.Windows.Forms.ComboBox
        Me.lblBaseflow = New System.Windows.Forms.Label
        Me.GroupBox1 = New System.Windows.Forms.GroupBox
        Me.cboRoute = New System.Windows.Forms.ComboBox
        Me.lblRoute = New System.Windows.Forms.Label
        Me.River = New System.Windows.Forms.GroupBox
        Me.SuspendLayout()
        '
        'cmdOK
        '
        Me.cmdOK.Anchor = System.Windows.Forms.AnchorStyles.None
        Me.cmdOK.Location = New System.Drawing.Point(66, 208)
        Me.cmdOK.Name = "cmdOK"
        Me.cmdOK.Size = New System.Drawing.Size(75, 23)
        Me.cmdOK.TabIndex = 7
        Me.cmdOK.Text = "OK"
        Me.cmdOK.TextAlign = System.Drawing.ContentAlignment.BottomCenter
        '
        'cmdHelp
        '
        Me.cmdHelp.Anchor = System.Windows.Forms.AnchorStyles.None
        Me.cmdHelp.Location = New System.Drawing.Point(162, 208)
        Me.cmdHelp.Name = "cmdHelp"
        Me.cmdHelp.Size = New System.Drawing.Size(75, 23)
        Me.cmdHelp.TabIndex = 8
        Me.cmdHelp.Text = "Help"
        '
        'cmdCancel
        '
        Me.cmdCancel.Anchor = System.Windows.Forms.AnchorStyles.None
        Me.cmdCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.cmdCancel.Location = New System.Drawing.Point(258, 208)
        Me.cmdCancel.Name = "cmdCancel"
        Me.cmdCancel.Size = New System.Drawing.Size(75, 23)
        Me.cmdCancel.TabIndex = 11
        Me.cmdCancel.Text = "Cancel"
        '
        'lblLoss
        '
        Me.lblLoss.Location = New System.Drawing.Point(16, 34)
        Me.lblLoss.Name = "lblLoss"
        Me.lblLoss.Size = New System.Drawing.Size(104, 16)
        Me.lblLoss.TabIndex = 3
        Me.lblLoss.Text = "Loss Method"
        '
        'lblTrans
        '
        Me.lblTrans.Location = New System.Drawing.Point(16, 66)
        Me.lblTrans.Name = "lblTrans"
        Me.lblTrans.Size = New System.Drawing.Size(104, 16)
        Me.lblTrans.TabIndex = 4
        Me.lblTrans.Text = "Transform Method"
        '
        'cboLoss
        '
        Me.cboLoss.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cboLoss.DropDownWidth = 192
        Me.cboLoss.Location = New System.Drawing.Point(136, 32)
        Me.cboLoss.Name = "cboLoss"
        Me.cboLoss.Size = New System.Drawing.Size(248, 21)
        Me.cboLoss.Sorted = True
        Me.cboLoss.TabIndex = 1
        '
        'cboTrans
        '
        Me.cboTrans.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cboTrans.DropDownWidth = 192
        Me.cboTrans.Location = New System.Drawing.Point(136, 64)
        Me.cboTrans.Name = "cboTrans"
        Me.cboTrans.Size = New System.Drawing.Size(248, 21)
        Me.cboTrans.Sorted = True
        Me.cboTrans.TabIndex = 2
        '
        'cboBaseflow
        '
        Me.cboBaseflow.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cboBaseflow.DropDownWidth = 192
        Me.cboBaseflow.Location = New System.Drawing.Point(136, 96)
        Me.cboBaseflow.Name = "cboBaseflow"
        Me.cboBaseflow.Size = New System.Drawing.Size(248, 21)
        Me.cboBaseflow.Sorted = True
        Me.cboBaseflow.TabIndex = 5
        '
        'lblBaseflow
        '
        Me.lblBaseflow.Location = New System.Drawing.Point(16, 98)
        Me.lblBaseflow.Name = "lblBaseflow"
        Me.lblBaseflow.Size = New System.Drawing.Size(104, 16)
        Me.lblBaseflow.TabIndex = 9
        Me.lblBaseflow.Text = "Baseflow Method"
        '
        'GroupBox1
        '
        Me.GroupBox1.Location = New System.Drawing.Point(8, 8)
        Me.GroupBox1.Name = "GroupBox1"
        Me.GroupBox1.Size = New System.Drawing.Size(384, 120)
        Me.GroupBox1.TabIndex = 10
        Me.GroupBox1.TabStop = False
        Me.GroupBox1.Text = "Subbasin"
        '
        'cboRoute
        '
        Me.cboRoute.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cboRoute.DropDownWidth = 192
        Me.cboRoute.Location = New System.Drawing.Point(136, 158)
        Me.cboRoute.Name = "cboRoute"
        Me.cboRoute.Size = New System.Drawing.Size(248, 21)
        Me.cboRoute.Sorted = True
        Me.cboRoute.TabIndex = 6
        '
        'lblRoute
        '
        Me.lblRoute.Location = New System.Drawing.Point(24, 160)
        Me.lblRoute.Name = "lblRoute"
        Me.lblRoute.Size = New System.Drawing.Size(100, 16)
        Me.lblRoute.TabIndex = 12
        Me.lblRoute.Text = "Route Method"
        '
        'River
        '
        Me.River.Location = New System.Drawing.Point(8, 136)
        Me.River.Name = "River"
        Me.River.Size = New System.Drawing.Size(384, 56)
        Me.River.TabIndex = 13
        Me.River.TabStop = False
        Me.River.Text = "River"
        '
        'SelectHMSProcess
        '
        Me.AutoScaleBaseSize = New System.Drawing.Size(5, 13)
        Me.CancelButton = Me.cmdCancel
        Me.ClientSize = New System.Drawing.Size(398, 244)
        Me.Controls.Add(Me.cboRoute)
        Me.Controls.Add(Me.lblRoute)
        Me.Controls.Add(Me.cboBaseflow)
        Me.Controls.Add(Me.lblBaseflow)
        Me.Controls.Add(Me.cboTrans)
        Me.Controls.Add(Me.cboLoss)
        Me.Controls.Add(Me.lblTrans)
        Me.Controls.Add(Me.lblLoss)
        Me.Controls.Add(Me.cmdCancel)
        Me.Controls.Add(Me.cmdHelp)
        Me.Controls.Add(Me.cmdOK)
        Me.Controls.Add(Me.GroupBox1)
        Me.Controls.Add(Me.River)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.Fixed3D
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "SelectHMSProcess"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "Select HMS Processes"
        Me.ResumeLayout(False)

    End Sub

End Class
