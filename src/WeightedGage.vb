' Adds an ArcMap command that builds a meteorologic model file (".met") and, optionally, a gage
' file (".gage") from subbasin polygons, gage polygons and their intersection polygons. OnClick
' checks that the framework extension is loaded and calls GageWeightsWp. GageWeightsWp describes
' the three required layers and their fields, asks the framework to collect them from the user,
' and passes the result to GageWeightsWk. GageWeightsWk first writes one entry per gage polygon,
' then one entry per subbasin listing each overlapping gage with a volume weight taken from the
' intersection's PctTo field. The map, document and active view are stored in fields by OnClick
' and later read by GageWeightsWk, so OnClick must run first.
Imports ESRI.ArcGIS.Utility.CmdSrcDlg
Imports ESRI.ArcGIS.SystemUI
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Display
Imports ESRI.ArcGIS.Editor
Imports ESRI.APWR.ApHydro
Imports System.ComponentModel
Imports System.Drawing
Imports System.Windows.Forms
Imports System.IO
''' <summary>
''' The ComClass attribute exposes the command to COM with the three identifiers declared below, so
''' ArcMap can register and create it as a command.
''' </summary>
<ComClass(WeightedGage.ClassId, WeightedGage.InterfaceId, WeightedGage.EventsId)> _
Public Class WeightedGage
    Inherits ESRI.ArcGIS.Utility.BaseClasses.BaseCommand

#Region "Handle Codes for BrinoDor Commands"
    ''' <summary>
    ''' These identifiers are used for the COM registration of the command. Changing them makes
    ''' ArcMap treat it as a different command.
    ''' </summary>
    Public Const ClassId As String = "a2288227-81c2-4da8-aeb2-89d280f1465c"
    Public Const InterfaceId As String = "3fa1a1dc-4e00-4a68-8104-77b44b0a64b5"
    Public Const EventsId As String = "651b2098-3a2a-4a83-aa8d-2ab301f4cdea"
#End Region

    ''' <summary>
    ''' Set in OnCreate from the hook and used for the document, status bar and extension lookup.
    ''' </summary>
    Private m_app As ESRI.ArcGIS.Framework.IApplication
    Private m_doc As ESRI.ArcGIS.ArcMapUI.IMxDocument
    Private m_map As ESRI.ArcGIS.Carto.IMap
    ''' <summary>
    ''' Assigned from the focus map in OnClick and refreshed in the Finally block of GageWeightsWk.
    ''' </summary>
    Private m_activeview As ESRI.ArcGIS.Carto.IActiveView
    ''' <summary>
    ''' Built in OnCreate. It supplies the tools category, and the project ID used to name the
    ''' header table that holds the unit system.
    ''' </summary>
    Private m_hmsConfig As HMSConfig
    Private m_mousecursor As ESRI.ArcGIS.Framework.IMouseCursor
    ''' <summary>
    ''' Shared helper used for layer input through the framework and for reading the unit system.
    ''' </summary>
    Private m_hmsFunctions As HMSFunctions = New HMSFunctions
    ''' <summary>
    ''' Help topic name. GageWeightsWp turns it into an anchor in the help file.
    ''' </summary>
    Private m_helpTopic As String
    Private m_utilsGen As ApFramework9.ApUtilsGen = New ApFramework9.ApUtilsGenClass

    ''' <summary>
    ''' ArcMap passes its application object as the hook. Everything else here is derived from it or
    ''' from the framework configuration, so the command's identity depends on configuration that is
    ''' loaded at creation time.
    ''' </summary>
    Public Overrides Sub OnCreate(ByVal hook As Object)
        m_app = hook
        m_hmsConfig = New HMSConfig(m_app, True, "hms")
        m_bitmap = Nothing
        m_category = m_hmsConfig.ToolsCategory
        m_caption = "Weighted Gage"
        m_message = "Weighted Gage"
        ' The internal command name joins the configured category and the caption with an
        ' underscore, for example category "Tools" gives "Tools_Weighted Gage".
        m_name = m_category + "_" + m_caption
        m_toolTip = m_caption
        m_helpFile = ApConfig.helpFileName
        m_helpTopic = ApConfig.apProgMgr.GetFunctionParam(ApConfig.configNodeName, "GageWeights", ApConfig.apProgMgr.GetResString(ApFramework9.ApKeyConstants.apGetHelpFileName), "")
        ' If the configuration gives no help topic, the caption is used instead.
        m_helpTopic = IIf(m_helpTopic = "", m_caption, m_helpTopic)
    End Sub


    ''' <summary>
    ''' Entry point when the user clicks the command. It caches the document, focus map and active
    ''' view for GageWeightsWk, then runs the procedure in non-silent mode.
    ''' </summary>
    Public Overrides Sub OnClick()
        Try
            ' Get hook to MxDocument
            m_doc = m_app.Document
            m_map = m_doc.FocusMap
            m_activeview = m_map
            ' Define mouse pointer
            m_mousecursor = New MouseCursor
            m_mousecursor.SetCursor(2)
            ' Check if framework is imbeded
            Dim apProgMgr As ApFramework9.ApProgWorkMgr
            Dim pUID As UIDClass = New UIDClass
            pUID = New UIDClass
            pUID.Value = "ApFramework9.ApProgWorkMgr"
            ' The framework is looked up as an application extension by its ProgID. If it is not
            ' loaded, the procedure cannot collect its input layers.
            apProgMgr = m_app.FindExtensionByCLSID(pUID)
            ' Check if framework is installed or loaded
            If apProgMgr Is Nothing Then
                MsgBox("ApFramework9.ApProgWorkMgr is not loaded.")
                Exit Sub
            End If
            ' Passing 0 means not silent, so GageWeightsWp reports completion or error in a
            ' message box.
            GageWeightsWp(0)
        Catch ex As Exception
            ' A cancellation that reaches here as an exception with the framework's cancel message
            ' is dropped silently. Any other error is shown with the command caption as title.
            If StrComp(ex.Message, ApFramework9.ApKeyConstants.apOperationCancelledError, CompareMethod.Text) <> 0 Then MsgBox(ex.Message, MsgBoxStyle.Information, m_caption)
        Finally
        End Try
    End Sub

    '
    ' Weighted Gage procedure
    ' Call higher level function for framework input
    '
    Private Sub GageWeightsWp(ByVal silent As Integer)
        Dim aplayers As ApFramework9.ApLayers
        Dim dcLayers As ApFramework9.dCollection
        Dim exc As ApplicationException
        Dim layerTags, inputFlags, creationTypes, layerTypes, geometryTypes, featureTypes As String
        Dim layerFilter, defaultNames, layerCaptions, layerNames As String
        Dim layerSpec() As Object
        Dim mapName As String
        Dim dialogSpec() As Object
        Dim operation, dialogMode As String
        Dim fieldSpecs As Collection
        Dim inputError As ApFramework9.ApError
        Dim status As Long
        Try
            ' Main Body
            If ApConfig.apProgMgr Is Nothing Then
                MsgBox("ApFramework9 is not loaded, load the framework and try again!")
                Exit Sub
            End If
            ' Define required input layers and fields
            layerTags = "Subbasin,GagePoly,IntersectPoly"
            inputFlags = "1,1,1"
            creationTypes = "0,0,0"
            layerTypes = "0,0,0"
            geometryTypes = "4,4,4"
            featureTypes = "1,1,1"
            layerFilter = ""
            defaultNames = ""
            layerCaptions = ""
            layerNames = ""
            ' The lists are parallel and comma separated, with one position per layer tag in
            ' layerTags. All of them must keep the same number of entries.
            layerSpec = New Object() {layerTags, inputFlags, creationTypes, layerTypes, geometryTypes, _
                                        featureTypes, layerFilter, defaultNames, layerCaptions, layerNames}
            ' Define operation tag name, help file and topic, dialog mode and current map document
            operation = "Weighted Gage"
            mapName = ApConfig.apProgMgr.GetElementName(ApConfig.apProgMgr.pMxDoc.FocusMap)
            dialogMode = 1
            ' The help address combines the application path, help file name and an anchor built
            ' from the help topic. Spaces are replaced with underscores, so "Weighted Gage"
            ' becomes "#Weighted_Gage".
            dialogSpec = New Object() {operation, ApConfig.getAppPath() + ApConfig.helpFileName + "::/BrinoDor4.2.htm#" + Replace(Trim(m_helpTopic), " ", "_"), "", dialogMode, mapName, ApConfig.configNodeName}
            ' Define output fields
            fieldSpecs = New Collection
            ' Each field spec starts with a layer tag from layerTags and a field tag.
            ' GageWeightsWk looks up fields by these field tags, so the two must stay in step.
            fieldSpecs.Add("Subbasin,NAME, 1, 4, 20, 0, 1, Name, Name, Name")
            fieldSpecs.Add("Subbasin,HYDROID, 1, 3, 12, 2, 1, HydroID, HydroID, HydroID")
            fieldSpecs.Add("GagePoly,NAME, 1, 4, 20, 0, 1, Name, Name, Name")
            fieldSpecs.Add("GagePoly,HYDROID, 1, 3, 12, 2, 1, HydroID, HydroID, HydroID")
            fieldSpecs.Add("IntersectPoly,KEYFROM, 1, 3, 12, 2, 1, KeyFrom, KeyFrom, KeyFrom")
            fieldSpecs.Add("IntersectPoly,KEYTO, 1, 3, 12, 2, 1, KeyTo, KeyTo, KeyTo")
            fieldSpecs.Add("IntersectPoly,PCTTO, 1, 3, 14, 2, 1, PctTo, PctTo, PctTo")
            ' Get feature layers from ap framework input
            dcLayers = m_hmsFunctions.GetApLayersByWrapper(ApConfig.apProgMgr, layerSpec, dialogSpec, fieldSpecs)
            ' Check if there is any error
            If (dcLayers Is Nothing) Then
                ' If there is no output fields array returned
                ' then there is an error in fetching the input layers
                ' so simply exit throwing an exception
                exc = New ApplicationException("Problem with input themes.  Operation cancelled!")
                Throw exc
            End If
            aplayers = dcLayers.Value(0)
            ' No layers plus an error means the input failed, or the user cancelled. A
            ' cancellation exits quietly; other errors are rethrown with the framework's text
            ' prefixed. No layers and no error also exits quietly.
            If (aplayers Is Nothing) Then
                ' Check if array is empty meaning user cancelled the operation
                inputError = dcLayers.Value(1)
                If (Not inputError Is Nothing) Then
                    ' there is an error user entered
                    exc = New ApplicationException("Problem with input themes.  Operation cancelled!")
                    If (inputError.Number <> ApFramework9.ApKeyConstants.apOperationCancelledError) Then
                        exc = New ApplicationException(inputError.toString & " " & exc.Message)
                        Throw exc
                    Else
                        Exit Sub
                    End If
                End If
            ElseIf (aplayers.Count = 0) Then
                ' Check if user selected all the themes
                ' if so throw an exception
                exc = New ApplicationException("Problem with input themes.  Operation cancelled!")
                Throw exc
            Else
                ' All is well, user provided all required input
                status = GageWeightsWk(aplayers, operation)
                ' A status equal to the cancel code shows nothing. Otherwise 0 means success and
                ' any other value means an error message.
                If (status <> ApFramework9.ApKeyConstants.apOperationCancelledError AndAlso silent = 0) Then
                    If (status = 0) Then
                        MsgBox("Weighted Gage definition is completed!", MsgBoxStyle.Information, operation)
                    Else
                        MsgBox("Error occurred during Weighted Gage definition!", MsgBoxStyle.Information, operation)
                    End If
                End If
            End If
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Information, "GageWeightsWp")
        End Try
    End Sub

    '
    ' Write the met file and the gage file with the gage weights of each subbasin
    ' 
    Function GageWeightsWk(apLayers As ApFramework9.ApLayers, ByVal title As String) As Long
        Dim fcSubbasin As ESRI.ArcGIS.Geodatabase.IFeatureClass
        Dim polyGagesCursor, subbasinsCursor As ESRI.ArcGIS.Geodatabase.IFeatureCursor
        Dim polyGagesFeat, subbasinsFeat, intersectFeat As ESRI.ArcGIS.Geodatabase.IFeature
        Dim pctTo, weightTo As Double
        Dim pctToValue As Object
        '
        Dim gagePolyLayer As ApFramework9.ApLayer
        Dim gagePolyTheme As ESRI.ArcGIS.Carto.IFeatureLayer
        Dim gagePolyFC As ESRI.ArcGIS.Geodatabase.IFeatureClass
        Dim gageNameField, gageIDField As ApFramework9.ApField
        Dim gageValue As Object
        Dim gageNullFound As Boolean
        '
        Dim subbasinLayer As ApFramework9.ApLayer
        Dim subbasinTheme As ESRI.ArcGIS.Carto.IFeatureLayer
        Dim subbasinNameField, subbasinIDField As ApFramework9.ApField
        Dim subbasin As Object
        '
        Dim intersectTheme As ESRI.ArcGIS.Carto.IFeatureLayer
        Dim intersectLayer As ApFramework9.ApLayer
        Dim intersectFc As ESRI.ArcGIS.Geodatabase.IFeatureClass
        Dim keyFromField, keyToField, pctToField As ApFramework9.ApField

        ' Output location and names of the met and gage files
        Dim metFilePath As String
        Dim metName As String
        Dim dataset As ESRI.ArcGIS.Geodatabase.IDataset
        Dim geoDataset As ESRI.ArcGIS.Geodatabase.IGeoDataset
        Dim workspace As ESRI.ArcGIS.Geodatabase.IWorkspace
        Dim fi As System.IO.FileInfo
        Dim weightFilename, gageFileName As String
        Dim weight As Double
        Dim hmsUnit, version As String
        Dim modelname As String
        Dim tempTableName As String
        '
        Dim metFile, stationFile As System.IO.FileStream
        Dim metStreamW, stationStreamW As System.IO.StreamWriter
        Dim bWriteGageFile As Boolean
        '
        Dim i As Integer
        Dim subbasinNullFound As Boolean
        Dim relationshipClass, relationshipClass1 As ESRI.ArcGIS.Geodatabase.IRelationshipClass
        Dim setRelation, setGages As ESRI.ArcGIS.esriSystem.ISet
        Dim status As Long
        Dim gageCount, subbasinCount As Long
        Dim exc As ApplicationException
        '
        Dim pTrackCancel As ESRI.ArcGIS.esriSystem.ITrackCancel
        Dim msg As String
        ' For the step progressor
        Dim pStepProg As ESRI.ArcGIS.esriSystem.IStepProgressor
        Dim pStatusBar As ESRI.ArcGIS.esriSystem.IStatusBar
        Dim bUserEditing As Boolean
        Try
            ' An edit session open before the run is the user's, and is left as it is.
            bUserEditing = ApConfig.Editor.EditState = esriEditState.esriStateEditing
            ' Define gage polygon features
            gagePolyLayer = apLayers.GetApLayerByTagName("GagePoly")
            gagePolyTheme = gagePolyLayer.pLayer
            gagePolyFC = gagePolyTheme.FeatureClass
            ' Field indexes are refreshed against the actual feature class before any use of
            ' .index, because the field specs only carry names.
            gagePolyLayer.Fields.UpdateFieldsIndex(gagePolyFC)
            gageNameField = gagePolyLayer.Fields.GetApFieldByTagName("NAME")
            gageIDField = gagePolyLayer.Fields.GetApFieldByTagName("HYDROID")
            ' Define subbasin features
            subbasinLayer = apLayers.GetApLayerByTagName("Subbasin")
            subbasinTheme = subbasinLayer.pLayer
            fcSubbasin = subbasinTheme.FeatureClass
            subbasinLayer.Fields.UpdateFieldsIndex(fcSubbasin)
            subbasinNameField = subbasinLayer.Fields.GetApFieldByTagName("NAME")
            subbasinIDField = subbasinLayer.Fields.GetApFieldByTagName("HYDROID")
            ' get the met Filename
            metFilePath = ApConfig.apProgMgr.GetRasterLocation(ApConfig.configNodeName, m_map.Name)
            ' A trailing backslash is added when missing, so the file name can be appended
            ' directly: a folder "X" plus map name "M" gives "X\M.met".
            metFilePath = IIf(Right(metFilePath, 1) = "\", metFilePath, metFilePath & "\")
            metName = ApConfig.apProgMgr.pMap.Name
            weightFilename = metFilePath & metName & ".met"
            fi = New FileInfo(weightFilename)
            If fi.Exists Then
                ' Declining to overwrite the met file ends the run before any file is opened.
                ' Accepting deletes the old file first, so the OpenOrCreate below starts from an
                ' empty file.
                If MsgBox(weightFilename & " already exists. Do you want to overwrite?", MsgBoxStyle.YesNo, "Met File Overwrite") = MsgBoxResult.No Then
                    GageWeightsWk = ApFramework9.ApKeyConstants.apOperationCancelledError
                    Exit Function
                Else
                    fi.Delete()
                End If
            End If
            ' Exit Function still runs the Finally block, so on any later early exit the partly
            ' written met file is closed and left on disk.
            metFile = New FileStream(weightFilename, FileMode.OpenOrCreate, FileAccess.Write)
            metStreamW = New StreamWriter(metFile)
            '
            gageFileName = metFilePath & metName & ".gage"
            fi = New FileInfo(gageFileName)
            ' bWriteGageFile is True only when the gage file is new or the user agreed to
            ' overwrite it. If the user declines, no gage file is written, the existing one is
            ' left untouched and the met file is still produced.
            If fi.Exists Then
                If (MsgBox(gageFileName & " already exists. Do you want to overwrite?", MsgBoxStyle.YesNo, "Gage File Overwrite") = MsgBoxResult.Yes) Then
                    bWriteGageFile = True
                    fi.Delete()
                End If
            Else
                bWriteGageFile = True
            End If
            version = ApConfig.apProgMgr.GetFunctionParam(ApConfig.configNodeName, "HMSModel", "HMSVersion", "")
            ' Without a configured model version, "3.2.0" is written in both file headers.
            version = IIf(version = "", "3.2.0", version)
            If bWriteGageFile Then
                ' The gage file is opened only in this branch, so stationStreamW stays Nothing
                ' otherwise. Every write to it is guarded by bWriteGageFile.
                stationFile = New FileStream(gageFileName, FileMode.OpenOrCreate, FileAccess.Write)
                stationStreamW = New StreamWriter(stationFile)
                ' Input the header meta-data
                stationStreamW.WriteLine("Gage Manager: " & metName)
                stationStreamW.WriteLine("     Version: " & version)
                stationStreamW.WriteLine("End:")
                stationStreamW.WriteLine("")
            End If
            ' Define intersect features
            intersectLayer = apLayers.GetApLayerByTagName("IntersectPoly")
            intersectTheme = intersectLayer.pLayer
            intersectFc = intersectTheme.FeatureClass
            ' Field indexes for the intersection layer are refreshed for the same reason as for
            ' the other two layers.
            intersectLayer.Fields.UpdateFieldsIndex(intersectFc)
            keyFromField = intersectLayer.Fields.GetApFieldByTagName("KEYFROM")
            keyToField = intersectLayer.Fields.GetApFieldByTagName("KEYTO")
            pctToField = intersectLayer.Fields.GetApFieldByTagName("PCTTO")
            ' Define the search object
            subbasinsCursor = fcSubbasin.Search(Nothing, False)
            ' status holds the subbasin feature count from here on. It is also passed by reference
            ' to SpatialQuery below and tested again to decide whether to step the progress bar.
            status = fcSubbasin.FeatureCount(Nothing)
            ' Find the first record
            subbasinsFeat = subbasinsCursor.NextFeature
            ' Setup the Step Progress bar's
            pStatusBar = m_app.StatusBar
            pStepProg = pStatusBar.ProgressBar
            pStepProg.Show()
            ' The progressor range is set only when there is more than one subbasin. The loop
            ' below steps it under the same condition.
            If status > 1 Then
                pStepProg.MaxRange = status
                pStepProg.MinRange = 0
                pStepProg.Message = "Defining meteorologic model - Weighted Gage."
                pStepProg.StepValue = 1
                pStepProg.Position = 0
            End If
            m_mousecursor.SetCursor(2)
            m_app.StatusBar.Message(0) = "Defining meteorologic model - Weighted Gage."
            '
            ' Retrieve HMS unit for the project
            dataset = fcSubbasin
            workspace = dataset.Workspace
            geoDataset = fcSubbasin
            ' The unit system is read from the PROJUNIT field of a header table whose name ends
            ' with the project ID, in the same workspace as the subbasins.
            hmsUnit = m_hmsFunctions.ReturnHMSUnit(workspace, "BasinHeader" & m_hmsConfig.ProjectID, "PROJUNIT")
            ' Initialize the subbasin counter
            subbasinCount = 0
            ' The tracker's Continue is polled once per subbasin, so a cancel request takes effect
            ' between subbasins, not within one.
            pTrackCancel = New CancelTracker
            modelname = ApConfig.apProgMgr.GetFunctionParam(ApConfig.configNodeName, "Weighted Gage", "PrecipitationMethod", "")
            modelname = IIf(modelname = "", "Weighted Gages", modelname)
            ' Begin writing the Weighted file
            metStreamW.WriteLine("Meteorology: " & metName)
            metStreamW.WriteLine("   Description: Met model created with BrinoDor v4.0")
            ' The invariant culture keeps the month name in English regardless of the user's
            ' locale, giving day, full month name and four-digit year. The time on the next line
            ' is 24-hour.
            metStreamW.WriteLine("   Last Modified Date: " & System.DateTime.Now.ToString("d MMMM yyyy", Globalization.CultureInfo.InvariantCulture))
            metStreamW.WriteLine("   Last Modified Time: " & System.DateTime.Now.ToString("HH:mm:ss"))
            metStreamW.WriteLine("   Version: " & version)
            ' Write the unit used
            metStreamW.WriteLine("   Unit System: " & hmsUnit)
            metStreamW.WriteLine("   Precipitation Method: " & modelname)
            metStreamW.WriteLine("Basin Model List: " & metName)
            metStreamW.WriteLine("End:")
            metStreamW.WriteLine("")

            ' Write all the gages
            ' Find the gage polygons within the subbasin extent
            With geoDataset
                ' Gages are selected by intersection with the envelope of the whole subbasin
                ' class, not of each subbasin. A gage polygon inside that envelope but touching no
                ' subbasin is still listed.
                polyGagesCursor = HMSFunctions.SpatialQuery(gagePolyFC, .Extent, esriSpatialRelEnum.esriSpatialRelIntersects, status)
                polyGagesFeat = polyGagesCursor.NextFeature
                While Not polyGagesFeat Is Nothing
                    gageValue = polyGagesFeat.Value(gageNameField.index)
                    ' A gage without a name would produce an entry that cannot be referenced, so
                    ' the run stops at the first one.
                    If IsDBNull(gageValue) Then
                        gageNullFound = True
                        MsgBox("Gage polygon with Null name found. Assign names and try again!", MsgBoxStyle.OkOnly, title)
                        GageWeightsWk = ApFramework9.ApKeyConstants.apOperationCancelledError
                        Exit Function
                    End If
                    metStreamW.WriteLine("Gage: " & gageValue)
                    metStreamW.WriteLine("   Type: Recording")
                    metStreamW.WriteLine("End:")
                    metStreamW.WriteLine("")
                    ' Each gage gets a placeholder precipitation record with a fixed one-day time
                    ' window in the gage file.
                    If bWriteGageFile Then
                        stationStreamW.WriteLine("Gage: " & gageValue)
                        stationStreamW.WriteLine("     Gage Type: " & "Precipitation")
                        stationStreamW.WriteLine("     Start Time: " & "1 January 2000, 00:00")
                        stationStreamW.WriteLine("     End Time: " & "2 January 2000, 00:00")
                        stationStreamW.WriteLine("End:")
                        stationStreamW.WriteLine("")
                    End If
                    polyGagesFeat = polyGagesCursor.NextFeature
                End While
                ' We can manually release the cursor
                ReleaseComObject(polyGagesCursor)
                polyGagesCursor = Nothing

                ' This block fixes the options written for the precipitation method: weighting
                ' scheme on, missing data set to zero, no indexing, no depth override.
                metStreamW.WriteLine("Precip Method Parameters: " & modelname)
                metStreamW.WriteLine("   Use GARNEMEX1 Weighting Scheme: " & "Yes")
                metStreamW.WriteLine("   Set Missing Data to Zero: " & "Yes")
                metStreamW.WriteLine("   Use Indexing: " & "No")
                metStreamW.WriteLine("   Allow Depth Override: " & "No")
                metStreamW.WriteLine("End:")
                metStreamW.WriteLine("")

                ' recreate the query cursor
                ReleaseComObject(subbasinsCursor)
                subbasinsCursor = fcSubbasin.Search(Nothing, False)
                subbasinsFeat = subbasinsCursor.NextFeature
                ' Join intersect object class to subbasin class 
                relationshipClass1 = GDBHelper.JoinObjectClassesInMemory(intersectFc, fcSubbasin, esriRelCardinality.esriRelCardinalityOneToOne, keyToField.Name, subbasinIDField.Name, tempTableName)
                ' Join GagePoly object class to Intersect class 
                relationshipClass = GDBHelper.JoinObjectClassesInMemory(intersectFc, gagePolyFC, esriRelCardinality.esriRelCardinalityOneToOne, keyFromField.Name, gageIDField.Name, tempTableName)
                While Not subbasinsFeat Is Nothing
                    subbasinCount = subbasinCount + 1
                    ' Operation is cancelled here
                    If Not pTrackCancel.Continue Then
                        msg = "Operation cancelled by the user!"
                        exc = New ApplicationException(msg)
                        Throw exc
                    End If
                    ' The subbasin name is both the met file key and the only identifier written,
                    ' so a null name stops the run.
                    subbasin = subbasinsFeat.Value(subbasinNameField.index)
                    If IsDBNull(subbasin) Then
                        subbasinNullFound = True
                        MsgBox("Subbasin with Null name found. Assign names and try again!", MsgBoxStyle.OkOnly, title)
                        GageWeightsWk = ApFramework9.ApKeyConstants.apOperationCancelledError
                        Exit Function
                    End If
                    metStreamW.WriteLine("Subbasin: " & subbasin)
                    i = 0
                    ' i counts the intersection pieces handled so far. weightTo holds the running,
                    ' rounded sum of the weights already written for this subbasin.
                    weightTo = 0.0
                    ' Get related intersect polygons
                    setRelation = relationshipClass1.GetObjectsRelatedToObject(subbasinsFeat)
                    setRelation.Reset()
                    intersectFeat = setRelation.Next
                    ' gageCount is the number of intersection pieces for this subbasin. It marks
                    ' which piece is the last one and receives the remainder weight.
                    gageCount = setRelation.Count
                    While Not intersectFeat Is Nothing
                        ' Retrieve the gage polys related to current intersect polygon
                        setGages = relationshipClass.GetObjectsRelatedToObject(intersectFeat)
                        setGages.Reset()
                        ' Only the first gage related to each intersection piece is used.
                        polyGagesFeat = setGages.Next
                        gageValue = polyGagesFeat.Value(gageNameField.index)
                        If IsDBNull(gageValue) Then
                            gageNullFound = True
                            MsgBox("Gage polygon with Null name found. Assign names and try again!", MsgBoxStyle.OkOnly, title)
                            GageWeightsWk = ApFramework9.ApKeyConstants.apOperationCancelledError
                            Exit Function
                        End If
                        '
                        i = i + 1
                        '
                        pctToValue = intersectFeat.Value(pctToField.index)
                        If IsDBNull(pctToValue) Then
                            MsgBox("Intersect polygon with Null value found for PctTo field. Please run the intersection and try again!", MsgBoxStyle.OkOnly, title)
                            GageWeightsWk = ApFramework9.ApKeyConstants.apOperationCancelledError
                            Exit Function
                        Else
                            ' PctTo is a percentage and is scaled to a fraction, then rounded to
                            ' four decimals.
                            pctTo = pctToValue / 100
                            weight = CDbl(Format(pctTo, "0.0000"))
                            ' Every piece except the last gets its own rounded fraction. The last
                            ' gets one minus the running sum, so the weights add up to exactly 1.
                            ' For PctTo values 33.333, 33.333 and 33.334: piece one is 0.3333 (sum
                            ' 0.3333), piece two is 0.3333 (sum 0.6666), and piece three becomes 1
                            ' − 0.6666 = 0.3334. With a single piece, the weight is 1.
                            If i <> gageCount Then
                                weightTo = weightTo + weight
                                weightTo = CDbl(Format(weightTo, "0.0000"))
                            Else
                                weight = CDbl(Format(1.0 - weightTo, "0.0000"))
                            End If
                        End If
                        metStreamW.WriteLine("   Gage: " & gageValue)
                        ' The weight is written with a decimal point whatever the culture.
                        metStreamW.WriteLine("   Volume Weight: " & weight.ToString(Globalization.CultureInfo.InvariantCulture))
                        ' The temporal distribution weight is written with no value for every
                        ' gage.
                        metStreamW.WriteLine("   Temporal Distribution Weight: ")
                        intersectFeat = setRelation.Next
                    End While
                    ' A subbasin with no intersection pieces still gets a "Subbasin:" line and
                    ' "End:", with no gage lines between them.
                    metStreamW.WriteLine("End:")
                    subbasinsFeat = subbasinsCursor.NextFeature
                    If status > 1 Then
                        pStepProg.Step()
                        ' The message shows how many subbasins have been processed so far.
                        pStepProg.Message = "Defining meteorologic model " & subbasinCount & ".. Hit Esc to Cancel"
                    End If
                End While
                ' We can manually release the cursor
                ReleaseComObject(subbasinsCursor)
                subbasinsCursor = Nothing
                ' Throw out a message if any subbasin with null names are skipped and inform the user
                If subbasinNullFound Then
                    MsgBox("Subbasins with Null name are skipped and no entry is made in the met file!", MsgBoxStyle.OkOnly, title)
                    GageWeightsWk = ApFramework9.ApKeyConstants.apOperationCancelledError
                    Exit Function
                End If
                '
                If bWriteGageFile Then
                    msg = "Following met and gage files are successfully created!"
                    msg = msg & vbNewLine & "Met file " & weightFilename & "."
                    msg = msg & vbNewLine & "Gage file " & gageFileName & "."
                    MsgBox(msg, MsgBoxStyle.OkOnly, title)
                Else
                    MsgBox("Met file " & weightFilename & " is successfully created!", MsgBoxStyle.OkOnly, title)
                End If
                ' Because this is the cancel code, GageWeightsWp shows no completion or error
                ' message after the summary above.
                GageWeightsWk = ApFramework9.ApKeyConstants.apOperationCancelledError
                Exit Function
            End With
        Catch ex As Exception
            ' Check if editing is on, in a session opened during the run
            If ApConfig.Editor.EditState = esriEditState.esriStateEditing AndAlso Not bUserEditing Then
                ApConfig.Editor.StopOperation("")
                ApConfig.Editor.StopEditing(False)
            End If

            ' Throw the exception to the next level
            GageWeightsWk = ApFramework9.ApKeyConstants.apCreateMetfileError
            ' Rethrowing sends the error to GageWeightsWp, which shows it in a message box.
            Throw (ex)
        Finally
            If Not pStepProg Is Nothing Then pStepProg.Hide()
            ' Clear the cursor
            If Not polyGagesCursor Is Nothing Then
                ReleaseComObject(polyGagesCursor)
                polyGagesCursor = Nothing
            End If
            If Not subbasinsCursor Is Nothing Then
                ReleaseComObject(subbasinsCursor)
                subbasinsCursor = Nothing
            End If
            ' Flushing before closing makes sure buffered lines reach the met file, including
            ' after an early exit.
            If Not metStreamW Is Nothing Then
                metStreamW.Flush()
                metStreamW.Close()
                metStreamW = Nothing
            End If
            If Not metFile Is Nothing Then
                metFile.Close()
                metFile = Nothing
            End If
            ' The gage writer exists only when bWriteGageFile was set, hence the null check.
            If Not stationStreamW Is Nothing Then
                stationStreamW.Flush()
                stationStreamW.Close()
                stationStreamW = Nothing
            End If
            If Not stationFile Is Nothing Then
                stationFile.Close()
                stationFile = Nothing
            End If
            ' The active view comes from OnClick, so the function depends on OnClick having run
            ' first.
            m_activeview.Refresh()
        End Try
    End Function

End Class
