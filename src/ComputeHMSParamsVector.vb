' An ArcMap toolbar command that averages a field from a parameter layer over subbasins and writes
' the result into a destination layer. It does this by running the "WeightedAverage_archydro"
' geoprocessing tool. OnCreate keeps the application hook. OnClick requires a saved document,
' binds the focus map and view, and hands off to SubbasinParamsFromFeaturesWp. That method shows a
' dialog held in ParamsVectorForm, reusing the instance when one is already set. It resolves the
' four chosen layer and field names, runs the tool, and reports either the tool's messages or a
' success line.
Imports System.Runtime.InteropServices
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.SystemUI
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.ADF.CATIDs
Imports ApFramework9
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.Geometry


<ComClass("e67815cd-bca5-454f-b7f1-afb30b2dc25f", "a9d85820-e3bd-44b5-8f72-32ad92936b9b", "5bb8fa3e-bbfd-42f6-9cc0-89fb0de85177"), ProgId("QuareVik.ComputeHMSParamsVector")> _
Public Class ComputeHMSParamsVector
    Implements ESRI.ArcGIS.SystemUI.ICommand
#Region "ArcGIS Component Category Registrar generated code"
    ''' <summary>
    ''' Runs during COM registration of the assembly, so the command is listed in ArcMap's command
    ''' category without any further setup.
    ''' </summary>
    <ComRegisterFunction(), ComVisibleAttribute(False)> _
    Public Shared Sub RegisterFunction(ByVal registerType As System.Type)
        ArcGISCategoryRegistration(registerType)
    End Sub

    <ComUnregisterFunction(), ComVisibleAttribute(False)> _
    Public Shared Sub UnregisterFunction(ByVal registerType As System.Type)
        ArcGISCategoryUnregistration(registerType)
    End Sub

    ''' <summary>
    ''' The doubled braces in the format string produce literal braces, so a type GUID g becomes the
    ''' key "HKEY_CLASSES_ROOT\CLSID\{g}", which MxCommands.Register then files under the ArcMap
    ''' command category.
    ''' </summary>
    Private Shared Sub ArcGISCategoryRegistration(ByVal registerType As System.Type)
        'Register the current assembly with the control category
        Dim sKey As String = String.Format("HKEY_CLASSES_ROOT\CLSID\{{{0}}}", registerType.GUID)
        MxCommands.Register(sKey)

    End Sub

    ''' <summary>
    ''' Mirrors ArcGISCategoryRegistration and builds the same key, so unregistering removes exactly
    ''' what registration added.
    ''' </summary>
    Private Shared Sub ArcGISCategoryUnregistration(ByVal registerType As System.Type)
        'Unregister the current assembly with the control category
        Dim sKey As String = String.Format("HKEY_CLASSES_ROOT\CLSID\{{{0}}}", registerType.GUID)
        MxCommands.Unregister(sKey)

    End Sub

#End Region
    ''' <summary>
    ''' m_app is set once in OnCreate, while m_doc, m_map, m_activeview and m_mousecursor are
    ''' reassigned on every OnClick, so each run works against whatever map has focus at that
    ''' moment.
    ''' </summary>
    Dim m_hmsFunctions As New HMSFunctions
    Dim m_app As IApplication
    Dim m_doc As IMxDocument
    Dim m_map As IMap
    Dim m_activeview As IActiveView
    Dim m_TOC As IDocumentLayerCollection
    Dim m_helpFile As String
    Dim m_utilsGen As New ApUtilsGenClass
    Dim m_mousecursor As MouseCursorClass
    Dim m_hmsConfig As HMSConfig
    Dim m_helpTopic As String

    Public ReadOnly Property Bitmap() As Integer Implements ESRI.ArcGIS.SystemUI.ICommand.Bitmap
        Get
            ' Returning Nothing from an Integer property yields 0, and from the Boolean Checked
            ' property yields False.
            Return Nothing
        End Get
    End Property
    Public ReadOnly Property Caption() As String Implements ESRI.ArcGIS.SystemUI.ICommand.Caption
        Get
            Return "Subbasin Parameters from Features"
        End Get
    End Property
    Public ReadOnly Property Category() As String Implements ESRI.ArcGIS.SystemUI.ICommand.Category
        Get
            Return "GeoHMS9"
        End Get
    End Property
    Public ReadOnly Property Checked() As Boolean Implements ESRI.ArcGIS.SystemUI.ICommand.Checked
        Get
            Return Nothing
        End Get
    End Property
    Public ReadOnly Property Enabled() As Boolean Implements ESRI.ArcGIS.SystemUI.ICommand.Enabled
        Get
            Return True
        End Get
    End Property
    Public ReadOnly Property HelpContextID() As Integer Implements ESRI.ArcGIS.SystemUI.ICommand.HelpContextID
        Get
            Return Nothing
        End Get
    End Property
    Public ReadOnly Property HelpFile() As String Implements ESRI.ArcGIS.SystemUI.ICommand.HelpFile
        Get
            Return m_helpFile
        End Get
    End Property
    Public ReadOnly Property Message() As String Implements ESRI.ArcGIS.SystemUI.ICommand.Message
        Get
            Return "Subbasin Parameters from Features"
        End Get
    End Property
    Public ReadOnly Property Name() As String Implements ESRI.ArcGIS.SystemUI.ICommand.Name
        Get
            Return "Subbasin Parameters from Features"
        End Get
    End Property

    ''' <summary>
    ''' The inner Try reports ordinary failures of the run itself. The outer Try catches anything
    ''' thrown while reporting, such as from the message box.
    ''' </summary>
    Public Sub OnClick() Implements ESRI.ArcGIS.SystemUI.ICommand.OnClick
        Try
            Try

                ' Leaving here happens before any field changes, so an unsaved document leaves the
                ' command's state untouched.
                If Not (apProgMgr.pUtils.IsDocumentSaved(m_app, "Please save the ArcMap document before continuing.", Me.Tooltip)) Then Exit Sub
                ' A fresh HMSConfig is built on every click rather than once in OnCreate.
                m_hmsConfig = New HMSConfig(Nothing, True, "hms")

                m_doc = CType(m_app.Document, IMxDocument)
                m_map = m_doc.FocusMap
                m_activeview = CType(m_map, IActiveView)
                m_mousecursor = New MouseCursorClass
                m_mousecursor.SetCursor(2)

                Call SubbasinParamsFromFeaturesWp(0)
            Catch ex As Exception
                ' An exception whose message text equals the user-quit number (compared
                ' case-insensitively) counts as a cancellation and is not shown.
                If StrComp(ex.Message, CStr(ApConstant.User_Quit_Error_Number), vbTextCompare) <> 0 Then MsgBox(ex.Message, MsgBoxStyle.Information, Me.Caption)
            Finally

            End Try
        Catch exc As Exception
            ShowMsg("ApCommand activation failure: " & exc.Message, MsgBoxStyle.Exclamation, "Warning", False, -1L)
        End Try
    End Sub

    ''' <summary>
    ''' Called once when ArcMap creates the command. If the hook is not an IApplication, the cast
    ''' throws and the failure is reported instead of being raised.
    ''' </summary>
    Public Sub OnCreate(ByVal hook As Object) Implements ESRI.ArcGIS.SystemUI.ICommand.OnCreate
        Try
            m_app = CType(hook, IApplication)
            m_helpFile = helpFileName
            m_helpTopic = apProgMgr.GetFunctionParam(configNodeName(""), "GenerateCNLayer", apProgMgr.GetResString(ApKeyConstants.AP_FNPREFIX))
            ' When no topic is configured under the "GenerateCNLayer" key, the caption stands in
            ' as the help topic.
            m_helpTopic = IIf(m_helpTopic = "", Caption, m_helpTopic)
        Catch exc As Exception
            ShowMsg("ApCommand creation failure: " & exc.Message, MsgBoxStyle.Exclamation, "Warning", False, -1L)
        End Try
    End Sub

    Public ReadOnly Property Tooltip() As String Implements ESRI.ArcGIS.SystemUI.ICommand.Tooltip
        Get
            Return "Subbasin Parameters from Features"
        End Get
    End Property
    Private Sub SubbasinParamsFromFeaturesWp(ByVal silent As Integer)
        Dim errorMessage As String
        Try
            ' The existing dialog instance is shown again rather than rebuilt. Only the first run
            ' creates the form and hands it the map.
            If Not (ParamsVectorForm Is Nothing) Then
                ParamsVectorForm.ShowDialog()
            Else
                Dim paramForm As New frmHMSParamsVector
                paramForm.m_map = m_map
                ParamsVectorForm = paramForm
                ParamsVectorForm.ShowDialog()
            End If
            ' If ParamsVectorForm was cleared while the dialog was open, the run stops before any
            ' geoprocessing.
            If ParamsVectorForm Is Nothing Then Exit Sub

            Dim gp As New ESRI.ArcGIS.Geoprocessing.GeoProcessor()
            Dim paramlayer As String = ParamsVectorForm.cboParamLayer.Text
            Dim paramfield As String = ParamsVectorForm.cboParamField.Text
            Dim subbasinLayer As String = ParamsVectorForm.cboSubbasin.Text
            Dim intersectlayer As String = ParamsVectorForm.cboIntersectLayer.Text
            ' All three layers are looked up in the current map by the names picked in the dialog.
            ' Any exception raised here falls to the Catch at the end of this method.
            Dim paramsFclass As ESRI.ArcGIS.Geodatabase.IFeatureClass = HMSConfig.ReturnFeatureLayerByDatabaseName(m_map, paramlayer).FeatureClass
            Dim subBasinFClass As ESRI.ArcGIS.Geodatabase.IFeatureClass = HMSConfig.ReturnFeatureLayerByDatabaseName(m_map, subbasinLayer).FeatureClass
            Dim destFClass As ESRI.ArcGIS.Geodatabase.IFeatureClass = HMSConfig.ReturnFeatureLayerByDatabaseName(m_map, intersectlayer).FeatureClass

            ' The tool reads its arguments by position: parameter feature class, field name,
            ' subbasin feature class, then destination feature class. Reordering these Add calls
            ' changes what the tool receives.
            Dim params As ESRI.ArcGIS.esriSystem.IVariantArray = New ESRI.ArcGIS.esriSystem.VarArrayClass()
            params.Add(paramsFclass)
            params.Add(paramfield)
            params.Add(subBasinFClass)
            params.Add(destFClass)


            m_mousecursor.SetCursor(2)
            m_app.StatusBar.Message(0) = "Transfering values from " & paramfield
            Dim uid As New ESRI.ArcGIS.esriSystem.UIDClass
            ' The geoprocessing command-line command is located by its UID and executed once
            ' before and once after the tool runs.
            uid.Value = "esriGeoprocessingUI.GPCommandLineCmd"
            Dim cmd As ICommandItem = m_app.Document.CommandBars.Find(uid, False, False)
            cmd.Execute()

            Dim gpResult As IGeoProcessorResult = gp.Execute("WeightedAverage_archydro", params, Nothing)
            cmd.Execute()
            m_mousecursor.SetCursor(2)
            ' Geoprocessor severities run 0 (message), 1 (warning) and 2 (error), so messages are
            ' gathered only when an error occurred, and warnings alone still count as success.
            If gpResult.MaxSeverity > 1 Then
                Dim i As Integer
                ' Every message is appended with a leading CRLF, so the text starts with a blank
                ' line.
                For i = 0 To gpResult.MessageCount - 1
                    errorMessage = errorMessage & vbCrLf & gpResult.GetMessage(i)
                Next
            End If

            ' A VB String that was never assigned compares equal to "", so when no error messages
            ' were gathered the success branch runs.
            If errorMessage = "" Then
                MsgBox(paramfield & " value transfer successfully completed!")
            Else
                MsgBox(errorMessage)
            End If

        Catch ex As Exception
            ' Any failure in the dialog, the lookups or the tool run ends here as a message box,
            ' and nothing is thrown to OnClick.
            MsgBox(ex.Message, vbInformation, "HMSParamsVector")
        End Try
    End Sub

End Class
