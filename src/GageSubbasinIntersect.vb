' Adds an ArcMap command that asks the user for a gage polygon layer and a subbasin polygon layer,
' then runs the IntersectAreas_archydro geoprocessing tool to write an intersect polygon layer.
' OnCreate keeps the application hook and looks up the help topic. OnClick checks that the
' document is saved, captures the focus map and its active view, and calls
' GageSubbasinIntersectWp. That method describes the three layers, shows the framework's input
' form and passes the chosen layers to GageSubbasinIntersectWk. GageSubbasinIntersectWk runs the
' tool, refreshes the view and returns a status message for display.
Option Strict Off
Option Explicit On

Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.APWR.ApHydro

<Microsoft.VisualBasic.ComClass("ede81e55-3c39-44e6-a92b-5ebaf7e1f38a", "5ffbb599-265c-4713-9b36-f97c875add3f", _
 "0db019ca-773f-4cba-ba8e-d620853bc5f2")> _
Public Class GageSubbasinIntersect
    Implements ESRI.ArcGIS.SystemUI.ICommand

#Region "Class Data"
    ''' <summary>
    ''' Hook passed to OnCreate; OnClick reads the current document through it, and
    ''' GageSubbasinIntersectWk searches its command bars.
    ''' </summary>
    Private m_app As IApplication
    Private m_mousecursor As IMouseCursor

    ''' <summary>
    ''' Set by OnClick and refreshed in the Finally block of GageSubbasinIntersectWk, so OnClick
    ''' must run before that function is called.
    ''' </summary>
    Private m_activeview As IActiveView
    Private m_map As IMap
    Private m_doc As IMxDocument
    Private m_helpFile As String
    ''' <summary>
    ''' Help topic read from configuration in OnCreate, or the caption when none is configured; it
    ''' is handed to the input form.
    ''' </summary>
    Private m_helpTopic As String

    Private m_hmsFunctions As New HMSFunctions
    Private m_hmsConfig As HMSConfig

    Private m_utilsGen As New ApFramework9.ApUtilsGenClass

#End Region

#Region "COMMAND IMPLEMENTATIONS"

    ''' <summary>
    ''' Nothing assigned to an Int32 property becomes 0, so the command supplies no bitmap; Checked
    ''' and HelpContextID likewise resolve to False and 0.
    ''' </summary>
    Public ReadOnly Property Bitmap() As Int32 Implements ESRI.ArcGIS.SystemUI.ICommand.Bitmap
        Get
            Bitmap = Nothing
        End Get
    End Property

    Public ReadOnly Property Caption() As String Implements ESRI.ArcGIS.SystemUI.ICommand.Caption
        Get
            Caption = "Gage Subbasin Intersect"
        End Get
    End Property

    Public ReadOnly Property Category() As String Implements ESRI.ArcGIS.SystemUI.ICommand.Category
        Get
            Category = "GeoHMS9"
        End Get
    End Property

    Public ReadOnly Property Checked() As Boolean Implements ESRI.ArcGIS.SystemUI.ICommand.Checked
        Get
            Checked = Nothing
        End Get
    End Property

    Public ReadOnly Property Enabled() As Boolean Implements ESRI.ArcGIS.SystemUI.ICommand.Enabled
        Get
            ' The command is always enabled; readiness is checked in OnClick and in
            ' GageSubbasinIntersectWp instead.
            Enabled = True
        End Get
    End Property

    Public ReadOnly Property HelpContextID() As Int32 Implements ESRI.ArcGIS.SystemUI.ICommand.HelpContextID
        Get
            HelpContextID = Nothing
        End Get
    End Property

    Public ReadOnly Property HelpFile() As String Implements ESRI.ArcGIS.SystemUI.ICommand.HelpFile
        Get
            HelpFile = m_helpFile
        End Get
    End Property

    Public ReadOnly Property Message() As String Implements ESRI.ArcGIS.SystemUI.ICommand.Message
        Get
            Message = "Gage Subbasin Intersect"
        End Get
    End Property

    Public ReadOnly Property Name() As String Implements ESRI.ArcGIS.SystemUI.ICommand.Name
        Get
            Name = "Gage Subbasin Intersect"
        End Get
    End Property

    Public Sub OnClick() Implements ESRI.ArcGIS.SystemUI.ICommand.OnClick
        ' The outer handler reports failures raised while starting the command, and the inner
        ' handler shows user-facing errors.
        Try
            Try

                'make sure the project is saved first
                If ApConfig.apProgMgr.pUtils.IsDocumentSaved(m_app, "Please save the ArcMap document before continuing.", Tooltip, False) = False Then Exit Sub

                ' The map and active view are captured on each click, so a change of focus map
                ' between runs is picked up.
                m_doc = m_app.Document
                m_map = m_doc.FocusMap
                m_activeview = m_map

                ' Set the cursor to the "wait" cursor
                m_mousecursor = New ESRI.ArcGIS.Framework.MouseCursorClass
                m_mousecursor.SetCursor(2)

                'GageSubbasinIntersectWp
                GageSubbasinIntersectWp(0)

            Catch exc As Exception
                ' StrComp returns 0 only when the texts match, so the box is suppressed only for
                ' the user-quit error number and shown for every other message.
                If StrComp(exc.Message, CStr(ApConstant.User_Quit_Error_Number), CompareMethod.Text) Then
                    MsgBox(exc.Message, MsgBoxStyle.Information, Caption)
                End If
            Finally

            End Try
        Catch exc As Exception
            ApConfigBasic.ShowMsg("ApCommand activation failure: " & exc.Message, MsgBoxStyle.Exclamation, "Warning", False, -1)
        End Try
    End Sub

    Public Sub OnCreate(ByVal hook As Object) Implements ESRI.ArcGIS.SystemUI.ICommand.OnCreate
        Try

            m_app = hook
            m_helpFile = ApConfig.helpFileName
            m_hmsConfig = New HMSConfig(Nothing, True, "hms")

            m_helpTopic = ApConfig.apProgMgr.GetFunctionParam(ApConfig.configNodeName(""), "GageSubbasinIntersectPolygon", ApConfig.apProgMgr.GetResString(ApFramework9.ApKeyConstants.apString102), "")
            ' IIf falls back to the caption when the configuration has no topic for this command.
            m_helpTopic = IIf(m_helpTopic = "", Caption, m_helpTopic)

        Catch exc As Exception
            ApConfigBasic.ShowMsg("ApCommand creation failure: " & exc.Message, MsgBoxStyle.Exclamation, "Warning", False, -1)
        End Try
    End Sub

    Public ReadOnly Property Tooltip() As String Implements ESRI.ArcGIS.SystemUI.ICommand.Tooltip
        Get
            Tooltip = "Gage Subbasin Intersect"
        End Get
    End Property

#End Region

#Region "PUBLIC SUBS, FUNCTIONS, PROPERTIES"

#End Region

#Region "PRIVATE SUBS, FUNCTIONS, PROPERTIES"

    Private Sub GageSubbasinIntersectWp( _
      ByVal silent As Int32)

        Dim apInputFrameworkLayers As ApFramework9.ApLayers
        Dim ApInputFrameWorkAnalysisError As ApFramework9.ApError
        Dim apReturnCode As String

        Dim layer As ApFramework9.ApLayer
        Dim collection As ApFramework9.dCollection

        Try

            ' Without the framework's program manager, none of the layer or form calls below can
            ' run.
            If ApConfig.apProgMgr Is Nothing Then
                MsgBox("ApFramework9 is not loaded, load the framework and try again!")
                Exit Sub
            End If

            apInputFrameworkLayers = New ApFramework9.ApLayers
            ' Each layer is registered under its tag name; GageSubbasinIntersectWk looks up
            ' GagePoly, Subbasin and IntersectPoly by these same tags, so the names must match in
            ' both places.
            layer = apInputFrameworkLayers.Create("GagePoly", True, Nothing, Nothing, Nothing, ESRI.ArcGIS.Geometry.esriGeometryType.esriGeometryPolygon, ESRI.ArcGIS.Geodatabase.esriFeatureType.esriFTSimple, False, "", "", "", "", Nothing, Nothing, "", True)
            apInputFrameworkLayers.Add(layer, layer.TagName)

            layer = apInputFrameworkLayers.Create("Subbasin", True, Nothing, Nothing, Nothing, ESRI.ArcGIS.Geometry.esriGeometryType.esriGeometryPolygon, ESRI.ArcGIS.Geodatabase.esriFeatureType.esriFTSimple, False, "", "", "", "", Nothing, Nothing, "", True)
            apInputFrameworkLayers.Add(layer, layer.TagName)

            ' IntersectPoly is the output layer the tool writes, created with different options
            ' from the two input layers.
            layer = apInputFrameworkLayers.Create("IntersectPoly", False, Nothing, ApFramework9.ApLayerCreation.[Input], Nothing, ESRI.ArcGIS.Geometry.esriGeometryType.esriGeometryPolygon, ESRI.ArcGIS.Geodatabase.esriFeatureType.esriFTSimple, False, "", "", "", "", Nothing, Nothing, "", True)
            apInputFrameworkLayers.Add(layer, layer.TagName)

            'populate the input collections for the data input expression
            collection = New ApFramework9.dCollection

            ' Each setting for the input form is stored under a framework resource-string key:
            ' caption, help file path, help topic, map name and configuration file.
            collection.Add(Caption, ApConfig.apProgMgr.GetResString(ApFramework9.ApKeyConstants.apString101))
            collection.Add(ApConfigBasic.getAppPath() & ApConfig.helpFileName, ApConfig.apProgMgr.GetResString(ApFramework9.ApKeyConstants.apString136))
            collection.Add(m_helpTopic, ApConfig.apProgMgr.GetResString(ApFramework9.ApKeyConstants.apString102))
            collection.Add(1, ApConfig.apProgMgr.GetResString(ApFramework9.ApKeyConstants.apString105))
            collection.Add(m_map.Name, ApConfig.apProgMgr.GetResString(ApFramework9.ApKeyConstants.apString103))
            collection.Add(ApConfig.configNodeName("BrinoDor.xml"), ApConfig.apProgMgr.GetResString(ApFramework9.ApKeyConstants.apString132))

            'open and display the data input form
            collection = ApConfig.apProgMgr.GetApLayersByCollection(apInputFrameworkLayers, collection)
            ' A Nothing result means the form could not be built; the exception is caught below
            ' and shown as a message.
            If collection Is Nothing Then
                apReturnCode = "Problem with input themes.  Operation cancelled!"
                Throw New System.ApplicationException(apReturnCode)
            End If

            'get user input
            apInputFrameworkLayers = collection.GetValue(CStr(0))
            If apInputFrameworkLayers Is Nothing Then  'no layers, check for error
                ApInputFrameWorkAnalysisError = collection.GetValue(CStr(1))
                If Not ApInputFrameWorkAnalysisError Is Nothing Then  'error exist
                    apReturnCode = "Problem with input themes.  Operation cancelled!"
                    ' A user cancel ends the command with no message, and any other error is
                    ' thrown with its text prefixed.
                    If ApInputFrameWorkAnalysisError.Number = ApConstant.User_Quit_Error_Number Then
                        Exit Sub  'user cancelled, handle it silently
                    Else
                        apReturnCode = ApInputFrameWorkAnalysisError.toString & " " & apReturnCode
                        Throw New System.ApplicationException(apReturnCode)
                    End If
                End If
            Else
                'check number of layers
                If apInputFrameworkLayers.Count = 0 Then
                    apReturnCode = "Problem with input layers,Operation cancelled!"
                    Throw New System.ApplicationException(apReturnCode)
                End If

                'run the workflow
                apReturnCode = GageSubbasinIntersectWk(apInputFrameworkLayers, Caption)

                If apReturnCode <> "" Then
                    ' With Option Strict Off, silent is compared as a Boolean; OnClick passes 0,
                    ' which equals False, so the result message is always shown.
                    If silent = False Then MsgBox(apReturnCode, MsgBoxStyle.Information, Caption)
                End If
            End If

        Catch exc As Exception
            MsgBox(exc.Message, MsgBoxStyle.Information, "GageSubbasinIntersectWp")
        End Try
    End Sub

    ''' <summary>
    ''' Public so it can run with layers supplied by other code, but it still relies on m_app and
    ''' m_activeview having been set by OnClick.
    ''' </summary>
    Public Function GageSubbasinIntersectWk( _
                ByVal apLayers As ApFramework9.ApLayers, _
                ByVal title As String) As String

        Dim apReturnCode As String

        Dim apOutLayer As ApFramework9.ApLayer
        Dim apGageLayer As ApFramework9.ApLayer
        Dim apSubLayer As ApFramework9.ApLayer

        Dim cmdItem1 As ESRI.ArcGIS.Framework.ICommandItem
        Dim gpResult As IGeoProcessorResult
        Dim vArray As ESRI.ArcGIS.esriSystem.IVariantArray

        Dim cmdUID As ESRI.ArcGIS.esriSystem.UID

        Try

            apGageLayer = apLayers.GetApLayerByTagName("GagePoly")

            apSubLayer = apLayers.GetApLayerByTagName("Subbasin")

            apOutLayer = apLayers.GetApLayerByTagName("IntersectPoly")

            vArray = New ESRI.ArcGIS.esriSystem.VarArrayClass
            ' Full paths are built as location\dataset\name and added in the order gage, subbasin,
            ' output, which is the positional argument order the tool receives.
            vArray.Add(apGageLayer.TargetLocation & "\" & apGageLayer.TargetDatasets & "\" & apGageLayer.Name)
            vArray.Add(apSubLayer.TargetLocation & "\" & apSubLayer.TargetDatasets & "\" & apSubLayer.Name)
            vArray.Add(apOutLayer.TargetLocation & "\" & apOutLayer.TargetDatasets & "\" & apOutLayer.Name)

            cmdUID = New ESRI.ArcGIS.esriSystem.UID
            cmdUID.Value = "esriGeoprocessingUI.GPCommandLineCmd"

            ' The geoprocessing command-line command is executed once before and once after the
            ' tool run.
            cmdItem1 = m_app.Document.CommandBars.Find(cmdUID, False, False)
            cmdItem1.Execute()

            ' Create a geoprocessor object
            Dim gp As ESRI.ArcGIS.Geoprocessing.GeoProcessor
            gp = New ESRI.ArcGIS.Geoprocessing.GeoProcessorClass()

            ' The tool runs synchronously, and its messages and severity are read from gpResult.
            gpResult = gp.Execute("IntersectAreas_archydro", vArray, Nothing)

            cmdItem1.Execute()

            ' Geoprocessing severity is 0 for messages, 1 for warnings and 2 for errors, so a run
            ' with warnings still counts as success.
            If gpResult.MaxSeverity < 2 Then
                apReturnCode = ""
            Else
                ' On error, the text of the tool's geoprocessing messages becomes the returned
                ' message.
                apReturnCode = HMSConfig.ReturnGPMessages(gpResult)
            End If

            'return results
            If apReturnCode = "" Then
                GageSubbasinIntersectWk = "Gage Subbasin Intersect processing successfully completed!"
            Else
                GageSubbasinIntersectWk = apReturnCode
            End If


        Catch exc As Exception
            ' Exceptions are returned as text instead of rethrown, so GageSubbasinIntersectWp
            ' shows them in the same message box as normal results.
            GageSubbasinIntersectWk = exc.ToString

        Finally
            ' The Finally block refreshes the view and removes temporary files whether the tool
            ' succeeded, failed or threw.
            m_activeview.Refresh()

            ApConfig.apProgMgr.pUtils.try2RemoveTempFiles("", "")

        End Try
    End Function



#End Region

End Class
