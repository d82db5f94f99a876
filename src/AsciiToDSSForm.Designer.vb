<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class AsciiToDSSForm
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(AsciiToDSSForm))
        Me.lblASCII = New System.Windows.Forms.Label
        Me.txtASCII = New System.Windows.Forms.TextBox
        Me.btnASCII = New System.Windows.Forms.Button
        Me.lblDSS = New System.Windows.Forms.Label
        Me.txtDSS = New System.Windows.Forms.TextBox
        Me.btnDSS = New System.Windows.Forms.Button
        Me.lblA = New System.Windows.Forms.Label
        Me.txtA = New System.Windows.Forms.TextBox
        Me.lblB = New System.Windows.Forms.Label
        Me.txtB = New System.Windows.Forms.TextBox
        Me.lblC = New System.Windows.Forms.Label
        Me.cboC = New System.Windows.Forms.ComboBox
        Me.lblD = New System.Windows.Forms.Label
        Me.txtD = New System.Windows.Forms.TextBox
        Me.lblE = New System.Windows.Forms.Label
        Me.txtE = New System.Windows.Forms.TextBox
        Me.lblF = New System.Windows.Forms.Label
        Me.txtF = New System.Windows.Forms.TextBox
        Me.lblDType = New System.Windows.Forms.Label
        Me.cboDType = New System.Windows.Forms.ComboBox
        Me.lblDUnits = New System.Windows.Forms.Label
        Me.cboDUnits = New System.Windows.Forms.ComboBox
        Me.lblGridType = New System.Windows.Forms.Label
        Me.cboGridType = New System.Windows.Forms.ComboBox
        Me.btnOK = New System.Windows.Forms.Button
        Me.btnCancel = New System.Windows.Forms.Button
        Me.btnHelp = New System.Windows.Forms.Button
        Me.SuspendLayout()
        '
        'lblASCII
        '
        Me.lblASCII.Location = New System.Drawing.Point(12, 14)
        Me.lblASCII.Name = "lblASCII"
        Me.lblASCII.Size = New System.Drawing.Size(110, 20)
        Me.lblASCII.TabIndex = 0
        Me.lblASCII.Text = "Input ASCII grid:"
        '
        'txtASCII
        '
        Me.txtASCII.Location = New System.Drawing.Point(124, 12)
        Me.txtASCII.Name = "txtASCII"
        Me.txtASCII.Size = New System.Drawing.Size(260, 20)
        Me.txtASCII.TabIndex = 1
        '
        'btnASCII
        '
        Me.btnASCII.Location = New System.Drawing.Point(390, 10)
        Me.btnASCII.Name = "btnASCII"
        Me.btnASCII.Size = New System.Drawing.Size(30, 23)
        Me.btnASCII.TabIndex = 2
        Me.btnASCII.Text = "..."
        '
        'lblDSS
        '
        Me.lblDSS.Location = New System.Drawing.Point(12, 44)
        Me.lblDSS.Name = "lblDSS"
        Me.lblDSS.Size = New System.Drawing.Size(110, 20)
        Me.lblDSS.TabIndex = 3
        Me.lblDSS.Text = "Output DSS file:"
        '
        'txtDSS
        '
        Me.txtDSS.Location = New System.Drawing.Point(124, 42)
        Me.txtDSS.Name = "txtDSS"
        Me.txtDSS.Size = New System.Drawing.Size(260, 20)
        Me.txtDSS.TabIndex = 4
        '
        'btnDSS
        '
        Me.btnDSS.Location = New System.Drawing.Point(390, 40)
        Me.btnDSS.Name = "btnDSS"
        Me.btnDSS.Size = New System.Drawing.Size(30, 23)
        Me.btnDSS.TabIndex = 5
        Me.btnDSS.Text = "..."
        '
        'lblA
        '
        Me.lblA.Location = New System.Drawing.Point(12, 82)
        Me.lblA.Name = "lblA"
        Me.lblA.Size = New System.Drawing.Size(110, 20)
        Me.lblA.TabIndex = 6
        Me.lblA.Text = "Part A:"
        '
        'txtA
        '
        Me.txtA.Location = New System.Drawing.Point(124, 80)
        Me.txtA.Name = "txtA"
        Me.txtA.Size = New System.Drawing.Size(160, 21)
        Me.txtA.TabIndex = 7
        '
        'lblB
        '
        Me.lblB.Location = New System.Drawing.Point(12, 110)
        Me.lblB.Name = "lblB"
        Me.lblB.Size = New System.Drawing.Size(110, 20)
        Me.lblB.TabIndex = 8
        Me.lblB.Text = "Part B:"
        '
        'txtB
        '
        Me.txtB.Location = New System.Drawing.Point(124, 108)
        Me.txtB.Name = "txtB"
        Me.txtB.Size = New System.Drawing.Size(160, 21)
        Me.txtB.TabIndex = 9
        '
        'lblC
        '
        Me.lblC.Location = New System.Drawing.Point(12, 138)
        Me.lblC.Name = "lblC"
        Me.lblC.Size = New System.Drawing.Size(110, 20)
        Me.lblC.TabIndex = 10
        Me.lblC.Text = "Part C:"
        '
        'cboC
        '
        Me.cboC.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDown
        Me.cboC.Location = New System.Drawing.Point(124, 136)
        Me.cboC.Name = "cboC"
        Me.cboC.Size = New System.Drawing.Size(160, 21)
        Me.cboC.TabIndex = 11
        '
        'lblD
        '
        Me.lblD.Location = New System.Drawing.Point(12, 166)
        Me.lblD.Name = "lblD"
        Me.lblD.Size = New System.Drawing.Size(110, 20)
        Me.lblD.TabIndex = 12
        Me.lblD.Text = "Part D:"
        '
        'txtD
        '
        Me.txtD.Location = New System.Drawing.Point(124, 164)
        Me.txtD.Name = "txtD"
        Me.txtD.Size = New System.Drawing.Size(160, 21)
        Me.txtD.TabIndex = 13
        '
        'lblE
        '
        Me.lblE.Location = New System.Drawing.Point(12, 194)
        Me.lblE.Name = "lblE"
        Me.lblE.Size = New System.Drawing.Size(110, 20)
        Me.lblE.TabIndex = 14
        Me.lblE.Text = "Part E:"
        '
        'txtE
        '
        Me.txtE.Location = New System.Drawing.Point(124, 192)
        Me.txtE.Name = "txtE"
        Me.txtE.Size = New System.Drawing.Size(160, 21)
        Me.txtE.TabIndex = 15
        '
        'lblF
        '
        Me.lblF.Location = New System.Drawing.Point(12, 222)
        Me.lblF.Name = "lblF"
        Me.lblF.Size = New System.Drawing.Size(110, 20)
        Me.lblF.TabIndex = 16
        Me.lblF.Text = "Part F:"
        '
        'txtF
        '
        Me.txtF.Location = New System.Drawing.Point(124, 220)
        Me.txtF.Name = "txtF"
        Me.txtF.Size = New System.Drawing.Size(160, 21)
        Me.txtF.TabIndex = 17
        '
        'lblDType
        '
        Me.lblDType.Location = New System.Drawing.Point(12, 250)
        Me.lblDType.Name = "lblDType"
        Me.lblDType.Size = New System.Drawing.Size(110, 20)
        Me.lblDType.TabIndex = 18
        Me.lblDType.Text = "Data type:"
        '
        'cboDType
        '
        Me.cboDType.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDown
        Me.cboDType.Location = New System.Drawing.Point(124, 248)
        Me.cboDType.Name = "cboDType"
        Me.cboDType.Size = New System.Drawing.Size(160, 21)
        Me.cboDType.TabIndex = 19
        '
        'lblDUnits
        '
        Me.lblDUnits.Location = New System.Drawing.Point(12, 278)
        Me.lblDUnits.Name = "lblDUnits"
        Me.lblDUnits.Size = New System.Drawing.Size(110, 20)
        Me.lblDUnits.TabIndex = 20
        Me.lblDUnits.Text = "Units:"
        '
        'cboDUnits
        '
        Me.cboDUnits.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDown
        Me.cboDUnits.Location = New System.Drawing.Point(124, 276)
        Me.cboDUnits.Name = "cboDUnits"
        Me.cboDUnits.Size = New System.Drawing.Size(160, 21)
        Me.cboDUnits.TabIndex = 21
        '
        'lblGridType
        '
        Me.lblGridType.Location = New System.Drawing.Point(12, 306)
        Me.lblGridType.Name = "lblGridType"
        Me.lblGridType.Size = New System.Drawing.Size(110, 20)
        Me.lblGridType.TabIndex = 22
        Me.lblGridType.Text = "Grid type:"
        '
        'cboGridType
        '
        Me.cboGridType.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDown
        Me.cboGridType.Location = New System.Drawing.Point(124, 304)
        Me.cboGridType.Name = "cboGridType"
        Me.cboGridType.Size = New System.Drawing.Size(160, 21)
        Me.cboGridType.TabIndex = 23
        '
        'btnOK
        '
        Me.btnOK.Location = New System.Drawing.Point(96, 342)
        Me.btnOK.Name = "btnOK"
        Me.btnOK.Size = New System.Drawing.Size(64, 24)
        Me.btnOK.TabIndex = 24
        Me.btnOK.Text = "OK"
        '
        'btnCancel
        '
        Me.btnCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.btnCancel.Location = New System.Drawing.Point(180, 342)
        Me.btnCancel.Name = "btnCancel"
        Me.btnCancel.Size = New System.Drawing.Size(64, 24)
        Me.btnCancel.TabIndex = 25
        Me.btnCancel.Text = "Cancel"
        '
        'btnHelp
        '
        Me.btnHelp.Location = New System.Drawing.Point(264, 342)
        Me.btnHelp.Name = "btnHelp"
        Me.btnHelp.Size = New System.Drawing.Size(64, 24)
        Me.btnHelp.TabIndex = 26
        Me.btnHelp.Text = "Help"
        '
        'AsciiToDSSForm
        '
        Me.AutoScaleBaseSize = New System.Drawing.Size(5, 13)
        Me.CancelButton = Me.btnCancel
        Me.ClientSize = New System.Drawing.Size(432, 382)
        Me.Controls.Add(Me.lblASCII)
        Me.Controls.Add(Me.txtASCII)
        Me.Controls.Add(Me.btnASCII)
        Me.Controls.Add(Me.lblDSS)
        Me.Controls.Add(Me.txtDSS)
        Me.Controls.Add(Me.btnDSS)
        Me.Controls.Add(Me.lblA)
        Me.Controls.Add(Me.txtA)
        Me.Controls.Add(Me.lblB)
        Me.Controls.Add(Me.txtB)
        Me.Controls.Add(Me.lblC)
        Me.Controls.Add(Me.cboC)
        Me.Controls.Add(Me.lblD)
        Me.Controls.Add(Me.txtD)
        Me.Controls.Add(Me.lblE)
        Me.Controls.Add(Me.txtE)
        Me.Controls.Add(Me.lblF)
        Me.Controls.Add(Me.txtF)
        Me.Controls.Add(Me.lblDType)
        Me.Controls.Add(Me.cboDType)
        Me.Controls.Add(Me.lblDUnits)
        Me.Controls.Add(Me.cboDUnits)
        Me.Controls.Add(Me.lblGridType)
        Me.Controls.Add(Me.cboGridType)
        Me.Controls.Add(Me.btnOK)
        Me.Controls.Add(Me.btnCancel)
        Me.Controls.Add(Me.btnHelp)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "AsciiToDSSForm"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "Generate DSS from ASCII Grid"
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents lblASCII As System.Windows.Forms.Label
    Friend WithEvents txtASCII As System.Windows.Forms.TextBox
    Friend WithEvents btnASCII As System.Windows.Forms.Button
    Friend WithEvents lblDSS As System.Windows.Forms.Label
    Friend WithEvents txtDSS As System.Windows.Forms.TextBox
    Friend WithEvents btnDSS As System.Windows.Forms.Button
    Friend WithEvents lblA As System.Windows.Forms.Label
    Friend WithEvents txtA As System.Windows.Forms.TextBox
    Friend WithEvents lblB As System.Windows.Forms.Label
    Friend WithEvents txtB As System.Windows.Forms.TextBox
    Friend WithEvents lblC As System.Windows.Forms.Label
    Friend WithEvents cboC As System.Windows.Forms.ComboBox
    Friend WithEvents lblD As System.Windows.Forms.Label
    Friend WithEvents txtD As System.Windows.Forms.TextBox
    Friend WithEvents lblE As System.Windows.Forms.Label
    Friend WithEvents txtE As System.Windows.Forms.TextBox
    Friend WithEvents lblF As System.Windows.Forms.Label
    Friend WithEvents txtF As System.Windows.Forms.TextBox
    Friend WithEvents lblDType As System.Windows.Forms.Label
    Friend WithEvents cboDType As System.Windows.Forms.ComboBox
    Friend WithEvents lblDUnits As System.Windows.Forms.Label
    Friend WithEvents cboDUnits As System.Windows.Forms.ComboBox
    Friend WithEvents lblGridType As System.Windows.Forms.Label
    Friend WithEvents cboGridType As System.Windows.Forms.ComboBox
    Friend WithEvents btnOK As System.Windows.Forms.Button
    Friend WithEvents btnCancel As System.Windows.Forms.Button
    Friend WithEvents btnHelp As System.Windows.Forms.Button
End Class
