' An ArcMap command that exports the "Subbasin" and "River" layers to shapefiles in the map's data
' folder. OnClick requires a saved document, binds the focus map and view, and calls
' ExportShapeFilesWp. That method builds a two-layer ApLayers request and a dCollection of
' settings keyed by framework resource strings. It passes both to
' apProgMgr.GetApLayersByCollection and checks the returned layers or ApError. ExportShapeFilesWk
' then builds the input paths and the output folder and runs "FeatureClassToShapefile_conversion".
' It returns a message string that ExportShapeFilesWp shows only when silent is 0.
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.SystemUI
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.esriSystem
Imports ApFramework9
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.Geometry
Imports System.Runtime.InteropServices

<ProgId("QuareVik.ExportShapeFiles"), ComClass("eb3ec6df-7c65-4712-bbde-430804e920f2", "ee5aa81a-9828-40f4-8b20-0af4356050f9", "5f9e3335-08e4-496e-af14-7acd40ff8f30")> _
Public Class ExportShapeFiles
    Implements ESRI.ArcGIS.SystemUI.ICommand
    ''' <summary>
    ''' m_map and m_activeview are assigned in OnClick, and ExportShapeFilesWk reads both, so it
    ''' depends on OnClick having run first.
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
            Return Nothing
        End Get
    End Property
    Public ReadOnly Property Caption() As String Implements ESRI.ArcGIS.SystemUI.ICommand.Caption
        Get
            Return "Background Shape File"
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
            Return "Background Shape File"
        End Get
    End Property
    Public ReadOnly Property Name() As String Implements ESRI.ArcGIS.SystemUI.ICommand.Name
        Get
            Return "Background Shape File"
        End Get
    End Property

    Public Sub OnClick() Implements ESRI.ArcGIS.SystemUI.ICommand.OnClick
        Try
            Try
                ' Leaving here happens before any field changes, so an unsaved document leaves the
                ' command untouched.
                If Not (apProgMgr.pUtils.IsDocumentSaved(m_app, "Please save the ArcMap document before continuing.", Me.Tooltip)) Then Exit Sub
                m_doc = CType(m_app.Document, IMxDocument)
                m_map = m_doc.FocusMap
                m_activeview = CType(m_map, IActiveView)
                m_mousecursor = New MouseCursorClass
                m_mousecursor.SetCursor(2)
                Call ExportShapeFilesWp(0)
            Catch ex As Exception
                ' An exception whose message equals the user-quit number text is taken as a
                ' cancellation and is not displayed.
                If StrComp(ex.Message, CStr(ApConstant.User_Quit_Error_Number), vbTextCompare) <> 0 Then MsgBox(ex.Message, MsgBoxStyle.Information, Me.Caption)
            Finally

            End Try
        Catch exc As Exception
            ShowMsg("ApCommand activation failure: " & exc.Message, MsgBoxStyle.Exclamation, "Warning", False, -1L)
        End Try
    End Sub

    Public Sub OnCreate(ByVal hook As Object) Implements ESRI.ArcGIS.SystemUI.ICommand.OnCreate
        Try
            m_app = CType(hook, IApplication)
            m_helpFile = helpFileName
            ' Unlike OnClick, the HMSConfig here is created once, when the command is created.
            m_hmsConfig = New HMSConfig(Nothing, True, "hms")
            m_helpTopic = apProgMgr.GetFunctionParam(configNodeName(""), "ExportShapeFiles", apProgMgr.GetResString(ApKeyConstants.AP_FNPREFIX))
            m_helpTopic = IIf(m_helpTopic = "", Caption, m_helpTopic)
            ' Whatever the lookup returned, the topic ends up as "Background Map".
            ' ExportShapeFilesWp turns this into the help anchor "Background_Map".
            m_helpTopic = "Background Map"
        Catch exc As Exception
            ShowMsg("ApCommand creation failure: " & exc.Message, MsgBoxStyle.Exclamation, "Warning", False, -1L)
        End Try
    End Sub

    Public ReadOnly Property Tooltip() As String Implements ESRI.ArcGIS.SystemUI.ICommand.Tooltip
        Get
            Return "Export Shape Files"
        End Get
    End Property
    Private Sub ExportShapeFilesWp(ByVal silent As Integer)
        Try
            ' Every later step calls apProgMgr, so the run stops with a notice when it is not
            ' available.
            If apProgMgr Is Nothing Then
                MsgBox("ApFramework9 is not loaded, load the framework and try again!")
                Exit Sub
            End If
            ' Each layer is keyed by its own TagName, which is what lets ExportShapeFilesWk fetch
            ' them back by "Subbasin" and "River".
            Dim layerSet As New ApLayers
            Dim newLayer As ApLayer = layerSet.Create("Subbasin", True)
            layerSet.Add(newLayer, newLayer.TagName)
            newLayer = layerSet.Create("River", True)
            layerSet.Add(newLayer, newLayer.TagName)
            '
            Dim inputThemes As dCollection = New dCollection
            inputThemes.Add(Me.Caption, apProgMgr.GetResString(ApKeyConstants.AP_FNMENU))
            ' The help location is the application path, the help file name, "::/BrinoDor4.2.htm#"
            ' and the topic with spaces turned into underscores. For example, "Background Map"
            ' becomes "#Background_Map".
            inputThemes.Add(ApConfigBasic.getAppPath & helpFileName & "::/BrinoDor4.2.htm#" & Replace(Trim(Me.m_helpTopic), " ", "_"), apProgMgr.GetResString(ApKeyConstants.AP_FNHELPFILENAME))
            inputThemes.Add("", apProgMgr.GetResString(ApKeyConstants.AP_FNPREFIX))

            ' The dialog mode is added as an Object to match what the dCollection entry takes.
            Dim dialogMode As Object = 1
            inputThemes.Add(dialogMode, apProgMgr.GetResString(ApKeyConstants.AP_FNSUFFIX))
            Dim configFile As String

            With m_map
                ' The map name is stored under the result-name key, which is the same name
                ' ExportShapeFilesWk later uses to look up the output folder.
                inputThemes.Add(.Name, apProgMgr.GetResString(ApKeyConstants.AP_FNRESULTNAME))
            End With

            configFile = "BrinoDor.xml"
            inputThemes.Add(ApConfig.configNodeName(configFile), apProgMgr.GetResString(ApKeyConstants.AP_FNRESULTFOLDER))

            ' The settings collection is replaced by the framework's reply. A Nothing reply is
            ' turned into an exception that the Catch below displays.
            inputThemes = apProgMgr.GetApLayersByCollection(layerSet, inputThemes)
            If (inputThemes Is Nothing) Then
                Dim msg As String = "Problem with input themes." & "  Operation cancelled!"
                Dim excepError As New ApplicationException(msg)
                Throw excepError
            End If


            ' In the reply, item 0 holds the resolved layers, and item 1 holds an ApError used
            ' when item 0 is Nothing.
            Dim layers As ApLayers = inputThemes.GetValue(0)
            Dim apError As ApError

            If (layers Is Nothing) Then
                apError = inputThemes.GetValue(1)
                If Not (apError Is Nothing) Then
                    Dim msg As String = "Problem with input themes." & "  Operation cancelled!"
                    ' A user-quit error ends the run silently. Any other error is thrown with its
                    ' own text placed before the cancel notice. When both layers and error are
                    ' Nothing, the method simply ends with nothing shown.
                    If (apError.Number <> ApConstant.User_Quit_Error_Number) Then
                        msg = apError.toString & " " & msg
                        Dim excepError As New ApplicationException(msg)
                        Throw excepError
                    Else
                        Exit Sub
                    End If
                End If
            Else
                ' An empty layer set is rejected before any geoprocessing starts.
                If (layers.Count = 0) Then
                    Dim msg As String = "Problem with input layers,Operation cancelled!"
                    Dim excepError As New ApplicationException(msg)
                    Throw excepError
                End If

                Dim resultMsg As String = ExportShapeFilesWk(layers, Me.Caption)
                ' ExportShapeFilesWk gives back success text, tool messages or exception text, and
                ' the message box appears only for a non-empty result and silent = 0.
                If (resultMsg <> "" AndAlso silent = 0) Then MsgBox(resultMsg, MsgBoxStyle.Information, Me.Caption)
            End If
        Catch ex As Exception
            MsgBox(ex.Message, vbInformation, "ExportShapeFilesWp")
        End Try
    End Sub


    ''' <summary>
    ''' Errors come back as the returned message rather than being thrown, so callers must read the
    ''' string to tell success from failure.
    ''' </summary>
    Public Function ExportShapeFilesWk(ByVal apLayers As ApLayers, ByVal title As String) As String
        Dim msgs As String
        Try
            Dim catchmentLayer As ApLayer = apLayers.GetApLayerByTagName("Subbasin")
            Dim streamLayer As ApLayer = apLayers.GetApLayerByTagName("River")

            Dim targetFolderName As String = apProgMgr.GetRasterLocation(ApConfig.configNodeName, m_map.Name)
            ' A trailing backslash is added only when missing, so "D:\work" becomes "D:\work\" and
            ' "D:\work\" is left unchanged.
            targetFolderName = IIf(Right(targetFolderName, 1) = "\", targetFolderName, targetFolderName & "\")

            Dim parameters As New ESRI.ArcGIS.esriSystem.VarArrayClass
            ' Both inputs go in one string separated by ";" as a multi-value parameter, each one
            ' built as location\datasets\name. For example, two layers give "L1\D1\N1;L2\D2\N2".
            parameters.Add(catchmentLayer.TargetLocation & "\" & catchmentLayer.TargetDatasets & "\" & catchmentLayer.Name & ";" & streamLayer.TargetLocation & "\" & streamLayer.TargetDatasets & "\" & streamLayer.Name)
            parameters.Add(targetFolderName)

            Dim gp As New GeoProcessor
            Dim gpResult As IGeoProcessorResult = gp.Execute("FeatureClassToShapefile_conversion", parameters, Nothing)

            ' A maximum severity below 2 means no errors, so warnings alone are ignored and the
            ' success text is returned.
            If (gpResult.MaxSeverity < 2) Then
                msgs = ""
            Else
                msgs = HMSConfig.ReturnGPMessages(gpResult)
            End If
            If msgs = "" Then
                ExportShapeFilesWk = "Subbasin and River shape files successfully created!"
            Else
                ExportShapeFilesWk = msgs
            End If

        Catch ex As Exception
            ' ex.ToString includes the exception type and stack trace, not only the message.
            ExportShapeFilesWk = ex.ToString
        Finally
            ' The Finally block runs on success and on failure alike, so the view is redrawn and
            ' temporary files are cleared after every attempt.
            m_activeview.Refresh()
            apProgMgr.pUtils.try2RemoveTempFiles()
        End Try
    End Function

End Class
