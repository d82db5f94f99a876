Option Strict Off
Option Explicit On
Public Class CentroidMethod

  Public bok As Boolean = False
  Private m_helptopic As String = "::/BrinoDor4.2.htm#Basin_Centroid"

  Private Sub btnOK_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnOK.Click
    ' Hide keeps the form alive so the caller can read bok and the chosen option.
    bok = True
    Me.Hide()
  End Sub

  Private Sub btnCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnCancel.Click
    ' Clear the shared reference so the next request builds a new form.
    HMSCentroidMethodForms.CentroidMethodForm = Nothing
    Me.Close()
  End Sub

    Private Sub btnHelp_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnHelp.Click

        ApConfig.apProgMgr.pUtils.OpenHelpFile(0, ApConfigBasic.getAppPath & ApConfig.helpFileName & m_helptopic, "")

    End Sub

  Private Sub CentroidMethod_FormClosing(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles MyBase.FormClosing
    ' Clear the shared reference on a user close, including the window's close box.
    ' OK hides the form; under Mono that closes a modal form too, already hidden, so only a
    ' visible form is closed by the user.
    If e.CloseReason = CloseReason.UserClosing AndAlso Me.Visible Then
      HMSCentroidMethodForms.CentroidMethodForm = Nothing
    End If
  End Sub
End Class
