' Adds an ArcMap command that builds Thiessen polygons around gage points. OnCreate stores the
' application hook and resolves the help topic, and it must run before OnClick. OnClick checks
' that the document is saved and that an ArcInfo or ArcEditor license is available, then caches
' the focus map and hands off to GageThiessenWp. GageThiessenWp declares an existing gage point
' layer and a new polygon layer, lets the framework resolve them, and passes them to
' GageThiessenWk. GageThiessenWk runs the geoprocessing tool and returns a message string that
' GageThiessenWp displays.
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.SystemUI
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.ArcMapUI
Imports System.Runtime.InteropServices
Imports ApFramework9
Imports ESRI.ArcGIS.esriSystem
<ComClass("ea7cbc98-61a9-4c3a-b05d-7fdd336151ab", "53c9dde4-bd1d-4c27-b055-79dee19b5339", "5ecb78ac-25b6-4dcf-8f32-921a67564e25"), ProgId("QuareVik.GageThiessenPolygon")> _
Public Class GageThiessenPolygon
    Implements ICommand
    Public Sub New()
    End Sub
#Region "declarations"
    Private m_application As IApplication
#End Region
    Private m_Utils As Utils
    Private m_doc As IMxDocument
    Private m_map As IMap
    Private m_featureView As IFeatureView
    Private m_activeview As IActiveView
    Private m_app As IApplication
    Private m_mousecursor As MouseCursorClass

    Private m_hmsFunctions As HMSFunctions = New HMSFunctions
    Private m_utilsGen As ApUtilsGen = New ApUtilsGen

#Region "Variables"
    Private m_sMessage As String
    Private m_sTooltip As String
    Private m_sHelpFile As String
    Private m_lHelpContextId As Integer
    Private m_hmsConfig As HMSConfig
    Private m_helpFile As String
    Private m_helpTopic As String
#End Region

    Public ReadOnly Property Bitmap() As Int32 Implements ESRI.ArcGIS.SystemUI.ICommand.Bitmap
        Get

        End Get
    End Property

    Public ReadOnly Property Caption() As String Implements ESRI.ArcGIS.SystemUI.ICommand.Caption
        Get
            Return "Gage Thiessen Polygon"
        End Get
    End Property

    Public ReadOnly Property Category() As String Implements ESRI.ArcGIS.SystemUI.ICommand.Category
        Get
            Return "GeoHMS9"
        End Get
    End Property

    Public ReadOnly Property Checked() As Boolean Implements ESRI.ArcGIS.SystemUI.ICommand.Checked
        Get

        End Get
    End Property

    Public ReadOnly Property Enabled() As Boolean Implements ESRI.ArcGIS.SystemUI.ICommand.Enabled
        Get
            Return True
        End Get
    End Property

    Public ReadOnly Property HelpContextID() As Integer Implements ESRI.ArcGIS.SystemUI.ICommand.HelpContextID
        Get

        End Get
    End Property

    Public ReadOnly Property HelpFile() As String Implements ESRI.ArcGIS.SystemUI.ICommand.HelpFile
        Get
            Return m_helpFile
        End Get
    End Property

    Public ReadOnly Property Message() As String Implements ESRI.ArcGIS.SystemUI.ICommand.Message
        Get
            Return "Gage Thiessen Polygon"
        End Get
    End Property

    Public ReadOnly Property Name() As String Implements ESRI.ArcGIS.SystemUI.ICommand.Name
        Get
            Return "Gage Thiessen Polygon"
        End Get
    End Property

    ''' <summary>
    ''' Errors whose message equals the user-quit constant are swallowed silently, and any other
    ''' error is shown in an information box. The outer handler only catches failures raised while
    ''' reporting those errors.
    ''' </summary>
    Public Sub OnClick() Implements ESRI.ArcGIS.SystemUI.ICommand.OnClick
        Dim exitForm As Boolean
        Try
            Try
                '
                ' Make sure the document is saved
                exitForm = apProgMgr.pUtils.IsDocumentSaved(m_app, "Please save the ArcMap document before continuing.", Tooltip, False)
                If Not exitForm Then Exit Sub
                'check license
                Dim pAO As AoInitialize = New AoInitialize
                ' The command stops only when neither license is available, so either ArcInfo or
                ' ArcEditor is enough.
                If pAO.IsProductCodeAvailable(esriLicenseProductCode.esriLicenseProductCodeArcInfo) <> esriLicenseStatus.esriLicenseAvailable _
                    AndAlso pAO.IsProductCodeAvailable(esriLicenseProductCode.esriLicenseProductCodeArcEditor) <> esriLicenseStatus.esriLicenseAvailable Then
                    MsgBox("Arc Editor or Arc Info license is needed to run this function. Please update your license and try again!")
                    Exit Sub
                End If
                ' The map is cached as both IMap and IActiveView because GageThiessenWk refreshes
                ' m_activeview in its Finally block. That is why the map must be set here before
                ' the work runs.
                m_doc = DirectCast(m_app.Document, IMxDocument)
                m_map = m_doc.FocusMap
                m_activeview = m_map
                m_mousecursor = New MouseCursorClass
                m_mousecursor.SetCursor(2)
                ' Passing 0 means not silent, so GageThiessenWp shows the result message.
                GageThiessenWp(0)
            Catch ex As Exception
                If StrComp(ex.Message, ApConstant.User_Quit_Error_Number, CompareMethod.Text) <> 0 Then
                    MsgBox(ex.Message, vbInformation, Caption)
                End If
            Finally

            End Try
        Catch ex As Exception
            ShowMsg("ApCommand activation failure: " & ex.Message, vbExclamation, "Warning", False, -1L)
        End Try

    End Sub

    Public Sub OnCreate(ByVal hook As Object) Implements ESRI.ArcGIS.SystemUI.ICommand.OnCreate
        Try
            ' m_app is the only application reference that OnClick and GageThiessenWk use, so both
            ' depend on this cast having succeeded.
            m_app = CType(hook, IApplication)

            m_helpFile = helpFileName

            m_hmsConfig = New HMSConfig(Nothing, True, "hms")

            m_helpTopic = apProgMgr.GetFunctionParam(configNodeName(""), "GageThiessenPolygon", apProgMgr.GetResString(ApKeyConstants.AP_KEY_HELP_TOPIC), "")
            ' An empty config value falls back to the caption. The topic later becomes a help
            ' anchor with spaces turned into underscores, so "Gage Thiessen Polygon" becomes
            ' "Gage_Thiessen_Polygon".
            m_helpTopic = IIf(m_helpTopic = "", Caption, m_helpTopic)

        Catch ex As Exception
            ShowMsg("ApCommand creation failure: " & ex.Message, vbExclamation, "Warning", False, -1L)
        End Try

    End Sub

    Public ReadOnly Property Tooltip() As String Implements ESRI.ArcGIS.SystemUI.ICommand.Tooltip
        Get
            Return "Gage Thiessen Polygon"
        End Get
    End Property

    ''' <summary>
    ''' silent = 0 shows the string returned by GageThiessenWk, and any other value suppresses it.
    ''' Validation failures are thrown as exceptions and always reported by the Catch at the end.
    ''' </summary>
    Private Sub GageThiessenWp(ByVal silent As Integer)

        Try
            'make sure the template has been loaded
            If apProgMgr Is Nothing Then
                MsgBox("ApFramework9 is not loaded, load the framework and try again!")
                Exit Sub
            End If
            '
            Dim pFields As ApFields
            Dim pField As ApField
            Dim pLayers As ApLayers
            Dim pLayer As ApLayer
            Dim errMsg As String

            '
            '               get input layers gage points
            pLayers = New ApLayers
            ' The gage layer must already exist as a simple point layer with string fields NAME
            ' and HYDROID. The tag names "GagePoint" and "GagePoly" are what GageThiessenWk looks
            ' the layers up by, so they must match there.
            pLayer = pLayers.Create("GagePoint", True, ApLayerType.FeatureLayer, ApLayerCreation.ExistingLayer, Nothing, esriGeometryType.esriGeometryPoint, esriFeatureType.esriFTSimple, False, "", "", "", "", ApHas.No, ApHas.No, "", True)
            'just make sure the gage table is here
            pFields = pLayer.Fields
            pField = pFields.Create("NAME", ApFieldMustExist.MustExist, esriFieldType.esriFieldTypeString, Nothing, Nothing, 0, 0, Nothing, 1)
            pFields.Add(pField, pField.TagName)
            pField = pFields.Create("HYDROID", ApFieldMustExist.MustExist, esriFieldType.esriFieldTypeString, Nothing, Nothing, 0, 0, Nothing, 1)
            pFields.Add(pField, pField.TagName)
            pLayers.Add(pLayer, pLayer.TagName)

            ' The output is declared as a new simple polygon layer, and its NAME and FEATUREID
            ' string fields are created if missing.
            pLayer = pLayers.Create("GagePoly", False, ApLayerType.FeatureLayer, ApLayerCreation.NewLayer, Nothing, esriGeometryType.esriGeometryPolygon, esriFeatureType.esriFTSimple, False, "", "", "", "", ApHas.No, ApHas.No, "", True)
            pFields = pLayer.Fields
            pField = pFields.Create("NAME", ApFieldMustExist.CreateIfNotExist, esriFieldType.esriFieldTypeString, Nothing, Nothing, 0, 0, Nothing, 1)
            pFields.Add(pField, pField.TagName)
            pField = pFields.Create("FEATUREID", ApFieldMustExist.CreateIfNotExist, esriFieldType.esriFieldTypeString, Nothing, Nothing, 0, 0, Nothing, 1)
            pFields.Add(pField, pField.TagName)
            pLayers.Add(pLayer, pLayer.TagName)
            '
            Dim pDCollection As dCollection
            pDCollection = New dCollection
            '
            'get the necessary parameters for processing
            '
            Dim errString As String

            ' Each value is keyed by a framework resource string. These keys tell
            ' GetApLayersByCollection the dialog title, help link, data frame name and
            ' configuration file to use when it resolves the layers.
            With pDCollection
                .Add(Caption, apProgMgr.GetResString(ApKeyConstants.AP_KEY_TITLE))
                .Add(getAppPath & ApConfig.helpFileName & "::/GARNEMEX-GeoHMS4.2.htm#" & Replace(Trim(m_helpTopic), " ", "_"), apProgMgr.GetResString(ApKeyConstants.AP_KEY_HELP_FILE))
                .Add("", apProgMgr.GetResString(ApKeyConstants.AP_KEY_HELP_TOPIC))           '
                .Add(1, apProgMgr.GetResString(ApKeyConstants.AP_KEY_HMS_VERSION_NUMBER))
                .Add(m_map.Name, apProgMgr.GetResString(ApKeyConstants.AP_KEY_DATA_FRAME_NAME))
                .Add(ApConfig.configNodeName("BrinoDor.xml"), apProgMgr.GetResString(ApKeyConstants.AP_KEY_HMS_XML_CONFIG_FILE_NAME))

            End With

            '
            pDCollection = apProgMgr.GetApLayersByCollection(pLayers, pDCollection)
            ' The returned collection holds the resolved ApLayers at index 0 and, when resolution
            ' failed, an ApError at index 1.
            If pDCollection Is Nothing Then
                errMsg = "Problem with input themes.  Operation cancelled!"
                Dim err As New System.ApplicationException(errMsg)
                Throw err
            End If
            pLayers = CType(pDCollection.GetValue(0), ApLayers)
            If pLayers Is Nothing Then
                Dim Aperr As ApError = CType(pDCollection.GetValue(1), ApError)
                If Not Aperr Is Nothing Then
                    errMsg = "Problem with input themes.  Operation cancelled!"
                    'Ignore user cancel
                    If Aperr.Number <> ApConstant.User_Quit_Error_Number Then
                        errMsg = Aperr.toString & " " & errMsg
                        Dim err As New System.ApplicationException(errMsg)

                        Throw err
                    Else
                        Exit Sub
                    End If
                End If
            Else
                If pLayers.Count = 0 Then
                    errMsg = "Problem with input layers,Operation cancelled!"
                    Dim err As New System.ApplicationException(errMsg)
                    Throw err
                End If

                ' GageThiessenWk returns a success text as well as error texts. Any non-empty
                ' result is therefore shown when not silent, including the completion message.
                errString = GageThiessenWk(pLayers, Caption)
                If errString <> "" Then
                    If silent = 0 Then MsgBox(errString, vbInformation, Caption)
                    Exit Sub
                End If
            End If
        Catch ex As Exception
            MsgBox(ex.Message, vbInformation, "GageThiessenWp")
        End Try

    End Sub
    ''' <summary>
    ''' The geoprocessing command-line command is executed once before and once after the tool run.
    ''' The tool receives the full paths of the two tagged layers and the option "ALL". A maximum
    ''' result severity below 2 (no errors) yields the completion text; otherwise the tool's
    ''' messages are returned. Exceptions come back as their full ToString text instead of
    ''' propagating.
    ''' </summary>
    Public Function GageThiessenWk(ByVal apLayers As ApLayers, ByVal title As String) As String
        Dim workCursor As ICursor = Nothing
        Dim gagelayer As ApLayer
        Dim polyLayer As ApLayer
        Dim sMsg As String
        Try
            gagelayer = apLayers.GetApLayerByTagName("GagePoint")  'a TagName of pTarget
            polyLayer = apLayers.GetApLayerByTagName("GagePoly")  'a TagName of pTarget
            Dim cmdUID As UID = New UID
            cmdUID.Value = "esriGeoprocessingUI.GPCommandLineCmd"

            ' If Find returns Nothing, the Execute call throws. The Catch then turns that
            ' exception into the returned message.
            Dim commandItem As ICommandItem = m_app.Document.CommandBars.Find(cmdUID, False, False)

            commandItem.Execute()
            'define the parameter variant array
            Dim gpParams As IVariantArray
            gpParams = New VarArray

            ' Paths are joined as location\dataset\name; for example, location "Loc", dataset "Ds"
            ' and name "Gages" give "Loc\Ds\Gages".
            gpParams.Add(gagelayer.TargetLocation & "\" & gagelayer.TargetDatasets & "\" & gagelayer.Name)
            gpParams.Add(polyLayer.TargetLocation & "\" & polyLayer.TargetDatasets & "\" & polyLayer.Name)
            gpParams.Add("ALL")

            Dim gp As ESRI.ArcGIS.Geoprocessing.GeoProcessor
            Dim geoProcRes As ESRI.ArcGIS.Geoprocessing.IGeoProcessorResult
            m_mousecursor.SetCursor(2)
            gp = New ESRI.ArcGIS.Geoprocessing.GeoProcessor
            geoProcRes = gp.Execute("CreateThiessenPolygons_archydro", gpParams, Nothing)
            commandItem.Execute()
            ' Geoprocessing severities are 0 for messages, 1 for warnings and 2 for errors, so
            ' warnings alone still count as success.
            If (geoProcRes.MaxSeverity < 2) Then
                sMsg = ""
            Else
                sMsg = HMSConfig.ReturnGPMessages(geoProcRes)
            End If
            If sMsg = "" Then
                Return "Gage polygon processing successfully completed!"
            Else
                Return sMsg
            End If
        Catch ex As Exception
            Return ex.ToString
        Finally
            If Not workCursor Is Nothing Then
                ReleaseComObject(workCursor)
                workCursor = Nothing
            End If
            ' These steps run on success and failure alike. The refresh relies on m_activeview,
            ' which OnClick sets.
            m_activeview.Refresh()
            apProgMgr.pUtils.try2RemoveTempFiles("", "")
        End Try

    End Function
End Class
