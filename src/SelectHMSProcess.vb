' Shows a dialog that lists four coded-value domains in combo boxes, with an extra "[Current
' Method]" entry added to each and selected by default. The domains arrive through the
' constructor, and the Load handler reads them to fill the combos. Any domain passed as Nothing
' leaves its combo unfilled. OK only hides the form, so the instance and its selections stay in
' memory. Cancel, or a user close of the visible form, clears the shared
' HMSSelectHMSProcessForms.SelectHMSProcessForm reference.
Imports System
Imports System.ComponentModel
Imports System.Windows.Forms
Imports ESRI.ArcGIS.ADF
Imports ESRI.ArcGIS.SystemUI
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Catalog
Imports ESRI.ArcGIS.CatalogUI
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Display
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.DataSourcesFile
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.SpatialAnalyst
Imports ESRI.ArcGIS.DataSourcesGDB
Imports ESRI.ArcGIS.DataSourcesRaster

Public Class SelectHMSProcess
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' These domain fields may each be Nothing; the Load handler and the read-only properties both
    ''' handle that by skipping or returning Nothing.
    ''' </summary>
    Private m_lossMetDomain As ICodedValueDomain
    Private m_transMetDomain As ICodedValueDomain
    Private m_baseFlowTypeDomain As ICodedValueDomain
    Private m_routeMetDomain As ICodedValueDomain
    ''' <summary>
    ''' This topic anchor is appended to the application path and help file name when Help is
    ''' clicked.
    ''' </summary>
    Private m_helptopic As String = "::/BrinoDor4.2.htm#Select_HMS_Processes"

    Public Sub New(ByVal lossMetDomain As ICodedValueDomain, ByVal transMetDomain As ICodedValueDomain, ByVal baseFlowTypeDomain As ICodedValueDomain, ByVal routeMetDomain As ICodedValueDomain)
        MyBase.New()
        Try
            ' The domains are stored before InitializeComponent, and they are read only later,
            ' when Load fires.
            m_lossMetDomain = lossMetDomain
            m_transMetDomain = transMetDomain
            m_baseFlowTypeDomain = baseFlowTypeDomain
            m_routeMetDomain = routeMetDomain
            InitializeComponent()
        Catch ex As System.Exception
            Throw ex
        End Try
    End Sub

    Private Sub Cancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdCancel.Click
        ' The shared reference is cleared before closing, so it no longer points at this closed
        ' form.
        HMSSelectHMSProcessForms.SelectHMSProcessForm = Nothing
        Me.Close()
    End Sub

    Private Sub OK_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdOK.Click
        ' Hiding rather than closing keeps the form alive with its combo selections, and the
        ' shared reference stays set.
        Me.Hide()
    End Sub

    ''' <summary>
    ''' These properties return the domains exactly as they were passed to the constructor,
    ''' including Nothing.
    ''' </summary>
    Public ReadOnly Property LossMethodDomain() As ICodedValueDomain
        Get
            Return m_lossMetDomain
        End Get
    End Property

    Public ReadOnly Property TransMethodDomain() As ICodedValueDomain
        Get
            Return m_transMetDomain
        End Get
    End Property

    Public ReadOnly Property BaseflowTypeDomain() As ICodedValueDomain
        Get
            Return m_baseFlowTypeDomain
        End Get
    End Property

    Public ReadOnly Property RouteMetDomain() As ICodedValueDomain
        Get
            Return m_routeMetDomain
        End Get
    End Property

    Private Sub SelectHMSProcess_FormClosing(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles Me.FormClosing
        ' OK hides the form; under Mono that closes a modal form too, already hidden, so only a
        ' visible form is closed by the user.
        If e.CloseReason = System.Windows.Forms.CloseReason.UserClosing AndAlso Me.Visible Then
            HMSSelectHMSProcessForms.SelectHMSProcessForm = Nothing
        End If
    End Sub

    Private Sub SelectHMSProcess_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Dim cFunctions As New HMSFunctions
        If m_lossMetDomain IsNot Nothing Then
            ' The marker is added after the domain values, so it is the last item, and it is
            ' selected so the default keeps the existing method; SelectedItem finds it by string
            ' equality.
            cFunctions.PopulateComboBoxFromDomain(m_lossMetDomain, cboLoss)
            cboLoss.Items.Add("[Current Method]")
            cboLoss.SelectedItem = "[Current Method]"
        End If

        If m_transMetDomain IsNot Nothing Then
            cFunctions.PopulateComboBoxFromDomain(m_transMetDomain, cboTrans)
            cboTrans.Items.Add("[Current Method]")
            cboTrans.SelectedItem = "[Current Method]"
        End If

        If m_routeMetDomain IsNot Nothing Then
            cFunctions.PopulateComboBoxFromDomain(m_routeMetDomain, cboRoute)
            cboRoute.Items.Add("[Current Method]")
            cboRoute.SelectedItem = "[Current Method]"
        End If


        ' Baseflow is filled last, but each combo is handled on its own, so the order among the
        ' four blocks has no effect.
        If m_baseFlowTypeDomain IsNot Nothing Then
            cFunctions.PopulateComboBoxFromDomain(m_baseFlowTypeDomain, cboBaseflow)
            cboBaseflow.Items.Add("[Current Method]")
            cboBaseflow.SelectedItem = "[Current Method]"
        End If
    End Sub

    Private Sub cmdHelp_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdHelp.Click
        Dim theUtils As ApFramework9.ApUtilsGen
        theUtils = ApConfig.apProgMgr.pUtils
        ' The full help target is the application path, then the help file name, then the topic
        ' anchor, all joined as one string.
        theUtils.OpenHelpFile(ApFramework9.esriHelpContentEnum.hcHTML, ApConfigBasic.getAppPath & ApConfig.helpFileName & m_helptopic, "")
    End Sub
End Class
