Option Strict Off
Option Explicit On

''' <summary>
''' Dialog for choosing the terrain preprocessing method (a model named in the config) and the
''' stream threshold in cells. The caller sets m_hash and txtCells after construction and reads
''' bOK, cboMethods and txtCells after the form hides.
''' </summary>
Public Class TerrainPreProSelection

    ''' <summary>
    ''' Method label to model name. Set by the caller after construction, so the list is filled
    ''' on Load.
    ''' </summary>
    Public m_hash As Hashtable
    ''' <summary>
    ''' Only OK sets this, and OK hides the form.
    ''' </summary>
    Public bOK As Boolean = False
    Private m_helptopic As String = "::/BrinoDor4.2.htm#Terrain_Preprocessing"

    Private Sub TerrainPreProSelection_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        Try
            cboMethods.Items.Clear()
            If m_hash Is Nothing Then Exit Sub
            Dim sValue As String
            For Each sValue In m_hash.Keys
                cboMethods.Items.Add(sValue)
            Next sValue
            If cboMethods.Items.Count > 0 Then cboMethods.SelectedIndex = 0
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Information, Me.Text)
        End Try
    End Sub

    Private Sub btnOK_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnOK.Click
        ' The threshold must be a whole number of cells greater than zero.
        If Not IsNumeric(txtCells.Text) OrElse CDbl(txtCells.Text) <= 0 Then
            MsgBox("Enter a numeric value greater than zero for the threshold!", , Me.Text)
            Exit Sub
        End If
        bOK = True
        Me.Hide()
    End Sub

    Private Sub btnCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnCancel.Click
        HMSTerrainPreproSelectionForms.TerrainMethodForm = Nothing
        Me.Close()
    End Sub

    Private Sub btnHelp_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnHelp.Click
        ApConfig.apProgMgr.pUtils.OpenHelpFile(0, ApConfigBasic.getAppPath & ApConfig.helpFileName & m_helptopic, "")
    End Sub

    Private Sub TerrainPreProSelection_FormClosing(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles Me.FormClosing
        ' OK hides the form; under Mono that closes a modal form too, already hidden, so only a
        ' visible form is closed by the user.
        If e.CloseReason = CloseReason.UserClosing AndAlso Me.Visible Then
            HMSTerrainPreproSelectionForms.TerrainMethodForm = Nothing
        End If
    End Sub
End Class
