' Shows a dialog that lists the keys of a Hashtable in a combo box, with the first entry selected.
' OK sets bOK and hides the form, leaving its selection readable. Cancel, or a user close of the
' visible form, clears the shared HMSParamSelectionForms.SelectLookupForm reference. Help opens
' the topic held in sHelpTopic.
Imports ESRI.ArcGIS.ADF
Imports ESRI.ArcGIS.SystemUI
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Catalog
Imports ESRI.ArcGIS.CatalogUI
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.DataSourcesFile
Imports ESRI.ArcGIS.Display
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.DataSourcesGDB
Imports ESRI.ArcGIS.DataSourcesRaster
Imports System.Collections
Imports System

Public Class SelectLookupParam
    Inherits System.Windows.Forms.Form
    Dim m_hash As Hashtable
    ''' <summary>
    ''' bOK stays False unless OK is clicked.
    ''' </summary>
    Public bOK As Boolean
    ''' <summary>
    ''' sHelpTopic is never assigned here; if it is still Nothing, concatenation treats it as empty,
    ''' so the help file opens without a topic.
    ''' </summary>
    Public sHelpTopic As String

    Public Sub New(ByVal hash As Hashtable)
        MyBase.New()
        m_hash = hash
        'Required for Windows Form Designer support
        InitializeComponent()

        Dim sValue As String
        ' Hashtable key order is unspecified, so the combo order need not match the order in which
        ' keys were inserted.
        For Each sValue In hash.Keys
            cboParam.Items.Add(sValue)
        Next sValue
        ' An empty table makes this throw ArgumentOutOfRangeException, because index 0 does not
        ' exist.
        cboParam.SelectedIndex = 0

    End Sub
    Private Sub btnOK_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnOK.Click
        bOK = True
        Me.Hide()

    End Sub

    Private Sub btnCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnCancel.Click
        ' The shared reference is cleared before Close so it no longer refers to this closed form.
        HMSParamSelectionForms.SelectLookupForm = Nothing
        Me.Close()
    End Sub

    Private Sub btnHelp_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnHelp.Click
        Dim theUtils As ApFramework9.ApUtilsGen
        theUtils = ApConfig.apProgMgr.pUtils
        theUtils.OpenHelpFile(ApFramework9.esriHelpContentEnum.hcHTML, ApConfigBasic.getAppPath & ApConfig.helpFileName & sHelpTopic, "")
    End Sub

    Private Sub SelectLookupParam_FormClosing(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles Me.FormClosing
        ' OK hides the form; under Mono that closes a modal form too, already hidden, so only a
        ' visible form is closed by the user.
        If e.CloseReason = System.Windows.Forms.CloseReason.UserClosing AndAlso Me.Visible Then
            HMSParamSelectionForms.SelectLookupForm = Nothing
        End If
    End Sub
End Class
