' Runs an ArcMap command that intersects a parameter polygon layer with a subbasin layer through
' the "IntersectAreas_archydro" geoprocessing tool and writes the result to a new layer. OnCreate
' must run first: it stores the application hook and the help topic. OnClick then makes sure the
' document is saved, caches the document, map and active view, and calls IntersectPolygonsWp.
' IntersectPolygonsWp describes the three layers by tag name and lets ApFramework9 resolve them.
' It then passes the resolved layers to IntersectPolygonsWk, which returns a status string instead
' of throwing.
Imports System.Runtime.InteropServices
Imports ESRI.ArcGIS
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.GeoDatabaseUI
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.DataSourcesGDB
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.SpatialAnalyst
Imports ESRI.ArcGIS.Geoprocessing
Imports ApFramework9

<ComClass("ff50f656-7811-4b12-a5a4-98b17cba77b2", "ac0183f8-09da-4ca3-a5c7-13cc6dadc950", "6e63e7bc-e86d-44e7-9409-3e5e10765826"), _
ProgId("QuareVik.IntersectPolygons")> _
Public Class IntersectPolygons
    Implements ESRI.ArcGIS.SystemUI.ICommand
    'member variables
    Private m_app As IApplication
    ''' <summary>
    ''' The document, map and active view are set in OnClick; IntersectPolygonsWp reads the map name
    ''' and IntersectPolygonsWk refreshes the view, so both depend on OnClick having run.
    ''' </summary>
    Private m_doc As IMxDocument
    Private m_map As IMap
    Private m_activeview As IActiveView
    Private m_mousecursor As IMouseCursor
    Private m_pGPTool As IGPTool
    Private m_hmsFunctions As New HMSFunctions
    Private m_hmsConfig As HMSConfig
    Private m_utilsGen As New ApFramework9.ApUtilsGenClass
    Private m_helpFile As String
    Private m_helpTopic As String

#Region " define properties "
    ''' <summary>
    ''' The getter is empty, so it returns the default 0.
    ''' </summary>
    Public ReadOnly Property Bitmap() As Integer Implements ESRI.ArcGIS.SystemUI.ICommand.Bitmap
        Get
        End Get
    End Property

    Public ReadOnly Property Caption() As String Implements ESRI.ArcGIS.SystemUI.ICommand.Caption
        Get
            Return "Intersect Polygon Layers"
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

    ''' <summary>
    ''' The command is always enabled; whether ApFramework9 is loaded is checked only at click time,
    ''' in IntersectPolygonsWp.
    ''' </summary>
    Public ReadOnly Property Enabled() As Boolean Implements ESRI.ArcGIS.SystemUI.ICommand.Enabled
        Get
            Return True
        End Get
    End Property

    ''' <summary>
    ''' The getter is empty, so it returns 0; the looked-up m_helpTopic reaches the framework only
    ''' through the collection built in IntersectPolygonsWp.
    ''' </summary>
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
            Return "Intersect Polygon Layers"
        End Get
    End Property

    Public ReadOnly Property Name() As String Implements ESRI.ArcGIS.SystemUI.ICommand.Name
        Get
            Return "Intersect Polygon Layers"

        End Get
    End Property

    Public Sub OnClick() Implements ESRI.ArcGIS.SystemUI.ICommand.OnClick
        Try
            Dim isSaved As Boolean
            Try
                ' If the user leaves the document unsaved, the sub exits before any map state is
                ' read or changed.
                isSaved = ApConfig.apProgMgr.pUtils.IsDocumentSaved(m_app, _
                "Please save the ArcMap document before continuing.", Tooltip, False)
                If Not isSaved Then Exit Sub
                m_doc = m_app.Document
                m_map = m_doc.FocusMap
                m_activeview = m_map
                m_mousecursor = New MouseCursor
                m_mousecursor.SetCursor(2)
                ' False converts to 0 for the Integer parameter, so silent is 0 and the final
                ' status message is shown.
                IntersectPolygonsWp(False)

            Catch ex As Exception
                ' An exception whose message equals the user-quit error number is swallowed, so
                ' cancelling shows no dialog; any other message is shown.
                If StrComp(ex.Message, ApConstant.User_Quit_Error_Number, CompareMethod.Text) <> 0 Then
                    MsgBox(ex.Message, MsgBoxStyle.Information, Caption)
                End If
            Finally

            End Try

        Catch ex As Exception
            ApConfigBasic.ShowMsg("ApCommand activation failure: " & ex.Message, MsgBoxStyle.Exclamation, "Warning", False, -1)
        End Try
    End Sub

    Public Sub OnCreate(ByVal hook As Object) Implements ESRI.ArcGIS.SystemUI.ICommand.OnCreate
        Try
            m_app = hook
            'Assign Help File for this tool
            m_helpFile = ApConfig.helpFileName
            'initialize hms config
            m_hmsConfig = New HMSConfig(Nothing, True, "hms")

            ' Looks up the help context id configured for "IntersectPolygonLayers", defaulting to
            ' an empty string when none is set.
            m_helpTopic = ApConfig.apProgMgr.GetFunctionParam(ApConfig.configNodeName(""), "IntersectPolygonLayers", _
                ApConfig.apProgMgr.GetResString(ApKeyConstants.ApParam_HelpContextID), "") 'context id
            ' With no configured id, the topic falls back to the caption "Intersect Polygon
            ' Layers"; IIf evaluates both branches, which is harmless here.
            m_helpTopic = IIf(m_helpTopic = "", Caption, m_helpTopic) 'if help context id isn't found use the caption

        Catch ex As Exception
            ApConfigBasic.ShowMsg("ApCommand creation failure: " & ex.Message, MsgBoxStyle.Exclamation, "Warning", False, -1)
        End Try
    End Sub

    Public ReadOnly Property Tooltip() As String Implements ESRI.ArcGIS.SystemUI.ICommand.Tooltip
        Get
            Return "Intersect Polygon Layers"
        End Get
    End Property

#End Region

    ''' <summary>
    ''' The silent argument only decides whether the final status is shown in a message box; it does
    ''' not change the Silent value given to the framework.
    ''' </summary>
    Private Sub IntersectPolygonsWp(ByVal silent As Integer)
        Try
            'test if the framework is loaded
            If ApConfig.apProgMgr Is Nothing Then
                MsgBox("ApFramework9 is not loaded, load the framework and try again!")
                Exit Sub
            End If
            Dim pTheme As ApFramework9.ApLayer
            Dim pThemes As ApFramework9.ApLayers
            Dim pField As ApFramework9.ApField
            Dim pFields As ApFramework9.ApFields

            pThemes = New ApFramework9.ApLayers
            ' The tag names "ParamLayer", "Subbasin" and "IntersectPoly" are the keys
            ' IntersectPolygonsWk uses to find the layers, so they must stay identical in both
            ' methods.
            pTheme = pThemes.Create("ParamLayer", True)
            pThemes.Add(pTheme, pTheme.TagName)
            pFields = pTheme.Fields
            'Create Ap Field instance for HydroID field present in parameter layer
            pField = pFields.Create("HYDROID", _
                    ApFramework9.ApFieldMustExist.apFieldExistMustAdd, esriFieldType.esriFieldTypeString, Nothing, Nothing, 0, 0, Nothing, 1)
            pFields.Add(pField, pField.TagName)

            pTheme = pThemes.Create("Subbasin", True)
            pFields = pTheme.Fields
            'Create Ap Field instance for HydroID field present in subbasin layer
            pField = pFields.Create("HYDROID", _
                    ApFramework9.ApFieldMustExist.apFieldExistMustAdd, esriFieldType.esriFieldTypeString, Nothing, Nothing, 0, 0, Nothing, 1)
            pFields.Add(pField, pField.TagName)

            pThemes.Add(pTheme, pTheme.TagName)


            ' Unlike the two input layers, the output layer is marked for new creation and has no
            ' field requirements.
            pTheme = pThemes.Create("IntersectPoly", False, , ApFramework9.ApLayerCreation.apLayerCreationNew)
            pThemes.Add(pTheme, pTheme.TagName)


            ' The collection carries the parameters that go with the layer descriptions: help
            ' title, file and context id, a Silent flag fixed at 1, the map name and the config
            ' file.
            Dim pApColl As ApFramework9.dCollection
            pApColl = New ApFramework9.dCollection
            pApColl.Add(Caption, _
            ApConfig.apProgMgr.GetResString(ApKeyConstants.ApParam_HelpTitle))

            pApColl.Add(ApConfigBasic.getAppPath & ApConfig.helpFileName, _
            ApConfig.apProgMgr.GetResString(ApKeyConstants.ApParam_HelpFileName))

            pApColl.Add(m_helpTopic, _
            ApConfig.apProgMgr.GetResString(ApKeyConstants.ApParam_HelpContextID))

            pApColl.Add(1, _
            ApConfig.apProgMgr.GetResString(ApKeyConstants.ApParam_Silent))

            pApColl.Add(m_map.Name, _
            ApConfig.apProgMgr.GetResString(ApKeyConstants.ApParam_MapName))

            pApColl.Add(ApConfig.configNodeName("BrinoDor.xml"), _
            ApConfig.apProgMgr.GetResString(ApKeyConstants.ApParam_ConfigFile))

            ' The reply is read positionally: item 0 holds the resolved layers and item 1 an
            ' ApError. A Nothing reply is turned into an exception.
            pApColl = ApConfig.apProgMgr.GetApLayersByCollection(pThemes, pApColl)
            If pApColl Is Nothing Then
                Dim strError As String
                strError = "Problem with input themes.  Operation cancelled!"
                Dim pAppError As New System.ApplicationException(strError)
                Throw pAppError
            Else
                Dim pApError As ApFramework9.ApError
                pThemes = pApColl.GetValue(0)
                ' With no layers, a user-quit error ends quietly and any other error is thrown. If
                ' item 1 is also Nothing, the sub ends without running the intersect or showing a
                ' message.
                If pThemes Is Nothing Then
                    pApError = pApColl.GetValue(1)
                    If Not pApError Is Nothing Then
                        Dim strError As String
                        strError = "Problem with input themes.  Operation cancelled!"
                        If pApError.Number <> ApConstant.User_Quit_Error_Number Then
                            strError = pApError.toString() & " " & strError
                            Dim pAppError As New System.ApplicationException(strError)
                            Throw pAppError
                        Else
                            Exit Sub
                        End If
                    End If
                Else
                    ' An empty layer set is treated as bad input and reported through the outer
                    ' catch.
                    If pThemes.Count = 0 Then
                        Dim strError As String
                        strError = "Problem with input layers,Operation cancelled!"
                        Dim pAppError As New System.ApplicationException(strError)
                        Throw pAppError

                    End If

                    Dim returnvalue As String
                    returnvalue = IntersectPolygonsWk(pThemes, Caption)
                    If returnvalue <> "" And silent = 0 Then
                        MsgBox(returnvalue, MsgBoxStyle.Information, Caption)
                    End If
                End If
            End If
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Information, "IntersectPolygonsWp")
        End Try
    End Sub

    ''' <summary>
    ''' Builds the tool arguments from the resolved layers and runs the tool with the command line
    ''' window open. It returns a success text, the tool's messages or the exception text. Failures
    ''' never propagate, because every exception is converted into the returned string.
    ''' </summary>
    Public Function IntersectPolygonsWk(ByVal apLayers As ApFramework9.ApLayers, ByVal title As String) As String
        Try
            Dim pCBSubbasin As ApFramework9.ApLayer
            Dim pCBParamLayer As ApFramework9.ApLayer
            Dim pCBIntersectPoly As ApFramework9.ApLayer

            pCBParamLayer = apLayers.GetApLayerByTagName("ParamLayer")
            pCBSubbasin = apLayers.GetApLayerByTagName("Subbasin")
            pCBIntersectPoly = apLayers.GetApLayerByTagName("IntersectPoly")

            Dim pGPProcess As ESRI.ArcGIS.Geoprocessing.IGeoProcessorResult
            Dim pCmdItem As ESRI.ArcGIS.Framework.ICommandItem
            Dim pVariableArray As ESRI.ArcGIS.esriSystem.IVariantArray
            Dim PUID As ESRI.ArcGIS.esriSystem.UID
            Dim strmsg As String

            PUID = New ESRI.ArcGIS.esriSystem.UID
            PUID.Value = "esriGeoprocessingUI.GPCommandLineCmd"
            ' Finds the geoprocessing command line command and executes it once before the tool
            ' runs; the second Execute, on either outcome path, toggles it back. A failed Find
            ' leaves pCmdItem Nothing, and the resulting exception is returned as text.
            pCmdItem = m_app.Document.CommandBars.Find(PUID, False, False)
            pCmdItem.Execute()

            pVariableArray = New ESRI.ArcGIS.esriSystem.VarArray
            ' Each path joins TargetLocation, TargetDatasets and Name with backslashes, so
            ' location "D:\w.mdb", datasets "Hydro" and name "Sub" give "D:\w.mdb\Hydro\Sub".
            pVariableArray.Add(pCBParamLayer.TargetLocation & "\" & pCBParamLayer.TargetDatasets & "\" & pCBParamLayer.Name)
            pVariableArray.Add(pCBSubbasin.TargetLocation & "\" & pCBSubbasin.TargetDatasets & "\" & pCBSubbasin.Name)
            pVariableArray.Add(pCBIntersectPoly.TargetLocation & "\" & pCBIntersectPoly.TargetDatasets & "\" & pCBIntersectPoly.Name)
            ' The array is positional: input parameter layer, input subbasin layer, output layer,
            ' then the "ONLY_FID" option.
            pVariableArray.Add("ONLY_FID")
            Dim gp As ESRI.ArcGIS.Geoprocessing.GeoProcessor
            gp = New ESRI.ArcGIS.Geoprocessing.GeoProcessor

            ' When the tool throws, pGPProcess stays Nothing: the command line window is closed
            ' again and the generic error is returned with the tool's message.
            Try
                pGPProcess = gp.Execute("IntersectAreas_archydro", pVariableArray, Nothing)
                pCmdItem.Execute()


            Catch ex As Exception
                strmsg = ex.Message
            End Try
            If pGPProcess Is Nothing Then
                pCmdItem.Execute()
                Return "Error occured while intersecting polygons! " & strmsg
            Else
                ' A maximum severity below error (only informative or warning messages) counts as
                ' success. Otherwise the tool's messages are collected, and if they come back
                ' empty the success text is still returned.
                If pGPProcess.MaxSeverity < esriGPMessageSeverity.esriGPMessageSeverityError Then
                    strmsg = ""
                Else
                    strmsg = HMSConfig.ReturnGPMessages(pGPProcess)
                End If
                If strmsg = "" Then Return "Intersect processing successfully completed!"

                Return strmsg

            End If

        Catch ex As Exception

            ' ToString includes the exception type and stack trace, not only the message, so the
            ' returned text is longer than the tool's own messages.
            Return ex.ToString()

        Finally
            ' The Finally block runs on every return path above, so the view is always refreshed
            ' and temporary files are cleared even after an error.
            m_activeview.Refresh()
            ApConfig.apProgMgr.pUtils.try2RemoveTempFiles("", "")
        End Try
    End Function
End Class
