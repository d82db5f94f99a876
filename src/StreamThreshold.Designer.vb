<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class StreamThreshold
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing Then
            If Not (components Is Nothing) Then
                components.Dispose()
            End If
        End If
        MyBase.Dispose(disposing)
    End Sub
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents txtNumberofCells As System.Windows.Forms.TextBox
    Friend WithEvents txtArea As System.Windows.Forms.TextBox
    Friend WithEvents btnOK As System.Windows.Forms.Button
    Friend WithEvents btnCancel As System.Windows.Forms.Button
    Friend WithEvents GroupBox1 As System.Windows.Forms.GroupBox
    Friend WithEvents lblNumberofCells As System.Windows.Forms.Label
    Friend WithEvents lblArea As System.Windows.Forms.Label
    Friend WithEvents tltpCells As System.Windows.Forms.ToolTip
    Friend WithEvents tltpArea As System.Windows.Forms.ToolTip

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(StreamThreshold))
        Me.Label1 = New System.Windows.Forms.Label
        Me.lblNumberofCells = New System.Windows.Forms.Label
        Me.lblArea = New System.Windows.Forms.Label
        Me.txtNumberofCells = New System.Windows.Forms.TextBox
        Me.txtArea = New System.Windows.Forms.TextBox
        Me.btnOK = New System.Windows.Forms.Button
        Me.btnCancel = New System.Windows.Forms.Button
        Me.GroupBox1 = New System.Windows.Forms.GroupBox
        Me.tltpCells = New System.Windows.Forms.ToolTip(Me.components)
        Me.tltpArea = New System.Windows.Forms.ToolTip(Me.components)
        Me.SuspendLayout()
        '
        'Label1
        '
        Me.Label1.Location = New System.Drawing.Point(12, 12)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(216, 20)
        Me.Label1.TabIndex = 0
        Me.Label1.Text = "Enter stream threshold to initiate stream:"
        '
        'lblNumberofCells
        '
        Me.lblNumberofCells.Location = New System.Drawing.Point(12, 44)
        Me.lblNumberofCells.Name = "lblNumberofCells"
        Me.lblNumberofCells.Size = New System.Drawing.Size(124, 16)
        Me.lblNumberofCells.TabIndex = 1
        Me.lblNumberofCells.Text = "Number of cells:"
        '
        'lblArea
        '
        Me.lblArea.Location = New System.Drawing.Point(12, 76)
        Me.lblArea.Name = "lblArea"
        Me.lblArea.Size = New System.Drawing.Size(128, 16)
        Me.lblArea.TabIndex = 2
        Me.lblArea.Text = "Area (square kilometer):"
        '
        'txtNumberofCells
        '
        Me.txtNumberofCells.Location = New System.Drawing.Point(148, 44)
        Me.txtNumberofCells.Name = "txtNumberofCells"
        Me.txtNumberofCells.Size = New System.Drawing.Size(132, 20)
        Me.txtNumberofCells.TabIndex = 3
        '
        'txtArea
        '
        Me.txtArea.Location = New System.Drawing.Point(148, 76)
        Me.txtArea.Name = "txtArea"
        Me.txtArea.Size = New System.Drawing.Size(136, 20)
        Me.txtArea.TabIndex = 4
        '
        'btnOK
        '
        Me.btnOK.Location = New System.Drawing.Point(76, 116)
        Me.btnOK.Name = "btnOK"
        Me.btnOK.Size = New System.Drawing.Size(64, 24)
        Me.btnOK.TabIndex = 5
        Me.btnOK.Text = "OK"
        '
        'btnCancel
        '
        Me.btnCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.btnCancel.Location = New System.Drawing.Point(152, 116)
        Me.btnCancel.Name = "btnCancel"
        Me.btnCancel.Size = New System.Drawing.Size(64, 24)
        Me.btnCancel.TabIndex = 6
        Me.btnCancel.Text = "Cancel"
        '
        'GroupBox1
        '
        Me.GroupBox1.Location = New System.Drawing.Point(68, 104)
        Me.GroupBox1.Name = "GroupBox1"
        Me.GroupBox1.Size = New System.Drawing.Size(156, 44)
        Me.GroupBox1.TabIndex = 7
        Me.GroupBox1.TabStop = False
        '
        'StreamThreshold
        '
        Me.AutoScaleBaseSize = New System.Drawing.Size(5, 13)
        Me.CancelButton = Me.btnCancel
        Me.ClientSize = New System.Drawing.Size(292, 155)
        Me.Controls.Add(Me.btnCancel)
        Me.Controls.Add(Me.btnOK)
        Me.Controls.Add(Me.txtArea)
        Me.Controls.Add(Me.txtNumberofCells)
        Me.Controls.Add(Me.lblArea)
        Me.Controls.Add(Me.lblNumberofCells)
        Me.Controls.Add(Me.Label1)
        Me.Controls.Add(Me.GroupBox1)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.Fixed3D
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "StreamThreshold"
        Me.Text = "Stream Threshold"
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

End Class
