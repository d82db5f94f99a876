' Adds an ArcMap command that writes a meteorologic model (.met) file for the features of a
' subbasin layer and, optionally, a matching precipitation gage (.gage) file. OnCreate sets the
' command's caption, category and help topic, and OnClick checks that the ApFramework9 extension
' is loaded before handing off to SubbasinTimeSeriesWp. SubbasinTimeSeriesWp resolves the project
' ID, asks the user for the subbasin layer and its NAME and HYDROID fields, and passes the chosen
' layers to SubbasinTimeSeriesWk. SubbasinTimeSeriesWk writes both files next to the map's raster
' location, with one block per subbasin that has a name, and closes every writer in its Finally
' block.
Imports System.IO

<ComClass(SubbasinTimeSeries.ClassId, SubbasinTimeSeries.InterfaceId, SubbasinTimeSeries.EventsId)> _
Public Class SubbasinTimeSeries
    Inherits ESRI.ArcGIS.Utility.BaseClasses.BaseCommand

    '***************************************************************************************************************
    'DESCRIPTION: Defines meteorologic model by writing the met file.
    '***************************************************************************************************************

    Public Const ClassId As String = "7124a7c6-ce94-4df8-813b-626b6f364f3b"
    Public Const InterfaceId As String = "c103f08f-c67c-4367-adfa-ee50d149a98c"
    Public Const EventsId As String = "1522b32b-5235-4267-9053-940d115fd8b3"

    Private m_app As ESRI.ArcGIS.Framework.IApplication
    Private m_doc As ESRI.ArcGIS.ArcMapUI.IMxDocument
    Private m_map As ESRI.ArcGIS.Carto.IMap
    Private m_activeview As ESRI.ArcGIS.Carto.IActiveView
    Private m_hmsConfig As HMSConfig
    Private m_mousecursor As ESRI.ArcGIS.Framework.IMouseCursor
    Private m_hmsFunctions As HMSFunctions = New HMSFunctions
    Private m_helpTopic As String 'holds name of topic for command's help button to open to
    Private m_utilsGen As ApFramework9.ApUtilsGen = New ApFramework9.ApUtilsGenClass

    Public Overrides Sub OnCreate(ByVal hook As Object)
        m_app = hook
        ' The config object is built here, before OnClick can run, because its ToolsCategory
        ' supplies the command's category and its ProjectID is later set in SubbasinTimeSeriesWp
        ' and read in SubbasinTimeSeriesWk.
        m_hmsConfig = New HMSConfig(m_app, True, "hms")

        'set enabled flag and base properties as desired
        m_bitmap = Nothing
        m_category = m_hmsConfig.ToolsCategory
        m_caption = createCaption("Subbasin Time Series")
        m_message = "Subbasin Time Series"
        ' The command name joins category and caption with an underscore, so changing either one
        ' also changes the name under which the command is registered.
        m_name = m_category & "_" & m_caption
        m_toolTip = m_caption
        m_helpFile = ApConfig.helpFileName

        'set help topic
        m_helpTopic = ApConfig.apProgMgr.GetFunctionParam(ApConfig.configNodeName(""), "MeteorologicModel", ApConfig.apProgMgr.GetResString(ApFramework9.ApKeyConstants.RES_Help_Topic), "")
        m_helpTopic = IIf(m_helpTopic = "", m_caption, m_helpTopic)
        ' Whatever value is left here is used by SubbasinTimeSeriesWp, which trims it and turns
        ' spaces into underscores to form the help page anchor.
        m_helpTopic = "Meteorologic Model"
    End Sub

    Public Overrides Sub OnClick()
        Try
            'get application reference
            m_doc = m_app.Document
            m_map = m_doc.FocusMap
            m_activeview = CType(m_map, ESRI.ArcGIS.Carto.IActiveView)

            m_mousecursor = New ESRI.ArcGIS.Framework.MouseCursor
            m_mousecursor.SetCursor(2)

            'init apprjmgt
            Dim apPrjMgt As ApFramework9.ApProgWorkMgr
            ' The extension is looked up by its ProgID; if it is missing, the command shows a
            ' message and stops before any dialog or file work starts.
            Dim uid As New ESRI.ArcGIS.esriSystem.UID
            uid = New ESRI.ArcGIS.esriSystem.UID
            uid.Value = "ApFramework9.ApProgWorkMgr"
            apPrjMgt = m_app.FindExtensionByCLSID(uid)
            If apPrjMgt Is Nothing Then
                MsgBox("ApFramework9.ApProgWorkMgr is not loaded.")
                Exit Sub
            End If

            SubbasinTimeSeriesWp()

        Catch ex As Exception
            ' The exception message is compared as text against the user-quit number, so a
            ' cancellation raised that way closes quietly while any other message is shown in a
            ' box titled with the command caption.
            If StrComp(ex.Message, CStr(ApConstant.User_Quit_Error_Number), vbTextCompare) <> 0 Then
                MsgBox(ex.Message, MsgBoxStyle.Information, m_caption)
            End If
        Finally

        End Try
    End Sub

    ''' <summary>
    ''' Workspace of subbasin time series creation.
    ''' </summary>
    ''' <param name="silent">True to suppress the messages, false otherwise.</param>
    ''' <remarks></remarks>
    Private Sub SubbasinTimeSeriesWp(Optional ByVal silent As Integer = 0)
        ' Acts as the dialog stage: it collects and checks the input layers, then calls
        ' SubbasinTimeSeriesWk; every exception raised in this method is caught at the bottom and
        ' shown here, so none reaches OnClick.
        Try
            Dim apLayers As ApFramework9.ApLayers
            Dim retVal As Long
            Dim dcLayers As ApFramework9.dCollection
            Dim apErr As ApFramework9.ApError
            Dim layerFields As Collection
            Dim errString As String

            'init apprjmgt
            If ApConfig.apProgMgr Is Nothing Then
                MsgBox("ApFramework9 is not loaded, load the framework and try again!")
                Exit Sub
            End If

            'get input date for project ID
            Dim projectID As String = ApConfig.apProgMgr.GetFunctionParam(ApConfig.configNodeName(""), "GenerateProject", "ActiveProjectID", "")
            ' An empty ID falls back to 999, so with no active project the unit lookup in
            ' SubbasinTimeSeriesWk reads table "BasinHeader999"; a non-numeric ID leaves ProjectID
            ' unchanged.
            projectID = IIf(projectID = "", 999, projectID)
            If IsNumeric(projectID) Then m_hmsConfig.ProjectID = CLng(projectID)

            'invoke the apLayers collection UI
            Dim layerSpec(3, 9) As String
            Dim mults(3) As String

            'fields
            mults(0) = "Subbasin"
            layerSpec(0, 0) = "Subbasin"
            layerSpec(0, 1) = "1"
            layerSpec(0, 2) = "0"
            layerSpec(0, 3) = "0"
            layerSpec(0, 4) = "4"
            layerSpec(0, 5) = "1"
            layerSpec(0, 6) = ""
            layerSpec(0, 7) = "Subbasin"
            layerSpec(0, 8) = "Subbasin"
            layerSpec(0, 9) = "Subbasin"

            'inputs
            Dim dialogSpec(2, 9) As String
            Dim title As String = "Meteorologic Model Definition"
            dialogSpec(0, 0) = "Meteorologic Model Definition"
            ' The help link joins the application path, the help file name and an anchor made from
            ' the topic with spaces turned into underscores, e.g. "Meteorologic Model" becomes
            ' "#Meteorologic_Model".
            dialogSpec(0, 1) = ApConfigBasic.getAppPath() & ApConfig.helpFileName & "::/GARNEMEX-GeoHMS4.2.htm#" & Replace(Trim(m_helpTopic), " ", "_")
            dialogSpec(0, 2) = ""
            dialogSpec(0, 3) = "1"
            dialogSpec(0, 4) = ApConfig.apProgMgr.GetElementName(ApConfig.apProgMgr.pMxDoc.FocusMap)
            dialogSpec(0, 5) = ApConfig.configNodeName("") 'configname

            Dim fieldSpecs As New Collection
            With fieldSpecs
                ' The tags NAME and HYDROID are looked up by name in SubbasinTimeSeriesWk, and
                ' "Subbasin" matches the layer tag in layerSpec. Keep these strings in step.
                .Add("Subbasin,NAME, 1, 4, 20, 0, 1, Name, Name, Name")
                .Add("Subbasin,HYDROID, 1, 3, 12, 2, 1, HydroID, HydroID, HydroID")
            End With

            ' Element 0 of the returned collection holds the chosen layers, and element 1 holds an
            ' error object when no layers came back.
            dcLayers = m_hmsFunctions.GetApLayersByWrapper(ApConfig.apProgMgr, layerSpec, dialogSpec, fieldSpecs)
            If dcLayers Is Nothing Then
                errString = "Problem with input themes.  Operation cancelled!"
                Dim appException As New System.ApplicationException(errString)
                Throw (appException)
            Else
                apLayers = dcLayers(0)
                ' With no layers, a user-quit error exits silently and any other error is raised
                ' with its text; with no layers and no error object, the method simply ends
                ' without a message.
                If apLayers Is Nothing Then
                    'check error is user cancel
                    apErr = dcLayers(1)
                    If Not apErr Is Nothing Then
                        errString = "Problem with input themes.  Operation cancelled!"
                        If apErr.Number = ApConstant.User_Quit_Error_Number Then
                            Exit Sub
                        Else
                            errString = apErr.toString & " " & errString
                            Dim appException As New System.ApplicationException(errString)
                            Throw (appException)
                        End If
                    End If
                ElseIf apLayers.Count = 0 Then
                    errString = "Problem with input themes.  Operation cancelled!"
                    Dim appException As New System.ApplicationException(errString)
                    Throw (appException)
                Else
                    ' SubbasinTimeSeriesWk shows its own result messages and returns the user-quit
                    ' number when it finishes normally, so for that value no second message box
                    ' appears here.
                    retVal = SubbasinTimeSeriesWk(apLayers, title)
                    If retVal <> ApConstant.User_Quit_Error_Number Then
                        If silent = 0 Then
                            If retVal = 0 Then
                                MsgBox("Subbasin time series model definition is completed!", MsgBoxStyle.Information, title)
                            Else
                                MsgBox("Error occurred during subbasin time series model definition!", MsgBoxStyle.Information, title)
                            End If
                        End If
                    End If
                End If
            End If

        Catch ex As Exception
            ' Messages from the exceptions raised above, including the user-cancel one from
            ' SubbasinTimeSeriesWk, are shown here with the method name as the box title.
            MsgBox(ex.Message, MsgBoxStyle.Information, "SubbasinTimeSeriesWp")

        Finally

        End Try
    End Sub

    ''' <summary>
    ''' Defines meteorologic model by writing the met file.
    ''' </summary>
    ''' <param name="apLayers">Arc layer collection</param>
    ''' <param name="title">Dialog title</param>
    ''' <returns>Long variable denoting success or failure of operation.</returns>
    ''' <remarks></remarks>
    Public Function SubbasinTimeSeriesWk(ByVal apLayers As ApFramework9.ApLayers, ByVal title As String) As Long
        ' Writes the .met file and, if allowed, the .gage file by walking every feature of the
        ' subbasin layer once; it returns the user-quit number on normal completion or when the
        ' user declines an overwrite, and sets the forced-by-exception number before rethrowing on
        ' error.
        Dim prjMetFileName, rasterLocation, rasterID, mapName As String
        'feature layer objects for subbasin and streamgage
        'featurelayer objects
        Dim pSubbasinFeatureLayer As ESRI.ArcGIS.Carto.IFeatureLayer
        Dim pRfgFeatureLayer As ESRI.ArcGIS.Carto.IFeatureLayer
        'Stream gage layer and object
        Dim fs_RFPFeatCls As ESRI.ArcGIS.Geodatabase.IFeatureClass
        Dim fsSub_FeatCls As ESRI.ArcGIS.Geodatabase.IFeatureClass
        Dim fsRef_FeatCur As ESRI.ArcGIS.Geodatabase.IFeatureCursor
        'Path and file for csv file
        Dim projFileName As String
        Dim csvFileInfo As FileInfo 'Computed File Info
        'ID field
        Dim pSubbasinIDField, pSubbasinNameField, pstrGageNameField As ApFramework9.ApField
        'comma separated streamgage volume output file
        Dim csvFileStream As FileStream
        Dim csvWriter As StreamWriter
        'comma separated gage output file
        Dim csvGageFileStream As FileStream
        Dim csvGageWriter As StreamWriter
        'flag to create gage file
        Dim bAppend As Boolean
        Dim app_version As String
        Dim sGageName As String

        Dim bFeature As Boolean
        Dim pRfgFeat As ESRI.ArcGIS.Geodatabase.IFeature
        Dim pSubbasinFeat As ESRI.ArcGIS.Geodatabase.IFeature

        Dim idStr, stationStr As Object
        Dim descCounter As Long
        Dim featCount As Long
        Dim lTrackCancel As ESRI.ArcGIS.esriSystem.ITrackCancel
        Dim stPro As ESRI.ArcGIS.esriSystem.IStepProgressor

        'status bar and progress bar
        Dim ppMap As ESRI.ArcGIS.Carto.IMap
        Dim statusBar As ESRI.ArcGIS.esriSystem.IStatusBar
        Dim pDS As ESRI.ArcGIS.Geodatabase.IDataset
        Dim fsWksp As ESRI.ArcGIS.Geodatabase.IWorkspace

        Dim unitString As String
        Dim strBldr As System.Text.StringBuilder
        Dim nullNameFound As Boolean
        Dim bUserEditing As Boolean


        Try
            ' An edit session open before the run is the user's, and is left as it is.
            bUserEditing = ApConfig.Editor.EditState = ESRI.ArcGIS.Editor.esriEditState.esriStateEditing
            rasterLocation = ApConfig.apProgMgr.GetRasterLocation(ApConfig.configNodeName(""), m_map.Name)
            ' A trailing backslash is added when missing, so file names can be appended directly,
            ' e.g. "D:\proj" becomes "D:\proj\".
            rasterLocation = IIf(Microsoft.VisualBasic.Right(rasterLocation, 1) = "\", rasterLocation, rasterLocation & "\")

            'prepare for output
            mapName = ApConfig.apProgMgr.pMap.Name
            ' The file is named after the map, so a map named "Basin1" gives "Basin1.met" in the
            ' raster location.
            prjMetFileName = rasterLocation & mapName & ".met"
            Dim metFileClass As FileInfo = New FileInfo(prjMetFileName)
            If metFileClass.Exists Then
                ' Declining returns before any file is opened or written; accepting deletes the
                ' old file first, so the OpenOrCreate stream that follows starts from an empty
                ' file.
                If MsgBox(prjMetFileName & " already exists. Do you want to overwrite?", MsgBoxStyle.YesNo, "Overwrite") = MsgBoxResult.No Then
                    SubbasinTimeSeriesWk = ApConstant.User_Quit_Error_Number
                    Exit Function
                Else
                    metFileClass.Delete()
                End If
            End If
            csvFileStream = New FileStream(prjMetFileName, FileMode.OpenOrCreate, FileAccess.Write)
            csvWriter = New StreamWriter(csvFileStream)

            app_version = ApConfig.apProgMgr.GetFunctionParam(ApConfig.configNodeName(""), "HMSModel", "HMSVersion", "")
            ' An empty configured version falls back to a fixed default; the same string goes into
            ' both the gage header and the met header.
            app_version = IIf(app_version = "", "3.2.0", app_version)

            ''prepare for gage output 
            projFileName = rasterLocation & mapName & ".gage"
            csvFileInfo = New FileInfo(projFileName)
            ' bAppend means "write the gage file": it is true when no gage file exists or the user
            ' agrees to overwrite one, and declining keeps the existing gage file untouched while
            ' the met file is still written.
            bAppend = False
            If csvFileInfo.Exists Then
                If MsgBox(projFileName & " already exists. Do you want to overwrite?", MsgBoxStyle.YesNo, "Gage File Overwrite") = MsgBoxResult.Yes Then
                    bAppend = True
                    csvFileInfo.Delete()
                End If
            Else
                bAppend = True
            End If

            If (bAppend) Then
                csvGageFileStream = New FileStream(projFileName, FileMode.OpenOrCreate, FileAccess.Write)
                csvGageWriter = New StreamWriter(csvGageFileStream)
                csvGageWriter.WriteLine("Gage Manager: " & mapName)
                csvGageWriter.WriteLine("     Version: " & app_version)
                csvGageWriter.WriteLine("End:")
                csvGageWriter.WriteLine("")
            End If

            pSubbasinFeatureLayer = apLayers.GetApLayerByTagName("Subbasin").pLayer
            fsSub_FeatCls = pSubbasinFeatureLayer.FeatureClass
            ' The field index update is done before the NAME and HYDROID field lookups, whose
            ' index values are read for every feature in the loop below.
            apLayers.GetApLayerByTagName("Subbasin").Fields.UpdateFieldsIndex(fsSub_FeatCls)
            pSubbasinNameField = apLayers.GetApLayerByTagName("Subbasin").Fields.GetApFieldByTagName("NAME")
            pSubbasinIDField = apLayers.GetApLayerByTagName("Subbasin").Fields.GetApFieldByTagName("HYDROID")

            fs_RFPFeatCls = fsSub_FeatCls
            ' A null filter returns all features, and passing False for recycling gives a separate
            ' feature object on each NextFeature call.
            fsRef_FeatCur = fs_RFPFeatCls.Search(Nothing, False)
            featCount = fs_RFPFeatCls.FeatureCount(Nothing)

            'set up the progress bar
            statusBar = m_app.StatusBar
            stPro = statusBar.ProgressBar
            stPro.Show()
            ' The progress bar is set up, and later stepped, only when there are more than one
            ' feature; for a single feature it is shown without a range.
            If featCount > 1 Then
                stPro.MaxRange = featCount
                stPro.MinRange = 0
                stPro.Message = "Defining meteorologic model."
                stPro.StepValue = 1
                stPro.Position = 0
            End If

            'set the cursor
            m_mousecursor.SetCursor(2)
            statusBar.Message(0) = "Defining meteorologic model."
            ' The first feature is fetched before the loop, and each pass fetches the next one at
            ' its end, so an empty layer writes only the headers.
            pRfgFeat = fsRef_FeatCur.NextFeature

            pDS = CType(fs_RFPFeatCls, ESRI.ArcGIS.Geodatabase.IDataset)
            fsWksp = pDS.Workspace
            ' The unit system is read from the PROJUNIT field of the "BasinHeader" table suffixed
            ' with the project ID set in SubbasinTimeSeriesWp, from the same workspace as the
            ' subbasin feature class.
            unitString = m_hmsFunctions.ReturnHMSUnit(fsWksp, "BasinHeader" & m_hmsConfig.ProjectID, "PROJUNIT")

            descCounter = 0
            lTrackCancel = New ESRI.ArcGIS.Display.CancelTracker
            'write metfile header
            csvWriter.WriteLine("Meteorology: " & mapName)
            csvWriter.WriteLine("   Description: Subbasin precipitation")
            ' The date is formatted with the invariant culture, so the month name is always in
            ' English, and the time uses a 24-hour clock.
            csvWriter.WriteLine("   Last Modified Date: " & Date.Now.ToString("d MMMM yyyy", Globalization.CultureInfo.InvariantCulture))
            csvWriter.WriteLine("   Last Modified Time: " & Date.Now.ToString("HH:mm:ss"))
            csvWriter.WriteLine("   Version: " & app_version)
            csvWriter.WriteLine("   Unit System: " & unitString)
            csvWriter.WriteLine("   Precipitation Method: Specified Average")
            csvWriter.WriteLine("   Basin Model List: " & mapName)
            csvWriter.WriteLine("End:")
            csvWriter.WriteLine("")
            'Precipitation Method Parameters
            csvWriter.WriteLine("Precip Method Parameters: Specified Average")
            csvWriter.WriteLine("   Allow Depth Override: Yes")
            csvWriter.WriteLine("   Set Missing Data to Zero: Yes")
            csvWriter.WriteLine("End:")
            csvWriter.WriteLine("")

            Do While (Not pRfgFeat Is Nothing)
                descCounter = descCounter + 1
                ' The cancel tracker is checked once per feature; cancelling raises an exception
                ' that the Catch below marks as forced and rethrows, so SubbasinTimeSeriesWp shows
                ' the cancellation text.
                If (Not lTrackCancel.Continue()) Then
                    idStr = "Operation cancelled by the user!"
                    Dim appException As New System.ApplicationException(idStr)
                    Throw (appException)
                End If

                idStr = pRfgFeat.Value(pSubbasinIDField.index)
                stationStr = pRfgFeat.Value(pSubbasinNameField.index)
                ' A feature with a null name gets no block in either file and only sets a flag; no
                ' check for repeated names is made, so two features with the same name produce two
                ' blocks.
                If (IsDBNull(stationStr)) Then
                    nullNameFound = True
                Else
                    bFeature = True
                    'Metfile Stuff
                    csvWriter.WriteLine("Subbasin: " & stationStr)
                    csvWriter.WriteLine("   Gage: " & stationStr)
                    csvWriter.WriteLine("End:")
                    csvWriter.WriteLine("")

                    'Gage file stuff
                    If (bAppend) Then

                        'gage output .gage
                        'streamgage, precip
                        pstrGageNameField = pstrGageNameField
                        sGageName = stationStr

                        ' Each gage block is a precipitation gage with a fixed one-day time window
                        ' and no data series.
                        csvGageWriter.WriteLine("Gage: " & stationStr)
                        csvGageWriter.WriteLine("     Gage Type: Precipitation")
                        csvGageWriter.WriteLine("     Start Time: 1 January 2000, 00:00")
                        csvGageWriter.WriteLine("     End Time: 2 January 2000, 00:00")
                        csvGageWriter.WriteLine("End:")
                        csvGageWriter.WriteLine("")

                    End If
                End If
                ' The next feature is fetched before the step, so descCounter in the message
                ' counts the features already handled.
                pRfgFeat = fsRef_FeatCur.NextFeature
                If (featCount > 1) Then
                    stPro.Step()
                    stPro.Message = "Defining meteorologic model " & descCounter & ".. Hit Esc to Cancel"
                End If
            Loop

            'release the cursor
            ReleaseComObject(fsRef_FeatCur)
            ' The cursor is set to Nothing after release so that the Finally block does not
            ' release it a second time.
            fsRef_FeatCur = Nothing

            ' When any name was null, the user is warned and the method returns before the success
            ' message; the blocks already written for named subbasins stay in the files, which the
            ' Finally block closes.
            If (nullNameFound) Then
                MsgBox("Subbasins with Null name are skipped and no entry is made" _
                       & " in the met file!", MsgBoxStyle.OkOnly, title)
                SubbasinTimeSeriesWk = ApConstant.User_Quit_Error_Number
                Exit Function
            End If

            If (bAppend) Then
                strBldr = New System.Text.StringBuilder
                strBldr.Append("Following met and gage files are successfully created!")
                strBldr.Append(vbCrLf & "Met file " & prjMetFileName & ".")
                strBldr.Append(vbCrLf & "Gage file " & projFileName & ".")
                MsgBox(strBldr.ToString, MsgBoxStyle.OkOnly, title)
            Else
                MsgBox("Met file " & prjMetFileName & " is successfully created!", MsgBoxStyle.OkOnly, title)
            End If
            SubbasinTimeSeriesWk = ApConstant.User_Quit_Error_Number
        Catch ex As Exception
            ' An edit session opened during the run is stopped without saving edits.
            If ApConfig.Editor.EditState = ESRI.ArcGIS.Editor.esriEditState.esriStateEditing AndAlso Not bUserEditing Then
                ApConfig.Editor.StopOperation("")
                ApConfig.Editor.StopEditing(False)
            End If
            ' The result is set before rethrowing, but the caller in this file receives the
            ' exception rather than this value.
            SubbasinTimeSeriesWk = ApConstant.Forced_BY_EXCEPTION_Error_Number
            Throw ex
        Finally
            ' The cleanup runs on every path, including the early returns for a declined overwrite
            ' and for null names; each writer is flushed and closed before its own stream, then
            ' the stream is closed.
            If Not stPro Is Nothing Then stPro.Hide()
            If Not fsRef_FeatCur Is Nothing Then
                ReleaseComObject(fsRef_FeatCur)
                fsRef_FeatCur = Nothing
            End If
            If Not csvWriter Is Nothing Then
                csvWriter.Flush()
                csvWriter.Close()
                csvWriter = Nothing
            End If
            If Not csvFileStream Is Nothing Then
                csvFileStream.Close()
                csvFileStream = Nothing
            End If
            If Not csvGageWriter Is Nothing Then
                csvGageWriter.Flush()
                csvGageWriter.Close()
                csvGageWriter = Nothing
            End If
            If Not csvGageFileStream Is Nothing Then
                csvGageFileStream.Close()
                csvGageFileStream = Nothing
            End If
            ' The view is refreshed after cleanup on every path, so the map redraws whether the
            ' run succeeded, was cancelled or failed.
            m_activeview.Refresh()
        End Try
    End Function

End Class
