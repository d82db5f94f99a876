' Adds an ArcMap command that breaks each subbasin polygon's share of a land-use/soil grid down by
' grid value and writes one statistics row per value into a table. OnClick captures the current
' map and view, then hands off to LUSoilCNStatisticsWp. That method checks the framework and the
' unique-ID extension, and asks the framework wrapper for the three tagged layers and their field
' mappings. It then calls LUSoilCNStatisticsWk, which clips the grid to each subbasin, derives
' area and percent area per value, and splits the LUSOIL code into land use, soil code and curve
' number. Rows are stored inside an edit session, and failures travel back as exceptions.
Imports ESRI

Imports ESRI.ArcGIS
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.CatalogUI
Imports ESRI.ArcGIS.DataSourcesFile
Imports ESRI.ArcGIS.DataSourcesGDB
Imports ESRI.ArcGIS.Catalog
Imports ESRI.ArcGIS.DataSourcesRaster
Imports ESRI.ArcGIS.GeoAnalyst
Imports ESRI.ArcGIS.SpatialAnalyst


''' <summary>
''' The ComClass attribute exposes the command to COM under the three GUIDs below. BaseCommand has
''' ArcMap call OnCreate once and OnClick on each click.
''' </summary>
<ComClass(CNBasinStatistics.ClassId, CNBasinStatistics.InterfaceId, CNBasinStatistics.EventsId)> _
Public Class CNBasinStatistics
    Inherits ESRI.ArcGIS.Utility.BaseClasses.BaseCommand

    ''' <summary>
    ''' These GUIDs fix the COM identity of the class, its interface and its events. Changing any of
    ''' them makes it a different COM class to whatever was registered against the old values.
    ''' </summary>
    Public Const ClassId As String = "777ED1F1-6AA1-4FEE-B973-1D04938515D5"
    Public Const InterfaceId As String = "8C23CFF3-30FF-4A6A-860C-4043C030F275"
    Public Const EventsId As String = "4616045B-E273-4ECD-B45C-13F873ACBA51"

    Private m_app As IApplication
    ''' <summary>
    ''' m_doc, m_map and m_activeview are reset on every OnClick. LUSoilCNStatisticsWk uses m_map,
    ''' m_activeview and m_mousecursor, so it needs OnClick to have run first even though it is
    ''' Public.
    ''' </summary>
    Private m_doc As IMxDocument
    Private m_map As IMap
    Private m_activeview As IActiveView
    Private m_hmsConfig As HMSConfig
    Private m_mousecursor As IMouseCursor
    Private m_hmsFunctions As New HMSFunctions
    ''' <summary>
    ''' Help topic for the dialog, taken from configuration in OnCreate and falling back to the
    ''' caption.
    ''' </summary>
    Private m_helpTopic As String
    ''' <summary>
    ''' Shared helper used by the worker to register the output table as versioned and to set the
    ''' raster analysis extent.
    ''' </summary>
    Private m_utilsGen As ApFramework9.ApUtilsGen = New ApFramework9.ApUtilsGenClass

    Public Sub New()
    End Sub

    Public Overrides Sub OnCreate(ByVal hook As Object)
        m_app = CType(hook, IApplication)
        ' The configuration object is built before the category is read from it, so this line must
        ' stay ahead of m_category.
        m_hmsConfig = New HMSConfig(m_app, True, "hms")
        Me.m_bitmap = Nothing
        Me.m_category = m_hmsConfig.ToolsCategory
        m_caption = "CN Basin Statistics"
        m_message = "CN Basin Statistics"
        m_name = m_category & "_" & m_caption   'localizable text 
        m_toolTip = m_caption
        m_helpFile = ApConfig.helpFileName
        m_helpTopic = ApConfig.apProgMgr.GetFunctionParam(ApConfig.configNodeName, "CNBasinStatistics", _
                                                         ApConfig.apProgMgr.GetResString(ApFramework9.ApKeyConstants.KEY_FUNCTION_ITEM), "")
        ' An empty configured topic is replaced by the caption, so dialogSpec always carries a
        ' non-empty help topic.
        m_helpTopic = IIf(m_helpTopic = "", m_caption, m_helpTopic)
    End Sub

    Public Overrides Sub OnClick()
        Try
            m_doc = CType(m_app.Document, IMxDocument)
            m_map = m_doc.FocusMap
            m_activeview = CType(m_map, IActiveView)
            m_mousecursor = New MouseCursor
            ' The cursor is set before the long-running work starts; the worker sets it again at
            ' later stages.
            m_mousecursor.SetCursor(2)
            LUSoilCNStatisticsWp()
        Catch ex As Exception
            ' An exception whose message matches the user-quit error number, compared
            ' case-insensitively, is treated as a cancel and shown to no one.
            If StrComp(ex.Message, QuareVik.ApConstant.User_Quit_Error_Number, CompareMethod.Text) <> 0 Then
                Call MsgBox(ex.Message, MsgBoxStyle.Information, m_caption)
            End If
        Finally
        End Try
    End Sub

    ''' <summary>
    ''' Completion and error boxes appear only when silent equals Produce_Error_Message; any other
    ''' value runs the computation without them.
    ''' </summary>
    Private Sub LUSoilCNStatisticsWp(Optional ByVal silent As Integer = QuareVik.ApConstant.Produce_Error_Message)
        Dim apLayers As ApFramework9.ApLayers
        Dim dcLayers As ApFramework9.dCollection
        Dim e As ApplicationException
        Dim layerFilter, defaultNames, layerCaptions As String
        Dim layerTags, creationTypes, featureTypes, inputFlags As String
        Dim layerNames, geometryTypes, layerTypes As String
        Dim layerSpec() As Object

        Dim mapName As String
        Dim dialogSpec() As Object
        Dim fieldSpecs As Collection
        Dim msg As String
        Dim funcTitle As String
        Dim retFun As Long
        Dim uid As ESRI.ArcGIS.esriSystem.UID
        Dim uidv As ApUniqueIDMgrExt.UniqueIDMgr
        Dim dialogMode As String

        Try
            ' Without the program manager, none of the ApConfig lookups below can run, so the
            ' method stops here.
            If ApConfig.apProgMgr Is Nothing Then
                Call MsgBox("ApFramework9 is not loaded, load the framework and try again!")
                Exit Sub
            End If
            uid = New ESRI.ArcGIS.esriSystem.UID
            uid.Value = "ApUniqueIDMgrExt.UniqueIDMgr"
            ' The extension is located by its ProgID string; a Nothing result stops the run before
            ' any dialog opens.
            uidv = CType(ApConfig.Editor.FindExtension(uid), ApUniqueIDMgrExt.UniqueIDMgr)
            If uidv Is Nothing Then
                Call MsgBox("UniqueIDMgrExt is not found, load the extension and try again!")
                Exit Sub
            End If


            ' The comma-separated lists in layerSpec line up by position with layerTags. For
            ' example, the third entry of inputFlags and creationTypes belongs to CNStat.
            layerTags = "Subbasin,SoilLUCNGrid,CNStat"
            inputFlags = "1,1,0"
            creationTypes = "0,0,3"
            layerTypes = ""
            geometryTypes = ""
            featureTypes = ""
            layerFilter = ""
            defaultNames = ""
            layerCaptions = ""
            layerNames = ""
            layerSpec = {layerTags, inputFlags, creationTypes, _
                        layerTypes, geometryTypes, featureTypes, _
                        layerFilter, defaultNames, layerCaptions, layerNames}
            funcTitle = "Curve Number Statistics"
            mapName = ApConfig.apProgMgr.GetElementName(ApConfig.apProgMgr.pMxDoc.FocusMap)
            dialogMode = CStr(1)

            ' Dialog settings: title, full help file path, help topic, mode, the focus map's name
            ' and the configuration node name.
            dialogSpec = {funcTitle, ApConfigBasic.getAppPath & ApConfig.helpFileName, _
                    m_helpTopic, dialogMode, mapName, _
                    ApConfig.configNodeName}
            ' Each spec starts with a layer tag and a field tag. The worker later looks up
            ' HYDROID, LANDUSE, SOILCODE, BASINCN, CUMAREA, PCTAREA and DRAINID by these exact
            ' tags, so renaming a tag here breaks that lookup.
            fieldSpecs = New Collection
            With fieldSpecs
                .Add("Subbasin,HYDROID, 1, 3, 12, 2, 1, HydroID, HydroID, HydroID")
                .Add("CNStat,LANDUSE, 0, 3, 12, 2, 1, LandUse, LandUse, LandUse")
                .Add("CNStat,SOILCODE, 0, 4, 50, 2, 1, SoilCode, SoilCode, SoilCode")
                .Add("CNStat,BASINCN, 0, 3, 12, 2, 1, BasinCN, BasinCN, BasinCN")
                .Add("CNStat,CUMAREA, 0, 3, 12, 2, 1, CumArea, CumArea, CumArea")
                .Add("CNStat,PCTAREA, 0, 3, 12, 2, 1, PctArea, PctArea, PctArea")
                .Add("CNStat,DRAINID, 0, 3, 12, 2, 1, DrainID, DrainID, DrainID")
            End With

            ' The returned collection holds the resolved layers at Value(0) and an error object at
            ' Value(1) when no layers were returned.
            dcLayers = m_hmsFunctions.GetApLayersByWrapper(ApConfig.apProgMgr, layerSpec, dialogSpec, fieldSpecs)
            If dcLayers Is Nothing Then
                msg = "Problem with input themes.  Operation cancelled!"
                e = New ApplicationException(msg)
                Throw e
            Else
                apLayers = dcLayers.Value(0)
                ' When both the layers and the error are Nothing, no branch applies and the method
                ' ends without a message.
                If apLayers Is Nothing Then
                    Dim apError As ApFramework9.ApError = dcLayers.Value(1)
                    If Not apError Is Nothing Then
                        msg = "Problem with input themes.  Operation cancelled!"
                        ' A user quit ends the method quietly; any other error number is prefixed
                        ' to the message and raised.
                        If apError.Number <> ApConstant.User_Quit_Error_Number Then
                            msg = apError.toString & " " & msg
                            e = New ApplicationException(msg)
                            Throw e
                        Else
                            Exit Sub
                        End If
                    End If
                Else
                    If apLayers.Count = 0 Then
                        msg = "Problem with input layers,Operation cancelled!"
                        e = New ApplicationException(msg)
                        Throw e
                    End If
                    ' The worker returns 0 when it finishes. On failure it rethrows instead of
                    ' returning, so the error comes through the Catch below rather than through
                    ' retFun.
                    retFun = LUSoilCNStatisticsWk(apLayers, funcTitle)
                    If retFun <> ApConstant.User_Quit_Error_Number Then
                        If silent = ApConstant.Produce_Error_Message Then
                            If retFun = 0 Then
                                Call MsgBox("Curve number statistics computation is completed!", MsgBoxStyle.Information, funcTitle)
                            Else
                                Call MsgBox("Error occurred while curve number statistics computation!", MsgBoxStyle.Information, funcTitle)
                            End If
                        End If
                    End If
                End If
            End If
            Exit Sub

        Catch ex As Exception
            ' Every exception from this method and the worker ends here and is shown under this
            ' title, so OnClick's handler is not reached by them.
            MsgBox(ex.Message, MsgBoxStyle.Information, "GenerateLUSTWp")
            Exit Sub
        End Try

    End Sub

    ''' <summary>
    ''' Returns 0 after all rows are stored. Any failure rolls back the open edit session and is
    ''' rethrown to the caller.
    ''' </summary>
    Public Function LUSoilCNStatisticsWk(ByVal apLayers As ApFramework9.ApLayers, ByVal title As String) As Long
        Dim pFCursor As ESRI.ArcGIS.Geodatabase.IFeatureCursor = Nothing
        Dim pStepProgressor As ESRI.ArcGIS.esriSystem.IStepProgressor = Nothing
        Dim cur1 As ESRI.ArcGIS.Geodatabase.ICursor = Nothing
        Dim rowcursor1 As ESRI.ArcGIS.Geodatabase.ICursor = Nothing

        Dim i As Long
        Dim pcnt As Long = 0
        Dim nextArea As Double
        Dim cellSizex As Double

        Dim cnstatApLayer As ApFramework9.ApLayer

        Dim landCNTable As ITable

        Dim nextCount As Long
        Dim cnstatDataset As IDataset
        Dim msg As String
        Dim e As ApplicationException

        Dim distFeature As IPolygon

        Dim cFeatureClass As IFeatureClass
        Dim searchSubbasinRow As IFeature
        Dim lusoilRow As IRow
        Dim aValue As Object
        Dim subbasinFeatLayer As IFeatureLayer
        Dim pctArea As Double
        Dim nextValue1 As Long
        Dim nSort As System.Collections.SortedList
        Dim nKeys As System.Collections.ICollection
        Dim nCollRec As Collection
        Dim nextRow As IRow
        Dim subbasinLayer, landcnLayer As ApFramework9.ApLayer
        Dim subbasinFields_DrainID As Long
        Dim cnstatFields_DrainId, cnstatFields_LU, cnstatFields_SOIL, cnstatFields_CN, cnstatFields_Cum_Area, cnstatFields_PctArea As Long

        Dim lndCnGridRaster As IGeoDataset
        Dim lndCnGridRasterLayer As IRasterLayer
        Dim newLuSoilGridRaster As IRaster
        Dim drainId As Long
        Dim nextLuSoil As String
        Dim splitArray() As String

        Dim total_area As Long
        Dim statusbar As ESRI.ArcGIS.esriSystem.IStatusBar
        Dim valuerastprop, rastprop1 As IRasterProps
        Dim valuerastcol, rastcolb1 As IRasterBandCollection
        Dim valueiband, iband1 As IRasterBand
        Dim lndCnGridTable, itable1 As ESRI.ArcGIS.Geodatabase.ITable
        Dim trackcancel As ESRI.ArcGIS.esriSystem.ITrackCancel
        Dim iRow As IRow
        Dim cnStatsFilter As IQueryFilter
        Dim landTblValueFldIdx, landTblCountFldIdx, lusoilFldIdx As Long

        Dim newlurasterlayer As IRasterLayer

        Dim rasterAnalysisEnv As IRasterAnalysisEnvironment
        Dim extractOp As ESRI.ArcGIS.SpatialAnalyst.IExtractionOp
        Dim editStarted As Boolean

        Try
            subbasinLayer = apLayers.GetApLayerByTagName("Subbasin")
            subbasinFeatLayer = subbasinLayer.pLayer
            cFeatureClass = subbasinFeatLayer.FeatureClass
            ' Field indexes are refreshed against the live feature class before any .index is read
            ' below.
            subbasinLayer.Fields.UpdateFieldsIndex(cFeatureClass)
            landcnLayer = apLayers.GetApLayerByTagName("SoilLUCNGrid")
            lndCnGridRasterLayer = landcnLayer.pLayer
            lndCnGridRaster = lndCnGridRasterLayer.Raster
            cnstatApLayer = apLayers.GetApLayerByTagName("CNStat")
            landCNTable = cnstatApLayer.pTable

            ' The subbasin's HYDROID value is what gets written to the output DRAINID field.
            subbasinFields_DrainID = subbasinLayer.Fields.GetApFieldByTagName("HYDROID").index
            cnstatFields_PctArea = cnstatApLayer.Fields.GetApFieldByTagName("PCTAREA").index
            cnstatFields_Cum_Area = cnstatApLayer.Fields.GetApFieldByTagName("CUMAREA").index
            cnstatFields_LU = cnstatApLayer.Fields.GetApFieldByTagName("LANDUSE").index
            cnstatFields_CN = cnstatApLayer.Fields.GetApFieldByTagName("BASINCN").index
            cnstatFields_SOIL = cnstatApLayer.Fields.GetApFieldByTagName("SOILCODE").index
            cnstatFields_DrainId = cnstatApLayer.Fields.GetApFieldByTagName("DRAINID").index

            Dim fSelect As IFeatureSelection = subbasinFeatLayer
            Dim selectionSet As ISelectionSet = fSelect.SelectionSet
            Dim ssCount As Long = selectionSet.Count
            ' With no selection, every subbasin is processed. Select with a Nothing filter takes
            ' all features into an ID set in the scratch workspace, and ssCount becomes the
            ' feature count.
            If ssCount = 0 Then
                Dim scratchWorkspaceFactory As ESRI.ArcGIS.Geodatabase.IScratchWorkspaceFactory = New ESRI.ArcGIS.DataSourcesGDB.ScratchWorkspaceFactory
                Dim scratchworkspace As IWorkspace = scratchWorkspaceFactory.DefaultScratchWorkspace
                selectionSet = cFeatureClass.Select(Nothing, _
                    esriSelectionType.esriSelectionTypeIDSet, _
                    esriSelectionOption.esriSelectionOptionNormal, _
                    scratchworkspace)
                ssCount = selectionSet.Count
            End If

            ' A Nothing filter returns every feature in the set.
            selectionSet.Search(Nothing, False, pFCursor)

            statusbar = m_app.StatusBar
            pStepProgressor = statusbar.ProgressBar
            pStepProgressor.Show()
            ' ssCount is the number of subbasins processed: the user's selection, or every
            ' subbasin when nothing was selected.
            If ssCount > 1 Then
                ' The range is set only for more than one subbasin. A single subbasin shows the
                ' bar without a range or step messages.
                pStepProgressor.MaxRange = ssCount
                pStepProgressor.MinRange = 0
                pStepProgressor.Message = "Computing cn statistics.."
                pStepProgressor.StepValue = 1
                pStepProgressor.Position = 0
            End If

            m_mousecursor.SetCursor(2)
            m_app.StatusBar.Message(0) = "Computing cn statistics.."

            searchSubbasinRow = pFCursor.NextFeature
            ' The output table is cast to IDataset so its workspace can be used for the edit
            ' session.
            cnstatDataset = landCNTable

            Dim editWorkspace As IWorkspace = cnstatDataset.Workspace
            ' Registration as versioned comes before StartEditing. editStarted records that this
            ' method opened the session, which the Catch checks before stopping it.
            Call m_utilsGen.Try2RegisterAsVersioned(cnstatDataset, True)
            ApConfig.Editor.StartEditing(editWorkspace)
            editStarted = True
            ApConfig.Editor.StartOperation()

            i = 0
            trackcancel = New ESRI.ArcGIS.Display.CancelTracker
            m_mousecursor.SetCursor(2)
            ' The analysis extent starts as the whole grid and is narrowed to each subbasin's
            ' envelope inside the loop.
            rasterAnalysisEnv = m_utilsGen.SetAnalysisEnvironment(lndCnGridRaster, Nothing)
            valuerastprop = CType(lndCnGridRaster, ESRI.ArcGIS.DataSourcesRaster.IRasterProps)
            valuerastcol = CType(valuerastprop, IRasterBandCollection)
            valueiband = valuerastcol.Item(0)
            ' Casting the first band to ITable gives the grid's attribute table. The VALUE and
            ' COUNT indexes found on it are also used on each clipped raster's table, so both
            ' tables are read with the same field positions.
            lndCnGridTable = CType(valueiband, ITable)
            ' Only the X cell size is used, and area is computed as its square. Non-square cells
            ' would be measured by their width alone.
            cellSizex = valuerastprop.MeanCellSize.X
            If lndCnGridTable Is Nothing Then
                msg = "Landuse Soil grid does not have table!"
                e = New ApplicationException(msg)
                Throw e
            End If
            landTblValueFldIdx = lndCnGridTable.FindField("VALUE")
            landTblCountFldIdx = lndCnGridTable.FindField("COUNT")

            ' LUSOIL is read only from this full-grid table, matched by VALUE, because the clipped
            ' tables are read only for VALUE and COUNT.
            lusoilFldIdx = lndCnGridTable.FindField("LUSOIL")
            If lusoilFldIdx = -1 Then
                msg = "Landuse Soil grid does not have LUSOIL field!"
                e = New ApplicationException(msg)
                Throw e
            End If
            Do Until searchSubbasinRow Is Nothing
                pcnt = pcnt + 1
                i = i + 1
                ' The tracker is polled once per subbasin, so a cancel takes effect between
                ' subbasins. Rows already stored in the open session are then discarded by the
                ' Catch.
                If trackcancel.Continue = False Then
                    msg = "Operation cancelled by the user!"
                    e = New ApplicationException(msg)
                    Throw e
                End If
                distFeature = searchSubbasinRow.ShapeCopy
                ' The extent is set to this subbasin's envelope before the grid is clipped, which
                ' limits the work to that area.
                rasterAnalysisEnv = m_utilsGen.SetAnalysisEnvironment(lndCnGridRaster, distFeature.Envelope)

                aValue = searchSubbasinRow.Value(subbasinFields_DrainID)
                ' A null HYDROID aborts the whole run rather than skipping the subbasin.
                If IsDBNull(aValue) Then
                    msg = "Subbbasin DrainID is null!"
                    e = New ApplicationException(msg)
                    Throw e
                End If

                drainId = aValue
                extractOp = New ESRI.ArcGIS.SpatialAnalyst.RasterExtractionOp
                ' The grid is clipped to the subbasin polygon; the argument 6 is passed as given.
                newLuSoilGridRaster = ApFunctions.extractByPolygon(lndCnGridRaster, distFeature, 6)
                newlurasterlayer = New ESRI.ArcGIS.Carto.RasterLayer
                ' In any debug mode other than NODEBUG, each clipped raster is added to the map
                ' for inspection.
                If ApConfig.apProgMgr.iProgDebug <> ApConstant.NODEBUG Then
                    newlurasterlayer.CreateFromRaster(newLuSoilGridRaster)
                    m_map.AddLayer(newlurasterlayer)
                End If

                rastprop1 = newLuSoilGridRaster
                rastcolb1 = rastprop1
                iband1 = rastcolb1.Item(0)
                itable1 = iband1

                If itable1 Is Nothing Then
                    msg = "Landuse Soil grid does not have table!"
                    e = New ApplicationException(msg)
                    Throw e
                End If
                ' First pass: summing COUNT over the clipped table gives the subbasin's total cell
                ' count, the denominator for the percentages below.
                rowcursor1 = itable1.Search(Nothing, False)
                iRow = rowcursor1.NextRow
                total_area = 0
                Do While Not iRow Is Nothing
                    nextCount = CLng(iRow.Value(landTblCountFldIdx))
                    total_area = total_area + nextCount
                    iRow = rowcursor1.NextRow
                Loop
                ReleaseComObject(rowcursor1)
                rowcursor1 = Nothing

                rowcursor1 = itable1.Search(Nothing, False)
                iRow = rowcursor1.NextRow
                nSort = New System.Collections.SortedList
                Do While Not iRow Is Nothing
                    nextValue1 = CLng(iRow.Value(landTblValueFldIdx))
                    nextCount = CLng(iRow.Value(landTblCountFldIdx))
                    ' Example: with a 30-unit cell, a COUNT of 100 gives an area of 100 × 900 =
                    ' 90000. If total_area is 400, the percentage is 100 / 400 × 100 = 25.
                    nextArea = nextCount * cellSizex ^ 2
                    pctArea = (nextCount / total_area) * 100
                    cnStatsFilter = New ESRI.ArcGIS.Geodatabase.QueryFilter
                    cnStatsFilter.WhereClause = "VALUE = " & CStr(nextValue1)
                    ' The VALUE filter picks this value's row in the full-grid table. When no row
                    ' matches, the value is left out of the output even though its cells were
                    ' counted in total_area.
                    cur1 = lndCnGridTable.Search(cnStatsFilter, False)
                    lusoilRow = cur1.NextRow
                    If Not lusoilRow Is Nothing Then
                        nextLuSoil = CStr(lusoilRow.Value(lusoilFldIdx))
                        ' The LUSOIL code is split on underscores. Part 0 becomes LANDUSE, part 1
                        ' SOILCODE and part 2 BASINCN; a code like A_B_30 gives A, B and 30. A
                        ' code with fewer than three parts raises an index error and ends the run.
                        splitArray = nextLuSoil.Split("_"c)
                        ' The record uses the Collection's 1-based order: drain ID, land use, soil
                        ' code, curve number, area, percent. Items 1 to 6 below depend on this
                        ' order.
                        nCollRec = New Collection
                        nCollRec.Add(drainId)
                        nCollRec.Add(splitArray(0))
                        nCollRec.Add(splitArray(1))
                        nCollRec.Add(splitArray(2))
                        nCollRec.Add(nextArea)
                        nCollRec.Add(pctArea)
                        ' Keying by grid value makes the rows come out in ascending VALUE order;
                        ' adding a key twice would throw.
                        nSort.Add(nextValue1, nCollRec)
                        nCollRec = Nothing
                    End If
                    ReleaseComObject(cur1)
                    cur1 = Nothing
                    iRow = rowcursor1.NextRow
                Loop
                nKeys = nSort.Keys
                For Each nextValue1 In nKeys
                    nCollRec = nSort.Item(nextValue1)
                    ' One output row is created and stored per grid value for this subbasin.
                    nextRow = landCNTable.CreateRow
                    nextRow.Value(cnstatFields_DrainId) = nCollRec.Item(1)
                    nextRow.Value(cnstatFields_LU) = nCollRec.Item(2)
                    nextRow.Value(cnstatFields_SOIL) = nCollRec.Item(3)
                    nextRow.Value(cnstatFields_CN) = nCollRec.Item(4)
                    nextRow.Value(cnstatFields_Cum_Area) = nCollRec.Item(5)
                    nextRow.Value(cnstatFields_PctArea) = nCollRec.Item(6)
                    nextRow.Store()
                Next nextValue1
                nSort = Nothing
                ReleaseComObject(rowcursor1)
                rowcursor1 = Nothing
                ' The next feature is fetched before the progress and batch checks, so the Do
                ' Until test sees Nothing after the last subbasin.
                searchSubbasinRow = pFCursor.NextFeature
                If ssCount > 1 Then
                    pStepProgressor.Step()
                    pStepProgressor.Message = "Computing cn statistics " & i & ".. Hit Esc to Cancel"
                End If
                ' Every 4999 subbasins, the operation and session are saved and a new session is
                ' opened. Stored rows are committed in batches, and a later failure discards only
                ' the current batch.
                If pcnt = 4999 Then
                    ApConfig.Editor.StopOperation("")
                    ApConfig.Editor.StopEditing(True)
                    ApConfig.Editor.StartEditing(editWorkspace)
                    ApConfig.Editor.StartOperation()
                    pcnt = 0
                End If
            Loop
            ' The final partial batch is saved here before 0 is returned.
            ApConfig.Editor.StopOperation("")
            ApConfig.Editor.StopEditing(True)
            LUSoilCNStatisticsWk = 0
            ReleaseComObject(pFCursor)
            pFCursor = Nothing
        Catch ex As Exception
            ' Stop only a session that is still open; StopEditing(False) discards rows not yet
            ' saved. The exception is rethrown, so callers see it rather than the return code.
            ' A session the user had open before this one could start is left as it is.
            If editStarted AndAlso ApConfig.Editor.EditState = ESRI.ArcGIS.Editor.esriEditState.esriStateEditing Then
                ApConfig.Editor.StopOperation("")
                ApConfig.Editor.StopEditing(False)
            End If
            ' The return value is set, but the rethrow means callers receive the exception rather
            ' than this number.
            LUSoilCNStatisticsWk = ApConstant.Forced_BY_EXCEPTION_Error_Number
            Throw ex
        Finally
            ' Cleanup runs on both success and failure: the bar is hidden and any cursor still
            ' held is released.
            If (Not pStepProgressor Is Nothing) Then
                pStepProgressor.Hide()
            End If
            If (Not pFCursor Is Nothing) Then
                ReleaseComObject(pFCursor)
                pFCursor = Nothing
            End If
            If (Not rowcursor1 Is Nothing) Then
                ReleaseComObject(rowcursor1)
                rowcursor1 = Nothing
            End If
            If (Not cur1 Is Nothing) Then
                ReleaseComObject(cur1)
                cur1 = Nothing
            End If
            ' Temporary files from the clipping are removed, and the view is redrawn so the output
            ' and any debug layers appear.
            ApConfig.apProgMgr.pUtils.try2RemoveTempFiles("", "mx")
            m_activeview.Refresh()

        End Try
    End Function
End Class
