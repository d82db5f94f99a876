' Adds an ArcMap command that builds one longest flow path line per subbasin. OnClick stores the
' document, focus map and active view in fields, then calls LongestFlowpathWp. That method checks
' that the framework and the unique-ID extension are loaded, resolves the DEM, flow direction
' grid, subbasin and output layers through a layer dialog, and passes them to LongestFlowpathWk.
' LongestFlowpathWk derives flow-length rasters over the chosen subbasins, traces paths from the
' cells of maximum flow length and writes them inside an edit session. It then clips, attributes
' and de-duplicates the paths per subbasin. Errors appear as message boxes unless their text
' equals the user-quit code.
Imports System.Runtime.InteropServices
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.SpatialAnalyst
Imports ESRI.ArcGIS.GeoAnalyst
Imports ESRI.ArcGIS.Editor
Imports ApFramework9
Imports ApUniqueIDMgrExt

''' <summary>
''' The three constants below feed this attribute, so the COM registration and the region's GUID
''' values must stay in step.
''' </summary>
<ComClass(LongestFlowPath.ClassId, LongestFlowPath.InterfaceId, LongestFlowPath.EventsId)> _
Public Class LongestFlowPath
    Inherits ESRI.ArcGIS.Utility.BaseClasses.BaseCommand

#Region "COM GUIDs"
    ' These  GUIDs provide the COM identity for this class 
    ' and its COM interfaces. If you change them, existing 
    ' clients will no longer be able to access the class.
    Public Const ClassId As String = "6FF0A871-7F14-4A52-8954-1A26B1C740BF"
    Public Const InterfaceId As String = "CCEA13F5-41DA-40BC-9259-A50C33065D63"
    Public Const EventsId As String = "D8E746B1-0BF4-4B07-9AAB-81C14D7E3F73"
#End Region

    ''' <summary>
    ''' These document, map and view fields are empty until OnClick runs. LongestFlowpathWk is
    ''' public, but it reads m_map, m_doc and m_activeview, so it depends on OnClick having set them
    ''' first.
    ''' </summary>
    Private m_app As IApplication
    Private m_doc As IMxDocument
    Private m_map As IMap
    Private m_activeview As IActiveView
    Private m_hmsConfig As HMSConfig
    ''' <summary>
    ''' The cursor is created in OnClick and set again before each long raster step, because ArcMap
    ''' can restore the default cursor while the work runs.
    ''' </summary>
    Private m_mousecursor As IMouseCursor
    Private m_hmsFunctions As HMSFunctions
    Private m_helpTopic As String
    Private m_utilsGen As ApFramework9.ApUtilsGen
    ''' <summary>
    ''' Both helper objects are built here, before OnCreate, because OnCreate only fills in the
    ''' command's display properties.
    ''' </summary>
    Public Sub New()
        MyBase.New()
        m_hmsFunctions = New HMSFunctions
        m_utilsGen = New ApFramework9.ApUtilsGen

    End Sub
    ''' <summary>
    ''' Occurs when this command is created
    ''' </summary>
    ''' <param name="hook">Instance of the application</param>
    ''' <remarks></remarks>
    Public Overrides Sub OnCreate(ByVal hook As Object)
        ' The hook is assumed to be an IApplication. Any other hook type fails this cast, and the
        ' command is never initialised.
        m_app = DirectCast(hook, IApplication)
        m_hmsConfig = New HMSConfig(m_app, True, "hms")

        m_bitmap = Nothing
        m_category = m_hmsConfig.ToolsCategory
        m_caption = "Longest Flow Path"
        m_message = "Longest Flow Path"
        ' The command name joins the category and caption, for example "<category>_Longest Flow
        ' Path", so it keeps the category string read from m_hmsConfig.
        m_name = m_category & "_" & m_caption
        m_toolTip = m_caption
        m_helpFile = ApConfig.helpFileName
        ' The help topic comes from the framework configuration under the key "LongestFlowPath".
        ' The parameter name comes from resource string 102.
        m_helpTopic = ApConfig.apProgMgr.GetFunctionParam(ApConfig.configNodeName, "LongestFlowPath", _
                                                                              ApConfig.apProgMgr.GetResString(102), "")
        ' An empty configured topic falls back to the caption. LongestFlowpathWp later turns its
        ' spaces into underscores, so "Longest Flow Path" becomes the anchor "Longest_Flow_Path".
        m_helpTopic = IIf(m_helpTopic = "", m_caption, m_helpTopic)

    End Sub

    Public Overrides Sub OnClick()
        Try

            ' The document, map and view are captured on each click rather than in OnCreate, so
            ' the tool works against whichever map has focus when it is pressed.
            m_doc = DirectCast(m_app.Document, IMxDocument)
            m_map = m_doc.FocusMap
            m_activeview = m_map
            m_mousecursor = New MouseCursor
            m_mousecursor.SetCursor(2)
            ' Passing 0 turns on the completion and failure message boxes at the end of
            ' LongestFlowpathWp.
            LongestFlowpathWp(0)

        Catch ex As Exception
            ' StrComp returns non-zero when the strings differ. Every exception message is shown
            ' except one whose text equals the user-quit code.
            If StrComp(ex.Message, ApConstant.User_Quit_Error_Number, CompareMethod.Text) Then
                MsgBox(ex.Message, MsgBoxStyle.Information, m_caption)
            End If
        Finally
        End Try
    End Sub
    ''' <summary>
    ''' The silent argument only controls the final success or failure message. Setup errors and
    ''' thrown errors are still shown by the catch block below.
    ''' </summary>
    Private Sub LongestFlowpathWp(ByVal silent As Integer)
        Dim apLayers As ApFramework9.ApLayers
        Dim dcLayers As dCollection
        Dim layerError As ApError
        Dim localError As System.ApplicationException
        Dim layerSpec As Object()
        Dim fieldSpecs As Collection
        Dim mapName As String
        Dim title As String
        Dim dialogSpec As Object()
        Dim dialogMode As String
        Dim pActiveProjectID As String
        Try

            ' The framework's program manager must be loaded. Later calls use it for configuration
            ' values, the map name and the layer dialog.
            If (ApConfig.apProgMgr Is Nothing) Then
                MsgBox("ApFramework9 is not loaded, load the framework and try again!")
                Exit Sub
            End If
            Dim uidUniqueIDMgr As ESRI.ArcGIS.esriSystem.UID
            Dim uniqueIDMgr As ApUniqueIDMgrExt.UniqueIDMgr
            uidUniqueIDMgr = New ESRI.ArcGIS.esriSystem.UID
            uidUniqueIDMgr.Value = "ApUniqueIDMgrExt.UniqueIDMgr"
            ' The unique-ID manager is looked up as an editor extension. If it is absent the run
            ' stops before any layer is touched. The returned object is not used again in this
            ' method.
            uniqueIDMgr = ApConfig.Editor.FindExtension(uidUniqueIDMgr)
            If uniqueIDMgr Is Nothing Then
                MsgBox("UniqueIDMgrExt is not found, load the extension and try again!")
                Exit Sub
            End If
            ' The active project ID is stored per map in the framework configuration, under the
            ' "GenerateProject" function node.
            pActiveProjectID = ApConfig.apProgMgr.GetFunctionParam(ApConfig.configNodeName, "GenerateProject", "ActiveProjectID", m_map.Name)
            ' An empty ID becomes 999. A non-numeric ID fails IsNumeric, and m_hmsConfig.ProjectID
            ' keeps its previous value.
            pActiveProjectID = IIf(pActiveProjectID = "", 999, pActiveProjectID)
            If IsNumeric(pActiveProjectID) Then
                m_hmsConfig.ProjectID = CLng(pActiveProjectID)
            End If

            ' Wrapper calls
            Dim layerTags As String = "RawDEM,FlowDirGrid,Subbasin,LongestFlowpath"
            ' These comma lists run in parallel with layerTags, one position per tag, and must keep
            ' four entries in the same order.
            Dim inputFlags As String = "1,1,1,0"
            Dim creationTypes As String = "0,0,0,2"
            Dim layerTypes As String = "1,1,0,0"
            Dim geometryTypes As String = "7,7,4,3"
            Dim featureTypes As String = "1,1,1,1"
            Dim layerFilter As String = ""
            ' Only the last name gets the project ID. With ID 999 the default output name is
            ' "LongestFlowpath999", while the three input defaults stay unchanged.
            Dim defaultNames As String = "RawDEM,FlowDirGrid,Subbasin,LongestFlowpath" & m_hmsConfig.ProjectID
            Dim layerCaptions As String = "RawDEM,FlowDirGrid,Subbasin,LongestFlowpath"
            Dim layerNames As String = "RawDEM,FlowDirGrid,Subbasin,LongestFlowpath"
            ' The wrapper reads this array by position, so the ten lists must stay in this order.
            ' Each list keeps its four entries aligned with the tags.
            layerSpec = New Object() {layerTags, inputFlags, creationTypes, layerTypes, geometryTypes, featureTypes, layerFilter, defaultNames, layerCaptions, layerNames}
            title = "Longest Flow Path Computation"
            mapName = ApConfig.apProgMgr.GetElementName(ApConfig.apProgMgr.pMxDoc.FocusMap)
            dialogMode = CStr(1)
            ' The help target is the application path plus the help file, with an anchor built
            ' from the topic. Spaces in the topic are replaced with underscores and the ends are
            ' trimmed.
            dialogSpec = New Object() {title, ApConfigBasic.getAppPath & ApConfig.helpFileName & "::/GARNEMEX-GeoHMS4.2.htm#" & Replace(Trim(m_helpTopic), " ", "_"), "", dialogMode, mapName, ApConfig.configNodeName}

            ' Set up field collection of layers to be cached
            fieldSpecs = New Collection
            ' In each entry the first item is the layer tag and the second is the field tag.
            ' LongestFlowpathWk later uses that field tag to find the field with
            ' GetApFieldByTagName.
            With fieldSpecs

                ' Cache Subbasin fields
                .Add("Subbasin,HYDROID, 1, 3, 12, 2, 1, HydroID, HydroID, HydroID", Nothing, Nothing, Nothing)
                ' Cache LongestFlowpath fields
                .Add("LongestFlowpath,LONGESTFL, 0, 3, 12, 2, 1, LongestFL, LongestFL, LongestFL", Nothing, Nothing, Nothing)
                .Add("LongestFlowpath,SLP, 0, 3, 12, 2, 1, Slp, Slp, Slp", Nothing, Nothing, Nothing)
                .Add("LongestFlowpath,ELEVUP, 0, 3, 12, 2, 1, ElevUP, ElevUP, ElevUP", Nothing, Nothing, Nothing)
                .Add("LongestFlowpath,ELEVDS, 0, 3, 12, 2, 1, ElevDS, ElevDS, ElevDS", Nothing, Nothing, Nothing)
                .Add("LongestFlowpath,DRAINID, 0, 3, 12, 2, 1, DrainID, DrainID, DrainID", Nothing, Nothing, Nothing)
                .Add("LongestFlowpath,LENGTHDOWN, 0, 3, 12, 2, 1, LengthDown, LengthDown, LengthDown", Nothing, Nothing, Nothing)
            End With

            ' The returned collection carries the chosen layers at position 0. When no layers come
            ' back, an error object sits at position 1.
            dcLayers = m_hmsFunctions.GetApLayersByWrapper(ApConfig.apProgMgr, layerSpec, dialogSpec, fieldSpecs)
            If dcLayers Is Nothing Then
                Dim strMsg As String

                strMsg = "Problem with input themes.  Operation cancelled!"
                localError = New System.ApplicationException(strMsg)
                Throw localError
            End If
            ' A Nothing at position 0 means the dialog did not produce layers. The error at
            ' position 1 then decides whether that is a failure or a user cancel.
            apLayers = dcLayers.GetValue(0)
            If apLayers Is Nothing Then
                layerError = dcLayers.GetValue(1)
                If Not layerError Is Nothing Then
                    Dim strMsg As String

                    strMsg = "Problem with input themes.  Operation cancelled!"
                    ' A user cancel leaves through Exit Sub with no message. Any other error is
                    ' combined with its own text and thrown to the catch below.
                    If (layerError.Number <> ApConstant.User_Quit_Error_Number) Then
                        strMsg = layerError.toString() & " " & strMsg
                        localError = New System.ApplicationException(strMsg)
                        Throw localError
                    End If

                    Exit Sub
                End If
            Else
                ' An empty layer set is treated as a failure. LongestFlowpathWk looks up all four
                ' tags and cannot run without them.
                If apLayers.Count = 0 Then
                    Dim strMsg As String

                    strMsg = "Problem with input layers,Operation cancelled!"
                    localError = New System.ApplicationException(strMsg)
                    Throw localError
                End If

                Dim result As Long
                result = LongestFlowpathWk(apLayers, title)
                ' A user-quit result shows nothing. A result of 0 shows the completion message
                ' only when silent is 0.
                If result <> ApConstant.User_Quit_Error_Number Then
                    If result = 0 Then
                        If silent = 0 Then MsgBox("Longest flow path computation is completed!", MsgBoxStyle.Information, title)
                    Else
                        If silent = 0 Then MsgBox("Error occurred while longest flow path computation!", MsgBoxStyle.Information, title)
                    End If
                End If
            End If


        Catch ex As Exception
            ' The same user-quit filter as OnClick applies here, so a cancel that reaches this
            ' catch stays silent.
            If StrComp(ex.Message, ApConstant.User_Quit_Error_Number, CompareMethod.Text) Then
                MsgBox(ex.Message, MsgBoxStyle.Information, m_caption)
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Returns 0 on success. On failure it closes the edit session it opened and then rethrows, so
    ''' a caller receives the exception rather than the error code.
    ''' </summary>
    Public Function LongestFlowpathWk(ByVal apLayers As ApFramework9.ApLayers, ByVal title As String) As Long
        Dim modelEnv As IRasterAnalysisEnvironment
        Dim DEMLayer As ApLayer
        Dim pDEMRasterLayer As IRasterLayer
        Dim srsDEM As IGeoDataset
        Dim flowDirGridLayer As ApLayer
        Dim pRasterLayer As IRasterLayer
        Dim srsFlowdirGrid As IGeoDataset
        Dim longestFlowpathApLayer As ApLayer
        Dim longestFlowpathLayer As IFeatureLayer
        Dim longestFPFeatureClass As IFeatureClass
        Dim sbInputLayer As ApLayer
        Dim pSubbasinLayer As IFeatureLayer
        Dim sbFeatureClass As IFeatureClass
        Dim hydroIDField As ApField
        Dim longestFLField As ApField
        Dim fromElevField As ApField
        Dim toElevField As ApField
        Dim slopeField As ApField
        Dim drainIDField As ApField
        Dim lengthDownField As ApField
        Dim pIdentify As IIdentify
        Dim strError As String
        Dim dMapUnit As Double
        Dim dDemUnit As Double
        Dim dElevFactor As Double
        Dim tmpoDS As IDataset
        Dim featWs As IWorkspace
        Dim pFeatureSelection As IFeatureSelection
        Dim selectionsetSubbasin As ISelectionSet
        Dim lngCount As Long
        Dim filterOnSelected As Boolean
        Dim featureCursor As IFeatureCursor
        Dim sbFeature As IFeature
        Dim lFiltercount As Long
        Dim pLineCursor As IFeatureCursor
        Dim lfeat As IFeature
        Dim pRelationalOperatorSb As IRelationalOperator
        Dim pLineCurve As ICurve
        Dim pSubCurve As ICurve
        Dim tmpgrid As String
        Dim tmpRasDS As Object
        Dim conversionOP As IConversionOp
        Dim pFeatClassDesc As IFeatureClassDescriptor
        Dim tempPolyDS As IGeoDataset
        Dim pHydraulicOP As IHydrologyOp
        Dim pZonalOp As IZonalOp
        Dim pConditionOp As IConditionalOp
        Dim pMathOP As ILogicalOp
        Dim pDistanceOp As IDistanceOp
        Dim pFlowLength As IGeoDataset
        Dim pMaxFlowLength As IGeoDataset
        Dim SetNullExp1Grid As IGeoDataset
        Dim InletVar As IGeoDataset
        Dim tempSubbasinPoint As IGeoDataset
        Dim tempSubbasinPointFeatclass As IFeatureClass
        Dim ptempPointWfeat As IFeatureCursor
        Dim ptempPointfeat As IFeature
        Dim pPointsColl As IPointCollection
        Dim pCostPathColl As IGeometryCollection
        Dim lCostPath As Long
        Dim pCostPath As IGeometry
        Dim pCostPathfeat As IFeature
        Dim HydroIDValue As Object
        Dim pQueryFl As IQueryFilter
        Dim featWsCur As IFeatureCursor
        Dim pFeatExtend As IFeature
        Dim pFeatwStreamCur As IFeatureCursor
        Dim pfeat As IFeature
        Dim pCurve As ICurve
        Dim pCLength As Double
        Dim pPointFromID As IPoint
        Dim pRelationalOperator As IRelationalOperator
        Dim pIntersect As ITopologicalOperator
        Dim pGeometry As IGeometry
        Dim pPoint As IPoint
        Dim pArray As IArray
        Dim pRasterIdentifyObj As IRasterIdentifyObj
        Dim lFromElevAP As Double
        Dim lToElevAP As Double
        Dim flOutValue As Double
        Dim featCount As Integer
        Dim LocalError As ApplicationException
        Dim editStarted As Boolean

        Try
            'Raw DEM layer
            DEMLayer = apLayers.GetApLayerByTagName("RawDEM")
            pDEMRasterLayer = DEMLayer.pLayer
            ' The DEM raster serves as the source for ReturnMetersPerUnit. Through pIdentify, it
            ' also supplies the end-point elevations.
            srsDEM = pDEMRasterLayer.Raster

            'Flow direction grid
            flowDirGridLayer = apLayers.GetApLayerByTagName("FlowDirGrid")
            pRasterLayer = flowDirGridLayer.pLayer
            srsFlowdirGrid = pRasterLayer.Raster

            'Longest flowpath layer
            longestFlowpathApLayer = apLayers.GetApLayerByTagName("LongestFlowpath")
            longestFlowpathLayer = longestFlowpathApLayer.pLayer
            'target dataset
            longestFPFeatureClass = longestFlowpathLayer.FeatureClass
            ' Field positions are refreshed against the output class, so each index read below
            ' refers to a column of this feature class.
            longestFlowpathApLayer.Fields.UpdateFieldsIndex(longestFPFeatureClass)

            sbInputLayer = apLayers.GetApLayerByTagName("Subbasin")
            pSubbasinLayer = sbInputLayer.pLayer
            sbFeatureClass = pSubbasinLayer.FeatureClass
            sbInputLayer.Fields.UpdateFieldsIndex(sbFeatureClass)
            ' HydroID is read from each subbasin and written into the path's DRAINID. This link is
            ' how paths and subbasins are matched later.
            hydroIDField = sbInputLayer.Fields.GetApFieldByTagName("HYDROID")
            longestFLField = longestFlowpathApLayer.Fields.GetApFieldByTagName("LONGESTFL")
            fromElevField = longestFlowpathApLayer.Fields.GetApFieldByTagName("ELEVUP")
            toElevField = longestFlowpathApLayer.Fields.GetApFieldByTagName("ELEVDS")
            slopeField = longestFlowpathApLayer.Fields.GetApFieldByTagName("SLP")
            drainIDField = longestFlowpathApLayer.Fields.GetApFieldByTagName("DRAINID")
            lengthDownField = longestFlowpathApLayer.Fields.GetApFieldByTagName("LENGTHDOWN")

            pIdentify = pDEMRasterLayer

            'Return linear unit of the map projection in grid.
            strError = m_hmsFunctions.ReturnMetersPerUnit(srsDEM, m_map, dMapUnit, dDemUnit, True)
            If strError <> "" Then
                LocalError = New System.ApplicationException(strError)
                Throw LocalError
            End If
            'cell size factor
            dElevFactor = dDemUnit / dMapUnit

            'workspace to compute temp grids
            tmpoDS = longestFPFeatureClass
            ' Temporary point features are created in the output class's workspace. The same
            ' workspace is later opened for editing.
            featWs = tmpoDS.Workspace
            ' Use the selected subbasins, or all subbasins if none is selected
            pFeatureSelection = pSubbasinLayer
            selectionsetSubbasin = pFeatureSelection.SelectionSet
            lngCount = selectionsetSubbasin.Count
            ' With nothing selected, every subbasin is selected into a temporary ID set. The
            ' user's selection is then left alone at the end, because filterOnSelected is True.
            If lngCount = 0 Then
                selectionsetSubbasin = sbFeatureClass.Select(Nothing, esriSelectionType.esriSelectionTypeIDSet, esriSelectionOption.esriSelectionOptionNormal, featWs)
                filterOnSelected = True
            End If

            ' This first pass over the subbasins clears out old lines before new paths are traced.
            selectionsetSubbasin.Search(Nothing, False, featureCursor)

            sbFeature = featureCursor.NextFeature
            Do Until sbFeature Is Nothing
                'Delete lines that start or end inside the subbasin
                pLineCursor = HMSFunctions.SpatialQuery(longestFPFeatureClass, sbFeature.ShapeCopy, esriSpatialRelEnum.esriSpatialRelIntersects, lFiltercount)
                lfeat = pLineCursor.NextFeature
                pRelationalOperatorSb = sbFeature.ShapeCopy
                Do Until lfeat Is Nothing
                    pLineCurve = lfeat.ShapeCopy
                    ' Cutting 0.1% from each end of the line, as ratios, tests points just inside
                    ' its ends. A line whose end vertex sits exactly on the subbasin edge can
                    ' still be caught.
                    pLineCurve.GetSubcurve(0.001, 0.999, True, pSubCurve)
                    If pRelationalOperatorSb.Contains(pSubCurve.FromPoint) = True Then
                        lfeat.Delete()
                    ElseIf pRelationalOperatorSb.Contains(pSubCurve.ToPoint) = True Then
                        lfeat.Delete()
                    End If
                    lfeat = pLineCursor.NextFeature
                Loop
                If Not pLineCursor Is Nothing Then
                    ' The cursor is released before the next subbasin's query, so the deleted rows
                    ' do not stay held by an open cursor.
                    ReleaseComObject(pLineCursor)
                    pLineCursor = Nothing
                End If
                sbFeature = featureCursor.NextFeature
            Loop
            If Not featureCursor Is Nothing Then
                ReleaseComObject(featureCursor)
                featureCursor = Nothing
            End If

            ' Set Default Enviroment Setting
            modelEnv = HMSFunctions.SetNewDefaultEnvironment(srsFlowdirGrid)

            ' The temporary raster lives beside the flow direction grid's target dataset. A
            ' leftover TempPolyGrid is deleted so the conversion below can create it again under
            ' the same name.
            tmpgrid = flowDirGridLayer.TargetLocation & flowDirGridLayer.TargetDatasets
            tmpRasDS = m_utilsGen.OpenRasterDataset("TempPolyGrid", tmpgrid, Nothing)
            If Not tmpRasDS Is Nothing Then
                tmpoDS = tmpRasDS
                If tmpoDS.CanDelete Then
                    tmpoDS.Delete()
                Else
                    strError = "Delete TempPolyGridfrom " & tmpgrid & " and try again!"
                    LocalError = New System.ApplicationException(strError)
                    Throw LocalError
                End If
            End If
            ' The cursor is applied again before each long raster step, from here through the
            ' conversions below.
            m_mousecursor.SetCursor(2)

            'tempPolyDS is the source grid for zonal statistics of FlowlengthMaxGrid
            conversionOP = New RasterConversionOp
            pFeatClassDesc = New FeatureClassDescriptor
            ' Rasterising on the OID field gives every selected subbasin its own cell value. Each
            ' subbasin therefore becomes a separate zone in the zonal statistics.
            pFeatClassDesc.CreateFromSelectionSet(selectionsetSubbasin, Nothing, sbFeatureClass.OIDFieldName)
            tmpRasDS = conversionOP.ToRasterDataset(pFeatClassDesc, "GRID", modelEnv.OutWorkspace, "TempPolyGrid")
            tempPolyDS = tmpRasDS

            ' The extent and mask are set to the subbasin grid and made the default. The raster
            ' operators created next then only compute cells inside the selected subbasins.
            modelEnv.SetExtent(esriRasterEnvSettingEnum.esriRasterEnvValue, tempPolyDS.Extent.Envelope)
            modelEnv.Mask = tempPolyDS
            modelEnv.SetAsNewDefaultEnvironment()

            'Compute flow length
            pHydraulicOP = New RasterHydrologyOp
            pZonalOp = New RasterZonalOp
            pConditionOp = New RasterConditionalOp
            pMathOP = New RasterMathOps
            pDistanceOp = New RasterDistanceOp
            'Longest flowlength grid
            m_mousecursor.SetCursor(2)

            ' Flow length is computed along the flow direction grid with the upstream option and
            ' no weight raster, over the masked area.
            pFlowLength = pHydraulicOP.FlowLength(srsFlowdirGrid, True, Nothing)
            ' With debugging on, each intermediate raster is added to the map for inspection.
            If (ApConfig.apProgMgr.iProgDebug > 0) Then
                m_utilsGen.AddRasterLayer(m_app, pFlowLength, "FlowLength", True, True)
            End If
            'MAximum flowlength for each subbasin 

            m_mousecursor.SetCursor(2)
            ' Each cell receives the largest flow length in its subbasin zone. NoData cells are
            ' ignored when the maximum is computed.
            pMaxFlowLength = pZonalOp.ZonalStatistics(tempPolyDS, pFlowLength, esriGeoAnalysisStatisticsEnum.esriGeoAnalysisStatsMaximum, True)
            If (ApConfig.apProgMgr.iProgDebug > 0) Then
                m_utilsGen.AddRasterLayer(m_app, pMaxFlowLength, "MaxFlowLength", True, True)
            End If

            'Inlets grid representing the most upstream point of sub-basin longest flowpath 
            m_mousecursor.SetCursor(2)
            ' NotEqual gives 1 where a cell's flow length differs from its zone maximum. SetNull
            ' then makes those cells NoData, so only cells equal to the maximum keep a value. For
            ' example, with a zone maximum of 1200, a cell of 1150 becomes NoData and a cell of
            ' 1200 stays.
            SetNullExp1Grid = pMathOP.NotEqual(pFlowLength, pMaxFlowLength)
            InletVar = pConditionOp.SetNull(SetNullExp1Grid, pMaxFlowLength)
            If (ApConfig.apProgMgr.iProgDebug > 0) Then
                m_utilsGen.AddRasterLayer(m_app, InletVar, "Inlet", True, True)
            End If
            'Convert inlets grid to points
            tempSubbasinPoint = m_utilsGen.OpenFeatureClass(featWs, "TempPoint")
            If Not tempSubbasinPoint Is Nothing Then
                tmpoDS = tempSubbasinPoint
                If tmpoDS.CanDelete Then
                    tmpoDS.Delete()
                Else
                    strError = "Delete TempPoint from " & longestFlowpathApLayer.TargetLocation & " and try again!"
                    Throw New System.ApplicationException(strError)
                End If
            End If
            m_mousecursor.SetCursor(2)
            ' Each remaining maximum-length cell becomes a point. A subbasin with several tied
            ' cells yields several points, and later several paths.
            tempSubbasinPoint = conversionOP.RasterDataToPointFeatureData(InletVar, featWs, "TempPoint")
            tempSubbasinPointFeatclass = tempSubbasinPoint

            ptempPointWfeat = tempSubbasinPointFeatclass.Search(Nothing, False)
            ptempPointfeat = ptempPointWfeat.NextFeature
            ' All points go into one multipoint, so a single cost-path call traces every start
            ' location together.
            pPointsColl = New Multipoint

            'add all subbasin inlet points; each point is the start of a cost path
            Do While Not ptempPointfeat Is Nothing

                pPointsColl.AddPoint(ptempPointfeat.ShapeCopy)
                ptempPointfeat = ptempPointWfeat.NextFeature

            Loop
            If Not ptempPointWfeat Is Nothing Then
                ReleaseComObject(ptempPointWfeat)
                ptempPointWfeat = Nothing
            End If

            ' The flow direction grid is passed as both the cost distance and the back-link
            ' raster. Each returned polyline follows the flow directions from one point.
            pCostPathColl = pDistanceOp.CostPathAsPolyline(pPointsColl, srsFlowdirGrid, srsFlowdirGrid)

            ' register the featureclass as versioned
            m_utilsGen.Try2RegisterAsVersioned(longestFPFeatureClass, True)

            ' editStarted is set right after the session opens. The catch block then only ends a
            ' session that this run began.
            ApConfig.Editor.StartEditing(featWs)
            editStarted = True
            ApConfig.Editor.StartOperation()
            m_mousecursor.SetCursor(2)
            ' Every traced path is stored as a new feature with no attributes. Its DRAINID stays
            ' empty until the clipping pass below assigns it.
            For lCostPath = 0 To pCostPathColl.GeometryCount - 1
                pCostPath = pCostPathColl.Geometry(lCostPath)
                pCostPathfeat = longestFPFeatureClass.CreateFeature
                pCostPathfeat.Shape = pCostPathColl.Geometry(lCostPath)
                pCostPathfeat.Store()

            Next
            pCurve = Nothing
            ' The first operation is closed after inserting the paths. Clipping and attribute
            ' edits then go into a second operation.
            ApConfig.Editor.StopOperation("")

            'Clip each flowpath to its subbasin and compute its attributes
            selectionsetSubbasin.Search(Nothing, False, featureCursor)

            sbFeature = featureCursor.NextFeature
            m_mousecursor.SetCursor(2)
            ApConfig.Editor.StartOperation()
            While Not sbFeature Is Nothing
                ' Paths already tagged with this subbasin's HydroID are deleted first. The
                ' untagged new paths then become the only candidates. A null HydroID skips this
                ' deletion.
                HydroIDValue = sbFeature.Value(hydroIDField.index)
                If Not IsDBNull(HydroIDValue) Then
                    pQueryFl = New QueryFilter
                    ' Val turns the HydroID into a number, so the where clause compares DRAINID
                    ' numerically. For example, HydroID 42 gives "DRAINID = 42".
                    pQueryFl.WhereClause = "DRAINID = " & Val(HydroIDValue) & ""
                    featWsCur = longestFPFeatureClass.Search(pQueryFl, False)
                    pFeatExtend = featWsCur.NextFeature
                    Do Until pFeatExtend Is Nothing
                        pFeatExtend.Delete()
                        pFeatExtend = featWsCur.NextFeature
                    Loop
                    ReleaseComObject(featWsCur)
                    featWsCur = Nothing
                End If
                featWsCur = Nothing
                pFeatwStreamCur = Nothing
                ' Every path touching the subbasin is returned, but only paths whose start point
                ' lies inside the subbasin are clipped and tagged.
                pFeatwStreamCur = HMSFunctions.SpatialQuery(longestFPFeatureClass, sbFeature.ShapeCopy, esriSpatialRelEnum.esriSpatialRelIntersects)
                If Not pFeatwStreamCur Is Nothing Then
                    pfeat = pFeatwStreamCur.NextFeature
                    Do Until pfeat Is Nothing
                        pCurve = pfeat.ShapeCopy

                        ' The length and start point are taken from the unclipped path. The full
                        ' length is stored as LengthDown, and the start point decides which end of
                        ' the clipped part is upstream.
                        pCLength = pCurve.Length
                        pPointFromID = New Point
                        pCurve.QueryFromPoint(pPointFromID)

                        pRelationalOperator = sbFeature.ShapeCopy
                        If pRelationalOperator.Contains(pPointFromID) Then
                            pIntersect = sbFeature.ShapeCopy
                            ' Intersecting with the subbasin polygon as a 1-dimensional result
                            ' keeps only the part of the path inside the subbasin.
                            pGeometry = pIntersect.Intersect(pfeat.ShapeCopy, esriGeometryDimension.esriGeometry1Dimension)
                            If Not pGeometry Is Nothing Then
                                pfeat.Shape = pGeometry
                                pfeat.Value(drainIDField.index) = sbFeature.Value(hydroIDField.index)
                                pfeat.Value(lengthDownField.index) = pCLength

                                ' The original start point serves as the test geometry. If the
                                ' clipped curve ends there, its orientation is reversed, so
                                ' FromPoint is always the original start.
                                pRelationalOperator = pPointFromID
                                pCurve = pfeat.Shape
                                'length of longestFlowpath
                                pfeat.Value(longestFLField.index) = pCurve.Length
                                pfeat.Store()

                                If pRelationalOperator.Contains(pCurve.ToPoint) = True Then
                                    pCurve.ReverseOrientation()
                                End If
                                'First and Last point of lines give FromPoint and ToPoint of UP and DS Node.
                                pPointFromID = pCurve.FromPoint
                                pPoint = pCurve.ToPoint

                                'enter FromPoint Elevation
                                lFromElevAP = Double.NaN
                                lToElevAP = Double.NaN
                                ' The DEM is identified at the upstream end. The first array
                                ' element is read as a raster identify result.
                                pArray = pIdentify.Identify(pPointFromID)
                                ' MapTip holds the cell value as text. NoData leaves the elevation
                                ' NaN, and the path's elevations and slope are not written.
                                If Not pArray Is Nothing Then
                                    pRasterIdentifyObj = pArray.Element(0)
                                    If pRasterIdentifyObj.MapTip <> "NoData" Then
                                        lFromElevAP = CDbl(pRasterIdentifyObj.MapTip)
                                        ' The DEM value is scaled by dElevFactor before it is stored as
                                        ' an elevation.
                                        lFromElevAP = lFromElevAP * dElevFactor
                                    End If

                                End If
                                'enter TOPoint Elevation
                                pArray = pIdentify.Identify(pPoint)
                                If Not pArray Is Nothing Then
                                    pRasterIdentifyObj = pArray.Element(0)

                                    If pRasterIdentifyObj.MapTip <> "NoData" Then
                                        lToElevAP = CDbl(pRasterIdentifyObj.MapTip)
                                        lToElevAP = lToElevAP * dElevFactor
                                    End If
                                End If
                                ' For example, elevations 130 and 100 over a length of 600 give a
                                ' slope of (130 - 100) / 600 = 0.05.
                                flOutValue = (lFromElevAP - lToElevAP) / pCurve.Length
                                ' If either elevation is NaN, the slope and both elevations are
                                ' skipped. The path still keeps its DRAINID and lengths.
                                If Not (Double.IsNaN(lFromElevAP) OrElse Double.IsNaN(lToElevAP)) Then
                                    pfeat.Value(slopeField.index) = flOutValue
                                    pfeat.Value(fromElevField.index) = lFromElevAP
                                    pfeat.Value(toElevField.index) = lToElevAP
                                End If
                                pfeat.Store()
                                pGeometry = Nothing
                            End If
                        End If
                        pfeat = pFeatwStreamCur.NextFeature
                    Loop
                    ReleaseComObject(pFeatwStreamCur)
                    pFeatwStreamCur = Nothing
                End If
                'Keep one flowpath per subbasin, delete the others
                If Not IsDBNull(HydroIDValue) Then
                    pQueryFl = New QueryFilter
                    pQueryFl.WhereClause = "DRAINID = " & Val(HydroIDValue) & ""
                    featWsCur = longestFPFeatureClass.Search(pQueryFl, False)
                    pFeatExtend = featWsCur.NextFeature
                    featCount = 0
                    Do Until pFeatExtend Is Nothing
                        If featCount > 0 Then
                            pFeatExtend.Delete()
                        End If
                        featCount = featCount + 1
                        pFeatExtend = featWsCur.NextFeature
                    Loop
                    ReleaseComObject(featWsCur)
                    featWsCur = Nothing
                End If

                sbFeature = featureCursor.NextFeature
            End While
            If Not featureCursor Is Nothing Then
                ReleaseComObject(featureCursor)
                featureCursor = Nothing
            End If
            tempSubbasinPointFeatclass = Nothing
            featWs = Nothing
            pFlowLength = Nothing
            pMaxFlowLength = Nothing
            InletVar = Nothing
            pFeatClassDesc = Nothing
            ' tmpRasDS still points to the TempPolyGrid built earlier, so the temporary subbasin
            ' raster is removed here. The TempPoint class stays in the workspace.
            tmpoDS = tmpRasDS
            If tmpoDS.CanDelete Then
                tmpoDS.Delete()

            End If
            tmpRasDS = Nothing
            ' The output layer's renderer is reset, and the table of contents is refreshed before
            ' the edits are saved.
            m_hmsFunctions.setApLayerRenderer(longestFlowpathApLayer, Nothing, "")
            m_doc.UpdateContents()
            ApConfig.Editor.StopOperation("")
            ' Passing True saves all deletes, inserts and attribute changes from both passes in
            ' one step.
            ApConfig.Editor.StopEditing(True)
            LongestFlowpathWk = 0
            ' The output layer is tagged with the alias of the subbasin layer it was built from.
            longestFlowpathApLayer.SetTagValue("Subbasin", sbInputLayer.Alias)
            modelEnv.Reset()
            ' The user's original selection is reapplied only when one existed. An internally
            ' built all-features set is not pushed onto the layer.
            If Not filterOnSelected Then m_hmsFunctions.ReAssignSelectionSet(m_map, pSubbasinLayer, selectionsetSubbasin)
            Exit Function

        Catch ex As Exception
            ' On any error, the edit session this run opened is closed without saving, so partial
            ' deletes and new paths are discarded. A session the user had open stays open.
            If editStarted AndAlso ApConfig.Editor.EditState = esriEditState.esriStateEditing Then
                ApConfig.Editor.StopOperation("")
                ApConfig.Editor.StopEditing(False)
            End If
            ' The error code is set, but the rethrow means LongestFlowpathWp's catch receives the
            ' exception instead of this value.
            LongestFlowpathWk = ApConstant.Forced_BY_EXCEPTION_Error_Number
            Throw ex
        Finally

            ' These cleanup steps run on both success and failure: the view is refreshed, and any
            ' cursor still open is released.
            m_activeview.Refresh()
            If Not pFeatwStreamCur Is Nothing Then
                ReleaseComObject(pFeatwStreamCur)
                pFeatwStreamCur = Nothing
            End If
            If Not featWsCur Is Nothing Then
                ReleaseComObject(featWsCur)
                featWsCur = Nothing
            End If
            If Not featureCursor Is Nothing Then
                ReleaseComObject(featureCursor)
                featureCursor = Nothing
            End If
            If Not ptempPointWfeat Is Nothing Then
                ReleaseComObject(ptempPointWfeat)
                ptempPointWfeat = Nothing
            End If
            ' The mask is restored to the flow direction grid and made the default again, so the
            ' subbasin mask does not carry over into later raster work.
            If Not modelEnv Is Nothing Then
                modelEnv.Mask = srsFlowdirGrid
                modelEnv.SetAsNewDefaultEnvironment()
                ReleaseComObject(modelEnv)
                modelEnv = Nothing
            End If
        End Try
    End Function

End Class
