' Lets the user pick one unit from a coded-value domain in a combo box and reports whether OK was
' pressed. The caller builds it with the domain, shows it, then reads the public bok flag and the
' combo after OK hides the form. Cancel and a user close both clear the shared reference in
' HMSUnitSelectionForms, so a fresh form is built next time.
Imports ESRI.ArcGIS.Geodatabase

Public Class HMSUnitSelection

    Private m_unitDomain As ICodedValueDomain
    ''' <summary>
    ''' Stays False unless OK was clicked, so Cancel or closing the window reads as no choice.
    ''' </summary>
    Public bok As Boolean
    Private m_helptopic As String = "::/GARNEMEX-GeoHMS4.2.htm#Map to HMS Units"

    Public Sub New(ByVal unitDomain As ICodedValueDomain)

        m_unitDomain = unitDomain
        bok = False

        ' This call is required by the Windows Form Designer.
        InitializeComponent()
    End Sub

    Private Sub HMSUnitSelection_FormClosing(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles MyBase.FormClosing
        ' OK hides the form; under Mono that closes a modal form too, already hidden, so only a
        ' visible form is closed by the user.
        If e.CloseReason = CloseReason.UserClosing AndAlso Me.Visible Then
            HMSUnitSelectionForms.UnitSelectionForm = Nothing
        End If
    End Sub

    Private Sub HMSUnitSelection_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Dim pUtils As New HMSFunctions
        If Not m_unitDomain Is Nothing Then
            pUtils.PopulateComboBoxFromDomain(m_unitDomain, Me.cboUnits)
        End If
        ' Preselects the first entry so a choice is shown even if the user clicks OK without
        ' touching the list. This needs the list to hold at least one item.
        Me.cboUnits.SelectedIndex = 0
    End Sub

    Private Sub btnOK_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnOK.Click
        bok = True
        ' Hides instead of closing, so the form and its combo stay readable after OK and the
        ' shared reference is kept.
        Hide()
    End Sub

    Private Sub btnCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnCancel.Click
        ' Clears the shared reference before closing so a later request builds a new form.
        HMSUnitSelectionForms.UnitSelectionForm = Nothing
        Close()
    End Sub

    Private Sub btnHelp_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnHelp.Click
        Call ApConfig.apProgMgr.pUtils.OpenHelpFile(0, ApConfigBasic.getAppPath & ApConfig.helpFileName & m_helptopic, "")
    End Sub
End Class
