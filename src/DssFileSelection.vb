Option Strict On
Option Explicit On

Imports System.Data.SqlClient

''' <summary>
''' Dialog for picking a DSS file; the caller reads m_bOK and txtDSSFile after the form hides.
''' </summary>
Public Class DssFileSelection

    Dim m_sDefaultDSSFile As String
    ''' <summary>
    ''' Stays False unless OK is pressed with a non-empty path.
    ''' </summary>
    Public m_bOK As Boolean

    Public Sub New(ByVal sDefaultDSSFile As String)
        MyBase.New()

        m_sDefaultDSSFile = sDefaultDSSFile

        InitializeComponent()

    End Sub

    Private Sub btnOpenDSS_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnOpenDSS.Click
        Dim sFilePath As String

        With Me.dlgOpenFileDialog
            .DefaultExt = "dss"
            .Filter = "DSS files (*.dss)|*.dss|all files (*.*)|*.*"
            .FilterIndex = 1
            ' The constructor value is used as the starting folder.
            .InitialDirectory = m_sDefaultDSSFile
            .Title = "Select a DSS file"
        End With

        If Me.dlgOpenFileDialog.ShowDialog() = Windows.Forms.DialogResult.OK Then

            sFilePath = Me.dlgOpenFileDialog.FileName
            If sFilePath Is Nothing Then
                MsgBox("Please select a DSS file")
            Else
                Me.txtDSSFile.Text = sFilePath
            End If

        End If
    End Sub


    Private Sub btnOK_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnOK.Click

        'Check for input values
        If Me.txtDSSFile.Text = "" Then

            'Missing input information
            MsgBox("Please select a DSS file and try again!")
            Exit Sub
        End If

        ' Hide rather than Close keeps the form alive, so the caller can still read m_bOK and the
        ' chosen path.
        m_bOK = True

        Me.Hide()
    End Sub

    Private Sub btnCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnCancel.Click
        ' Clears the shared reference before closing; FormClosing also clears it when the user
        ' closes the window.
        HMSDSSFileSelectionForms.DSSFilePathForm = Nothing
        Me.Close()
    End Sub

    Private Sub btnHelp_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnHelp.Click
        Call ApConfig.apProgMgr.pUtils.OpenHelpFile(0, ApConfigBasic.getAppPath() & ApConfig.helpFileName, "Nexrad")
    End Sub

    Private Sub DssFileSelection_FormClosing(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles MyBase.FormClosing
        ' Only a user-initiated close clears the shared reference; hiding after OK raises no
        ' FormClosing, so the reference survives for the caller.
        ' OK hides the form; under Mono that closes a modal form too, already hidden, so only a
        ' visible form is closed by the user.
        If e.CloseReason = CloseReason.UserClosing AndAlso Me.Visible Then
            HMSDSSFileSelectionForms.DSSFilePathForm = Nothing
        End If
    End Sub

End Class
