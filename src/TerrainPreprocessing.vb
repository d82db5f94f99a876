' Provides an ArcMap command that has the user pick a DEM raster layer and a preprocessing method,
' runs the matching geoprocessing tool with a stream threshold, and reports the outcome. OnCreate
' must run first: it keeps the application hook and reads the help file and help topic. OnClick
' then checks that the document is saved, stores the document, focus map and active view in
' fields, asks for confirmation, and calls TerrainPreprocessingWp. That method gathers the input
' layer through the apProgMgr dialog and passes it to TerrainPreprocessingWk.
' TerrainPreprocessingWk reads the method list and threshold from the configuration, shows the
' shared TerrainMethodForm, runs the tool and returns a message that TerrainPreprocessingWp
' displays.
Option Strict Off
Option Explicit On

Imports System
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Catalog
Imports ESRI.ArcGIS.CatalogUI
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.CartoUI
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.DataSourcesFile
Imports ESRI.ArcGIS.DataSourcesGDB

<ComClass("2248b800-fc4e-43f6-a7f8-f63cf238de22", "7dbf4a09-647a-4aff-9932-eee3600c16cc", "a2a175f5-92a3-4322-8942-83a34af74ff2"), _
System.Runtime.InteropServices.ProgId("QuareVik.TerrainPreprocessing")> _
Public Class TerrainPreprocessing
    Implements ESRI.ArcGIS.SystemUI.ICommand

    ''' <summary>
    ''' Set in OnCreate from apConfig.helpFileName and returned unchanged by HelpFile.
    ''' </summary>
    Private m_helpFile As String
    ''' <summary>
    ''' Help topic handed to the layer dialog; falls back to Caption when the configuration gives
    ''' none.
    ''' </summary>
    Private m_helpTopic As String

    'Required member variables
    Dim m_hmsFunctions As HMSFunctions = New HMSFunctions
    Dim m_utilsGen As ApFramework9.ApUtilsGen = New ApFramework9.ApUtilsGenClass
    Private m_app As ESRI.ArcGIS.Framework.IApplication 'The application variable which has to be dimensioned and set in the OnCreate event procedure
    ''' <summary>
    ''' m_doc, m_map and m_activeview are filled only in OnClick, so TerrainPreprocessingWk relies
    ''' on OnClick having run before it.
    ''' </summary>
    Private m_doc As IMxDocument
    Private m_map As IMap
    Private m_activeview As IActiveView 'To store the active view
    Private m_Workspace As IWorkspace
    Private m_mousecursor As MouseCursor
    Private m_hmsConfig As HMSConfig

    Public Sub New()
        MyBase.New()
    End Sub

#Region "ESRI.ArcGIS.SystemUI.ICommand Members"

    ReadOnly Property Bitmap() As Integer Implements ESRI.ArcGIS.SystemUI.ICommand.Bitmap
        Get
            Bitmap = 0
        End Get
    End Property

    ReadOnly Property Caption() As String Implements ESRI.ArcGIS.SystemUI.ICommand.Caption
        Get
            Caption = "Terrain Preprocessing"
        End Get
    End Property

    ReadOnly Property Category() As String Implements ESRI.ArcGIS.SystemUI.ICommand.Category
        Get
            ' Category groups the command with others of the same category in the framework's
            ' customize list.
            Category = "GeoHMS9"
        End Get
    End Property

    ReadOnly Property Checked() As Boolean Implements ESRI.ArcGIS.SystemUI.ICommand.Checked
        Get
            Checked = False
        End Get
    End Property

    ReadOnly Property Enabled() As Boolean Implements ESRI.ArcGIS.SystemUI.ICommand.Enabled
        Get
            Enabled = True
        End Get
    End Property

    ReadOnly Property HelpContextID() As Integer Implements ESRI.ArcGIS.SystemUI.ICommand.HelpContextID
        Get
            HelpContextID = 0
        End Get
    End Property

    ReadOnly Property HelpFile() As String Implements ESRI.ArcGIS.SystemUI.ICommand.HelpFile
        Get
            HelpFile = m_helpFile
        End Get
    End Property

    ReadOnly Property Message() As String Implements ESRI.ArcGIS.SystemUI.ICommand.Message
        Get
            Message = "Terrain Preprocessing"
        End Get
    End Property

    ReadOnly Property Name() As String Implements ESRI.ArcGIS.SystemUI.ICommand.Name
        Get
            Name = "Terrain Preprocessing"
        End Get
    End Property

    Public Sub OnClick() Implements ESRI.ArcGIS.SystemUI.ICommand.OnClick
        Try
            Try
                Dim bDocStatus As Boolean
                ' When the check reports the document as unsaved, the command stops before reading
                ' any map state.
                bDocStatus = apProgMgr.pUtils.IsDocumentSaved(m_app, "Please save the ArcMap document before continuing.", Tooltip, False)
                If Not bDocStatus Then Exit Sub
                m_doc = m_app.Document
                m_map = m_doc.FocusMap
                ' The map object also implements IActiveView, so the Finally block in
                ' TerrainPreprocessingWk can redraw the map through this field.
                m_activeview = m_map
                m_mousecursor = New MouseCursor
                m_mousecursor.SetCursor(2)
                Dim msg As String
                msg = "You are about a run a model that may take long time to complete." & vbCrLf
                msg = msg & "Please wait for the notification message after the model run is completed." & vbCrLf
                msg = msg & "Do you want to continue?"
                If MsgBox(msg, MsgBoxStyle.YesNo, Caption) = MsgBoxResult.No Then Exit Sub
                ' An argument of 0 makes TerrainPreprocessingWp show the result message box.
                TerrainPreprocessingWp(0)
            Catch ex As Exception
                ' StrComp returns 0 only when the message text equals the user-quit error number.
                ' Every other exception message is therefore shown, and a user quit stays silent.
                If StrComp(ex.Message, ApConstant.User_Quit_Error_Number, CompareMethod.Text) Then MsgBox(ex.Message, MsgBoxStyle.Information, Caption)
            End Try
        Catch ex As Exception
            ShowMsg("ApCommand activation failure: " & ex.Message, MsgBoxStyle.Exclamation)
        End Try
    End Sub

    Public Sub OnCreate(ByVal hook As Object) Implements ESRI.ArcGIS.SystemUI.ICommand.OnCreate
        Try
            m_app = hook
            m_helpFile = apConfig.helpFileName
            m_hmsConfig = New HMSConfig(Nothing, True, "hms")
            m_helpTopic = apProgMgr.GetFunctionParam(apConfig.configNodeName(""), "TerrainPrepro", apProgMgr.GetResString(ApFramework9.ApKeyConstants.apKeyHelpTopic), "")
            ' An empty topic from the configuration becomes Caption, that is "Terrain
            ' Preprocessing".
            m_helpTopic = IIf(m_helpTopic = "", Caption, m_helpTopic)
        Catch ex As Exception
            ShowMsg("ApCommand creation failure: " & ex.Message, MsgBoxStyle.Exclamation)
            Exit Sub
        End Try
    End Sub
#End Region

    Public ReadOnly Property Tooltip() As String Implements ESRI.ArcGIS.SystemUI.ICommand.Tooltip
        Get
            Tooltip = "Terrain Preprocessing"
        End Get
    End Property

    Private Sub TerrainPreprocessingWp(ByVal silent As Integer)
        Dim apLayers As ApFramework9.ApLayers
        Dim apLayer As ApFramework9.ApLayer
        Dim colDialog As ApFramework9.dCollection
        Dim apError As ApFramework9.ApError
        Dim resp As String
        Try
            If apProgMgr Is Nothing Then
                MsgBox("ApFramework9 is not loaded, load the framework and try again!")
                Exit Sub
            End If

            apLayers = New ApFramework9.ApLayersClass
            ' The tag "DEM" is the key TerrainPreprocessingWk later passes to GetApLayerByTagName,
            ' so the two strings must stay identical.
            apLayer = apLayers.Create("DEM", True, ApFramework9.ApLayerType.apLtRaster)

            'Add the input grid layer to the apLayers 
            apLayers.Add(apLayer, apLayer.TagName)

            'load the input layer to the DIALOG object 
            colDialog = New ApFramework9.dCollectionClass
            ' Each dialog option is stored under the resource string that apProgMgr returns for
            ' its key constant.
            colDialog.Add(Caption, apProgMgr.GetResString(ApFramework9.ApKeyConstants.apKeyTitle))
            colDialog.Add(apConfigBasic.getAppPath & apConfig.helpFileName, apProgMgr.GetResString(ApFramework9.ApKeyConstants.apKeyHelpFile))
            colDialog.Add(m_helpTopic, apProgMgr.GetResString(ApFramework9.ApKeyConstants.apKeyHelpTopic))
            colDialog.Add(1, apProgMgr.GetResString(ApFramework9.ApKeyConstants.apKey_requireAllFields))
            colDialog.Add(m_map.Name, apProgMgr.GetResString(ApFramework9.ApKeyConstants.apKeyMapName))
            colDialog.Add(apConfig.configNodeName("BrinoDor.xml"), apProgMgr.GetResString(ApFramework9.ApKeyConstants.apKeyConfigFileName))

            'Get the input layer collection from DIALOG object, 
            '    collection will be passed back for autofill or nothing will be returned if failure or user cancels 
            colDialog = apProgMgr.GetApLayersByCollection(apLayers, colDialog)
            Dim errString As String = "Problem with input themes.  Operation cancelled!"
            If colDialog Is Nothing Then Throw New System.ApplicationException(errString)
            ' Results are read back with CStr of the key constant, which gives its numeric text,
            ' not the resource string used for the options above.
            apLayers = colDialog.GetValue(CStr(ApFramework9.ApKeyConstants.apKeyLayers))
            ' If no layer collection and no error object come back, every branch is skipped, so
            ' nothing runs and no message appears. An error whose number is the user-quit constant
            ' also exits quietly.
            If apLayers Is Nothing Then
                apError = colDialog.GetValue(CStr(ApFramework9.ApKeyConstants.apKeyError))
                If Not apError Is Nothing Then
                    errString = "Problem with input themes.  Operation cancelled!"
                    If apError.Number <> ApConstant.User_Quit_Error_Number Then
                        errString = apError.toString() & " " & errString
                        Throw New System.ApplicationException(errString)
                    Else
                        Exit Sub
                    End If

                End If
            Else
                ' An empty collection is treated as a failure rather than a cancel.
                If apLayers.Count = 0 Then
                    errString = "Problem with input layers,Operation cancelled!"
                    Throw New System.ApplicationException(errString)
                Else
                    'Okay to work with the layers
                    resp = TerrainPreprocessingWk(apLayers, Caption)
                    ' When the method dialog is cancelled, TerrainPreprocessingWk leaves its
                    ' result unset. VB compares Nothing as equal to "", so no box appears.
                    If resp <> "" AndAlso silent = 0 Then MsgBox(resp, MsgBoxStyle.Information, Caption)
                End If
            End If
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Information, "TerrainPreprocessingWp")
            Exit Sub
        End Try
    End Sub

    ''' <summary>
    ''' Returns a message for display instead of throwing: the success text, the geoprocessor's
    ''' messages, an exception's text, or Nothing when the method dialog closes without OK. It needs
    ''' m_app from OnCreate, and m_mousecursor and m_activeview from OnClick, already set.
    ''' </summary>
    Public Function TerrainPreprocessingWk(ByVal apLayers As ApFramework9.ApLayers, ByVal title As String) As String
        Dim LayerDEM As ApFramework9.ApLayer
        Dim inRaster As IRasterLayer
        Dim command As ESRI.ArcGIS.Framework.ICommandItem
        Dim inputData As IDataset
        Dim resp As String
        Dim geoProcessor As ESRI.ArcGIS.Geoprocessing.GeoProcessor
        Dim gpResult As ESRI.ArcGIS.Geoprocessing.IGeoProcessorResult
        Dim i As Integer
        Dim node As MSXML2.IXMLDOMNode
        Dim hash As Hashtable
        Dim paramNode As MSXML2.IXMLDOMNode
        Dim gpString As String
        Dim gpVariant As ESRI.ArcGIS.esriSystem.IVariantArray
        Dim streamDefinitionParam As String
        Dim dlg As TerrainPreProSelection
        Dim uid As ESRI.ArcGIS.esriSystem.UID
        Dim workspace As IWorkspace
        Try
            LayerDEM = apLayers.GetApLayerByTagName("DEM")
            inRaster = LayerDEM.pLayer
            ' The threshold falls back to 5000 both when the setting is empty and when it is not
            ' numeric. For example, "abc" becomes 5000 while "2500" is kept.
            streamDefinitionParam = apProgMgr.GetFunctionParam(apConfig.configNodeName(""), "StreamDefinition", "ThresholdNumCells", "")
            streamDefinitionParam = IIf(streamDefinitionParam = "", 5000, streamDefinitionParam)
            streamDefinitionParam = IIf(IsNumeric(streamDefinitionParam), streamDefinitionParam, 5000)

            hash = New Hashtable

            paramNode = apProgMgr.GetFunctionParamNode(apConfig.configNodeName(""), "TerrainPrepro", "PreproMethods", "")

            ' Each child node must carry the method's display text as its first attribute and the
            ' tool name as its second. A repeated display text makes Hashtable.Add throw, and the
            ' catch below returns that as the message.
            For i = 0 To paramNode.childNodes.length - 1
                node = paramNode.childNodes.item(i)
                hash.Add(node.attributes.item(0).text, node.attributes.item(1).text)
            Next i

            ' TerrainMethodForm is shared beyond this class, so any earlier instance is closed
            ' before a new one replaces it.
            If Not TerrainMethodForm Is Nothing Then TerrainMethodForm.Close()
            dlg = New TerrainPreProSelection
            dlg.m_hash = hash
            dlg.txtCells.Text = streamDefinitionParam
            TerrainMethodForm = dlg
            ' ShowDialog blocks until the form closes; bOK then tells whether the user confirmed.
            TerrainMethodForm.ShowDialog()

            If TerrainMethodForm Is Nothing Then
                Exit Function
            ElseIf TerrainMethodForm.bOK = False Then
                Exit Function
            Else
                ' The selected method text is looked up as a hash key to get the tool name passed
                ' to Execute.
                gpString = hash.Item(TerrainMethodForm.cboMethods.Text)
            End If

            ' The raster layer is used as its IDataset to build the input path. A workspace path
            ' of C:\data and a dataset name of dem give C:\data\dem.
            inputData = inRaster
            workspace = inputData.Workspace

            uid = New ESRI.ArcGIS.esriSystem.UIDClass
            uid.Value = "esriGeoprocessingUI.GPCommandLineCmd"

            ' The command-line command is found by its UID and executed once before and once after
            ' the run.
            command = m_app.Document.CommandBars.Find(uid, False, False)

            command.Execute()
            geoProcessor = New ESRI.ArcGIS.Geoprocessing.GeoProcessor
            gpVariant = New ESRI.ArcGIS.esriSystem.VarArray
            gpVariant.Add(System.IO.Path.Combine(workspace.PathName, inputData.Name))
            ' The tool gets two parameters in this order: the input raster path, then the
            ' threshold as typed in the dialog, which may differ from the configured value.
            gpVariant.Add(TerrainMethodForm.txtCells.Text)

            m_mousecursor.SetCursor(2)
            m_app.StatusBar.Message(0) = "Running the model " & gpString & "..."
            gpResult = geoProcessor.Execute(gpString, gpVariant, Nothing)

            command.Execute()

            ' Geoprocessing severities are 0 for messages, 1 for warnings and 2 for errors. A run
            ' with only warnings therefore counts as success, and messages are collected only on
            ' errors.
            If gpResult.MaxSeverity < 2 Then resp = "" Else resp = HMSConfig.ReturnGPMessages(gpResult)
            If resp = "" Then
                TerrainPreprocessingWk = "Terrain preprocessing successfully completed!"
            Else
                TerrainPreprocessingWk = resp
            End If
        Catch ex As Exception
            ' The full exception text becomes the result, so TerrainPreprocessingWp shows it in
            ' its information box rather than reaching its own catch.
            TerrainPreprocessingWk = ex.ToString
        Finally
            ' Finally also runs on the early Exit Function paths, so the map is redrawn even when
            ' the method dialog is cancelled.
            m_activeview.Refresh()
        End Try
    End Function

End Class
