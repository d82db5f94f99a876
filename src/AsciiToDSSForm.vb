Option Strict Off
Option Explicit On

''' <summary>
''' Dialog for converting an ESRI ASCII grid into a DSS grid record: the input grid, the DSS
''' file, the six parts of the record pathname, the data type, units and grid type. The caller
''' reads bOK and the boxes after the form hides.
''' </summary>
Public Class AsciiToDSSForm

    ''' <summary>
    ''' Only OK sets this, and OK hides the form.
    ''' </summary>
    Public bOK As Boolean = False
    Private m_helptopic As String = "::/GARNEMEX-GeoHMS4.2.htm#Generate_DSS_from_ASCII_Grid"

    ''' <summary>
    ''' The two paths fill the input grid and the DSS file boxes; either may be empty.
    ''' </summary>
    Public Sub New(ByVal asciiFile As String, ByVal dssFile As String)
        MyBase.New()
        InitializeComponent()

        txtASCII.Text = asciiFile
        txtDSS.Text = dssFile
        cboC.Items.AddRange(New Object() {"PRECIP", "TEMP", "SWE"})
        cboDType.Items.AddRange(New Object() {"PER-CUM", "PER-AVER", "INST-VAL", "INST-CUM"})
        cboDUnits.Items.AddRange(New Object() {"MM", "IN", "DEG C", "DEG F"})
        cboGridType.Items.AddRange(New Object() {"SHG", "HRAP", "UTM", "ALBERS"})
        cboC.SelectedIndex = 0
        cboDType.SelectedIndex = 0
        cboDUnits.SelectedIndex = 0
        cboGridType.SelectedIndex = 0
    End Sub

    Private Sub btnASCII_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnASCII.Click
        Using dlg As New OpenFileDialog
            dlg.Filter = "ASCII grid files (*.asc)|*.asc|all files (*.*)|*.*"
            dlg.Title = "Select the input ASCII grid"
            If dlg.ShowDialog() = Windows.Forms.DialogResult.OK Then txtASCII.Text = dlg.FileName
        End Using
    End Sub

    Private Sub btnDSS_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnDSS.Click
        ' An existing DSS file is not overwritten: the record is added to it.
        Using dlg As New SaveFileDialog
            dlg.DefaultExt = "dss"
            dlg.Filter = "DSS files (*.dss)|*.dss|all files (*.*)|*.*"
            dlg.OverwritePrompt = False
            dlg.Title = "Select the output DSS file"
            If dlg.ShowDialog() = Windows.Forms.DialogResult.OK Then txtDSS.Text = dlg.FileName
        End Using
    End Sub

    Private Sub btnOK_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnOK.Click
        If Trim(txtASCII.Text) = "" Then
            MsgBox("Please select the input ASCII grid!", MsgBoxStyle.Information, Me.Text)
            Exit Sub
        End If
        If Trim(txtDSS.Text) = "" Then
            MsgBox("Please specify the output DSS file!", MsgBoxStyle.Information, Me.Text)
            Exit Sub
        End If
        bOK = True
        Me.Hide()
    End Sub

    Private Sub btnCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnCancel.Click
        HMSASCIIToDSSForms.AsciiToDSSForm = Nothing
        Me.Close()
    End Sub

    Private Sub btnHelp_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnHelp.Click
        ApConfig.apProgMgr.pUtils.OpenHelpFile(0, ApConfigBasic.getAppPath & ApConfig.helpFileName & m_helptopic, "")
    End Sub

    Private Sub AsciiToDSSForm_FormClosing(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles Me.FormClosing
        ' OK hides the form; under Mono that closes a modal form too, already hidden, so only a
        ' visible form is closed by the user.
        If e.CloseReason = CloseReason.UserClosing AndAlso Me.Visible Then
            HMSASCIIToDSSForms.AsciiToDSSForm = Nothing
        End If
    End Sub
End Class
