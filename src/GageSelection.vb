Option Strict Off
Option Explicit On

''' <summary>
''' Dialog for choosing the design gage whose name is written for every subbasin. The caller
''' reads bOK and cboGages after the form hides.
''' </summary>
Public Class GageSelection

    ''' <summary>
    ''' Only OK sets this, and OK hides the form.
    ''' </summary>
    Public bOK As Boolean = False
    Private m_helptopic As String = "::/BrinoDor4.2.htm#Design_Gage"

    ''' <summary>
    ''' Lists the keys of gages (the gage names from the config) and selects the first.
    ''' </summary>
    Public Sub New(ByVal gages As Hashtable)
        MyBase.New()
        InitializeComponent()

        Dim sValue As String
        For Each sValue In gages.Keys
            cboGages.Items.Add(sValue)
        Next sValue
        If cboGages.Items.Count > 0 Then cboGages.SelectedIndex = 0
    End Sub

    Private Sub btnOK_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnOK.Click
        bOK = True
        Me.Hide()
    End Sub

    Private Sub btnCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnCancel.Click
        HMSGageSelectionForms.GageSelectionForm = Nothing
        Me.Close()
    End Sub

    Private Sub btnHelp_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnHelp.Click
        ApConfig.apProgMgr.pUtils.OpenHelpFile(0, ApConfigBasic.getAppPath & ApConfig.helpFileName & m_helptopic, "")
    End Sub

    Private Sub GageSelection_FormClosing(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles Me.FormClosing
        ' OK hides the form; under Mono that closes a modal form too, already hidden, so only a
        ' visible form is closed by the user.
        If e.CloseReason = CloseReason.UserClosing AndAlso Me.Visible Then
            HMSGageSelectionForms.GageSelectionForm = Nothing
        End If
    End Sub
End Class
