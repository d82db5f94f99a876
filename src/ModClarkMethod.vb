Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.Carto
Imports System.Runtime.InteropServices
Imports ESRI.ArcGIS.CatalogUI
Imports ESRI.ArcGIS.DataSourcesRaster

Partial Public Class ModClarkMethod
    Inherits System.Windows.Forms.Form
    Private m_helptopic As String = "::/BrinoDor4.2.htm#Grid_Cell_Processing"
    Public m_sr As ESRI.ArcGIS.Geometry.ISpatialReference

    ''' <summary>
    ''' The spatial reference passed in is kept in the public m_sr, which the Change dialog may
    ''' replace, so callers read the final choice from this field.
    ''' </summary>
    Public Sub New(ByVal sr As ESRI.ArcGIS.Geometry.ISpatialReference)
        MyBase.New()
        m_sr = sr

        'This call is required by the Windows Form Designer.
        InitializeComponent()
        'Add any initialization after the InitializeComponent() call

    End Sub

    Private Sub cmdChange_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdChange.Click

        Dim pSRDlg As ISpatialReferenceDialog2
        Dim pNewSR As ISpatialReference

        Try
            pSRDlg = New SpatialReferenceDialog
            ' Opens the ArcObjects spatial reference editor modally, parented to this form's
            ' window handle and starting from the current m_sr.
            pNewSR = pSRDlg.DoModalEdit(m_sr, True, False, False, False, False, False, False, Me.Handle.ToInt32)

            ' When the dialog returns Nothing, m_sr keeps its previous value.
            If Not pNewSR Is Nothing Then
                'change the spatial reference
                m_sr = pNewSR
            End If
            ' Runs after either outcome, so the text box shows the name of whichever spatial
            ' reference is now held, if any.
            If Not m_sr Is Nothing Then txtProjection.Text = m_sr.Name

            pSRDlg = Nothing
            pNewSR = Nothing

            Exit Sub

        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Information, Me.Text)
        Finally
            If Not pSRDlg Is Nothing Then
                ' A live dialog reaches this point only when an exception skipped the clean-up
                ' above.
                ReleaseComObject(pSRDlg)
                pSRDlg = Nothing
            End If
            If Not pSRDlg Is Nothing Then
                ReleaseComObject(pNewSR)
                pNewSR = Nothing
            End If
        End Try
    End Sub

    Private Sub btnOK_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnOK.Click
        ' Hiding instead of closing keeps the form and its selections, including m_sr, available
        ' to whoever holds it.
        Me.Hide()
    End Sub

    Private Sub btnCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnCancel.Click
        HMSModClarkMethodForms.ModClarkMethodForm = Nothing
        Me.Close()
    End Sub

    Private Sub optSHG_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles optSHG.CheckedChanged
        cboCellSize.Enabled = True
        txtProjection.Enabled = True
        cmdChange.Enabled = True
    End Sub

    Private Sub optHRAP_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles optHRAP.CheckedChanged
        cboCellSize.Enabled = False
        txtProjection.Enabled = False
        cmdChange.Enabled = False
    End Sub

    Private Sub ModClarkMethod_FormClosing(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles Me.FormClosing
        ' Only closes reported as UserClosing drop the shared form reference; other close reasons
        ' leave it set.
        ' OK hides the form; under Mono that closes a modal form too, already hidden, so only a
        ' visible form is closed by the user.
        If e.CloseReason = CloseReason.UserClosing AndAlso Me.Visible Then
            HMSModClarkMethodForms.ModClarkMethodForm = Nothing
        End If
    End Sub

    Private Sub ModClarkMethod_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        Dim comboItems As Object()

        ' Cell sizes offered for SHG; index 7 preselects 2000.
        comboItems = New Object() {10, 20, 50, 100, 200, 500, 1000, 2000, 5000, 10000}
        cboCellSize.Items.AddRange(comboItems)
        cboCellSize.SelectedIndex = 7
        ' The designer starts these disabled, but SHG is checked by default, so they are enabled
        ' to match it.
        cboCellSize.Enabled = True
        txtProjection.Enabled = True
        cmdChange.Enabled = True
    End Sub

    Private Sub btnHelp_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnHelp.Click
        Dim pApUtilsGen As ApFramework9.ApUtilsGen

        pApUtilsGen = ApConfig.apProgMgr.pUtils
        pApUtilsGen.OpenHelpFile(0, ApConfigBasic.getAppPath & ApConfig.helpFileName & m_helptopic, "")
    End Sub
End Class
