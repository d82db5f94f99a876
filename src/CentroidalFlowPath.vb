' Adds a map command that, for each subbasin, cuts its longest flow path at the point nearest the
' subbasin's centroid and stores the part from that point to the end of the curve as a new line.
' OnCreate sets captions and the help topic. OnClick captures the document, focus map, active view
' and cursor, then calls the wrapper. The wrapper checks the framework and the unique ID
' extension, sets the project ID, describes four layers and their fields, and asks a framework
' helper to resolve them. The worker then deletes old output lines inside each subbasin and writes
' new ones, all in one edit operation. The worker reads the fields that OnClick sets, so it must
' run after OnClick.
Imports System.Runtime.InteropServices
Imports ESRI.ArcGIS
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Display
Imports ESRI.ArcGIS.GeoAnalyst
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Utility.CheckoutLicenses
Imports ESRI.ArcGIS.Editor
Imports ESRI.ArcGIS.DataSourcesFile
Imports ESRI.ArcGIS.ADF
Imports System.Xml

''' <summary>
''' The three GUID constants below give the COM class, interface and event identities, so changing
''' any of them registers the command as a different COM class.
''' </summary>
<ComClass(CentroidalFlowPath.ClassId, CentroidalFlowPath.InterfaceId, CentroidalFlowPath.EventsId)> _
Public Class CentroidalFlowPath
    Inherits ESRI.ArcGIS.Utility.BaseClasses.BaseCommand

    ' Class ID, Interface ID, and Events ID for COM
    Public Const ClassId As String = "9F1D9019-B6A3-455A-96FC-DE8A2D3852C5"
    Public Const InterfaceId As String = "9F3E045F-A909-47E8-B0B3-D686B80E24AB"
    Public Const EventsId As String = "F063280C-22D6-4D12-9697-AA85D7521F34"
    ''' <summary>
    ''' Host application taken from the hook in OnCreate; OnClick reads the current document through
    ''' it.
    ''' </summary>
    Private m_app As ESRI.ArcGIS.Framework.IApplication
    ''' <summary>
    ''' m_doc, m_map and m_activeview are set on every click and later used by the worker for
    ''' UpdateContents, ReAssignSelectionSet and Refresh.
    ''' </summary>
    Private m_doc As IMxDocument
    Private m_map As IMap
    Private m_activeview As IActiveView
    Private m_hmsConfig As HMSConfig
    ''' <summary>
    ''' Created in OnClick and reused by the worker, so the cursor set there stays in effect during
    ''' processing.
    ''' </summary>
    Private m_mousecursor As IMouseCursor
    Private m_hmsFunctions As New HMSFunctions
    ''' <summary>
    ''' Help topic read from configuration, falling back to the caption; the wrapper turns it into
    ''' the anchor of the dialog's help link.
    ''' </summary>
    Private m_helpTopic As String
    Private m_utilsGen As ApFramework9.ApUtilsGen = New ApFramework9.ApUtilsGen
    Public Sub New()
        MyBase.New()
    End Sub


    ''' <summary>
    ''' Casts the hook to IApplication and builds an HMSConfig from it; that HMSConfig supplies the
    ''' category and later holds the project ID.
    ''' </summary>
    Public Overrides Sub OnCreate(ByVal hook As Object)
        m_app = CType(hook, IApplication)
        '  disable bitmap for now
        m_hmsConfig = New HMSConfig(m_app, True, "hms")
        m_bitmap = Nothing

        m_category = m_hmsConfig.ToolsCategory 'localizable text 
        m_caption = "Centroidal Flow Path" 'localizable text 
        m_message = "Centroidal Flow Path" 'localizable text 
        ' The name joins category and caption, e.g. a category of Tools gives "Tools_Centroidal
        ' Flow Path".
        m_name = m_category & "_" & m_caption  'unique id, non-localizable 

        m_toolTip = m_caption

        m_helpFile = ApConfig.helpFileName
        ' Looks up the topic under the "CentroidalFlowPath" function of the configuration node,
        ' using a resource string as the key, with an empty default.
        m_helpTopic = ApConfig.apProgMgr.GetFunctionParam(ApConfig.configNodeName, "CentroidalFlowPath", _
            ApConfig.apProgMgr.GetResString(ApFramework9.ApKeyConstants.apHelpTopic), "")
        ' An empty topic becomes the caption, which the wrapper later turns into the anchor
        ' "Centroidal_Flow_Path".
        m_helpTopic = IIf(m_helpTopic = "", m_caption, m_helpTopic)

    End Sub


    Public Overrides Sub OnClick()
        Try
            m_doc = CType(m_app.Document, IMxDocument)
            m_map = m_doc.FocusMap
            m_activeview = CType(m_map, IActiveView)
            m_mousecursor = New ESRI.ArcGIS.Framework.MouseCursorClass
            m_mousecursor.SetCursor(2)
            ' Passes silent as 0, so the wrapper shows its completion messages.
            CentroidalLongestFlowpathWp(0)
        Catch ex As Exception
            ' The wrapper catches its own errors, so this mostly handles failures in the setup
            ' lines above; a message equal to the user-quit constant is not shown.
            If StrComp(ex.Message, ApConstant.User_Quit_Error_Number, CompareMethod.Text) <> 0 Then _
                MsgBox(ex.Message, MsgBoxStyle.Information, m_caption)
        Finally
        End Try
    End Sub

    '**************************************************************
    'Description: link themes, and validate inputs
    'Input parameters:
    'Output parameters:
    'Returns:    
    'Remarks: 
    'Date Created:  9/8/2000
    'Date Modified: 
    '**************************************************************
    Private Sub CentroidalLongestFlowpathWp(ByVal silent As Integer)
        ' Every failure here ends in a message box from the catch below and is not rethrown; a
        ' nonzero silent hides only the completion messages, not the errors.
        Try
            Dim title As String
            Dim layerTags As String
            Dim inputFlags As String
            Dim creationTypes As String
            Dim layerTypes As String
            Dim featureTypes As String
            Dim geometryTypes As String
            Dim defaultNames As String
            Dim layerCaptions As String
            Dim layerFilter As String
            Dim layerNames As String
            Dim dcLayers As ApFramework9.dCollection
            Dim apLayers As ApFramework9.ApLayers
            Dim strErrMsg As String
            Dim layerSpec As Object()
            Dim dialogSpec As Object()
            Dim fieldSpecs As Collection
            Dim dialogMode As String
            Dim retval As Long
            Dim uidUnique As ESRI.ArcGIS.esriSystem.UID
            Dim UniqueID As ApUniqueIDMgrExt.UniqueIDMgr
            Dim actProjectID As String

            ' Without the program manager, none of the configuration lookups below can run, so the
            ' method stops after telling the user.
            If ApConfig.apProgMgr Is Nothing Then
                MsgBox("ApFramework9 is not loaded, load the framework and try again!")
                Exit Sub
            End If

            uidUnique = New ESRI.ArcGIS.esriSystem.UIDClass
            uidUnique.Value = "ApUniqueIDMgrExt.UniqueIDMgr"
            ' The extension is looked up through the editor, and the method refuses to go on when
            ' it is not loaded.
            UniqueID = CType(ApConfig.Editor.FindExtension(uidUnique), ApUniqueIDMgrExt.UniqueIDMgr)

            If UniqueID Is Nothing Then
                MsgBox("UniqueIDMgrExt is not found, load the extension and try again!")
                Exit Sub
            End If

            actProjectID = ApConfig.apProgMgr.GetFunctionParam(ApConfig.configNodeName, "GenerateProject", "ActiveProjectID", "")
            ' An empty ActiveProjectID becomes 999; a non-numeric value leaves ProjectID as it
            ' was, e.g. "12" sets 12 and "" sets 999.
            actProjectID = IIf(actProjectID = "", 999, actProjectID)
            If IsNumeric(actProjectID) Then
                m_hmsConfig.ProjectID = CLng(actProjectID)
            End If

            ' The lists from here to layerNames are parallel, with four comma-separated entries
            ' each in the same layer order. Reordering one list without the others mismatches the
            ' layers.
            layerTags = "Subbasin,Centroid,LongestFlowpath,CentroidalLongestFlowpath"
            ' A 1 marks the three input layers and a 0 marks the output layer that the helper may
            ' create.
            inputFlags = "1,1,1,0" 'not use existing field
            creationTypes = "0,0,0,2"
            layerTypes = "0,0,0,0"
            ' These match the esriGeometryType values for polygon, point and polyline, in the same
            ' order as the layer tags.
            geometryTypes = "4,1,3,3"
            featureTypes = "1,1,1,1"
            layerFilter = ""
            ' The project ID is appended only to the last name, so with ID 999 the output's
            ' default name is "CentroidalLongestFlowpath999".
            defaultNames = "Subbasin,Centroid,LongestFlowpath,CentroidalLongestFlowpath" & m_hmsConfig.ProjectID
            layerCaptions = "Subbasin,Centroid,LongestFlowpath,CentroidalLongestFlowpath"
            layerNames = "Subbasin,Centroid,LongestFlowpath,CentroidalLongestFlowpath"

            ' The ten lists are passed by position, so their order in this array is what the
            ' helper receives.
            layerSpec = {layerTags, inputFlags, creationTypes, layerTypes, geometryTypes, featureTypes, _
                layerFilter, defaultNames, layerCaptions, layerNames}

            title = "Centroidal Longest Flow Path Computation"

            Dim mapName As String = ApConfig.apProgMgr.GetElementName(ApConfig.apProgMgr.pMxDoc.FocusMap)
            ' dialogMode is a String, so it holds "1".
            dialogMode = 1

            ' Builds the help link from the application path, the help file, a fixed page and the
            ' topic with spaces turned into underscores.
            dialogSpec = New Object() {title, _
                ApConfigBasic.getAppPath() & ApConfig.helpFileName & "::/BrinoDor4.2.htm#" & Replace(Trim(m_helpTopic), " ", "_"), _
                "", dialogMode, mapName, ApConfig.configNodeName}

            fieldSpecs = New Collection
            With fieldSpecs
                ' Each entry starts with a layer tag and a field tag used later by
                ' GetApFieldByTagName. The third value is 1 for the three input layers and 0 for
                ' the output layer, as in inputFlags.
                .Add("Subbasin,HYDROID, 1, 3, 12, 2, 1, HydroID, HydroID, HydroID")
                .Add("Centroid,DRAINID, 1, 3, 12, 2, 1, DrainID, DrainID, DrainID")
                .Add("LongestFlowpath,DRAINID, 1, 3, 12, 2, 1, DrainID, DrainID, DrainID")
                .Add("CentroidalLongestFlowpath,DRAINID, 0, 3, 12, 2, 1, DrainID, DrainID, DrainID")
                .Add("CentroidalLongestFlowpath,CENTROIDALFL, 0, 3, 12, 2, 1, CentroidalFL, CentroidalFL, CentroidalFL")
            End With

            ' The result holds the resolved ApLayers at index 0 and an ApError at index 1, as the
            ' lines below read them.
            dcLayers = m_hmsFunctions.GetApLayersByWrapper(ApConfig.apProgMgr, layerSpec, dialogSpec, fieldSpecs)
            ' Nothing means the helper itself failed, as opposed to returning an error entry.
            If dcLayers Is Nothing Then
                strErrMsg = "Problem with input themes.  Operation cancelled!"
                Throw New System.ApplicationException(strErrMsg)
            End If

            apLayers = dcLayers.GetValue(0)

            ' With no layers, a user-quit error exits quietly, any other error is thrown, and a
            ' missing error object also ends with no message.
            If apLayers Is Nothing Then
                Dim apError As ApFramework9.ApError
                apError = dcLayers.GetValue(1)
                If Not apError Is Nothing Then
                    strErrMsg = "Problem with input themes.  Operation cancelled!"
                    If apError.Number <> ApConstant.User_Quit_Error_Number Then
                        strErrMsg = apError.toString & " " & strErrMsg
                        Throw New System.ApplicationException(strErrMsg)
                    Else
                        Exit Sub
                    End If
                End If
            Else
                ' An empty layer collection is treated as failure, since the worker looks up all
                ' four layers by tag.
                If apLayers.Count = 0 Then
                    strErrMsg = "Problem with input layers,Operation cancelled!"
                    Throw New System.ApplicationException(strErrMsg)
                End If
                ' The worker either returns 0 or throws; a thrown error skips the messages below
                ' and reaches the catch.
                retval = CentroidalLongestFlowpathWk(apLayers, title)

                If retval <> ApConstant.User_Quit_Error_Number AndAlso silent = 0 Then
                    If retval = 0 Then
                        MsgBox("Centroidal Longest flow path computation is completed!", MsgBoxStyle.Information, title)
                    Else
                        MsgBox("Error occurred while centroidal longest flow path computation!", _
                            MsgBoxStyle.Information, title)
                    End If
                End If
            End If

        Catch ex As Exception
            ' The method name is the box title, and because nothing is rethrown, OnClick's catch
            ' never sees these errors.
            MsgBox(ex.Message, MsgBoxStyle.Information, "CentroidalLongestFlowpathWp")
        End Try

    End Sub


    '**************************************************************
    'Description: compute the centroidal longest flow path for every subbasin
    'Input parameters: apLayers - collection of layers
    'Output parameters:
    'Returns:    
    'Remarks: 
    '**************************************************************
    Public Function CentroidalLongestFlowpathWk(ByVal apLayers As ApFramework9.ApLayers, ByVal title As String) As Long
        Dim pSubbasinLayer As ApFramework9.ApLayer
        Dim pPointLayer As ApFramework9.ApLayer
        Dim pCentroidalFlowpathLayer As ApFramework9.ApLayer
        Dim pLongestFlowpathLayer As ApFramework9.ApLayer
        Dim pCentroidalFLField As ApFramework9.ApField
        Dim pFeatCursor As IFeatureCursor
        Dim pPointCursor As IFeatureCursor
        Dim pLongestFlowPathCursor As IFeatureCursor
        Dim pPointFeature As IFeature
        Dim pLongestFlowpathFeature As IFeature
        Dim pSubbasinFeature As IFeature
        Dim pNewFeature As IFeature
        Dim pIFeatureLayer As IFeatureLayer
        Dim pFeatureClass As IFeatureClass
        Dim pLongestFlowpathFeatureLayer As IFeatureLayer
        Dim pLongestFlowpathFeatureClass As IFeatureClass
        Dim pPointFeatureLayer As IFeatureLayer
        Dim pPointFeatureClass As IFeatureClass
        Dim pCentroidalFeatureLayer As IFeatureLayer
        Dim pCentroidalFeatureClass As IFeatureClass
        Dim pDataset As IDataset
        Dim pWorkspace As IWorkspace
        Dim pFeatureSelection As IFeatureSelection
        Dim selectionSet As ISelectionSet
        Dim selectionCount As Long
        Dim selectionWasEmpty As Boolean
        Dim pCentroidalFlowpathFLD As ApFramework9.ApField
        Dim pDrainageIDFLD As ApFramework9.ApField
        Dim pPointIDFLD As ApFramework9.ApField
        Dim pFlowpathIDFLD As ApFramework9.ApField
        Dim queryFilter As IQueryFilter
        Dim strMessage As String
        Dim total As Long
        Dim pFlowPathCurve As ICurve
        Dim pTmpPoint As IPoint
        Dim pNewPath As ICurve
        Dim dist As Double
        Dim distFromCurve As Double
        Dim asRatio As Boolean
        Dim bRightSide As Boolean
        Dim hydroID As Object
        Dim pRelOp As IRelationalOperator
        Dim tailCurve As ICurve
        Dim pTestFeature As IFeature
        Dim pTestCursor As IFeatureCursor
        Dim tmpCurve As ICurve
        Dim editStarted As Boolean

        ' Resolves the four layers by tag and walks the selected subbasins, or all of them. For
        ' each, it deletes old output lines that lie inside and writes a new centroidal path. It
        ' returns 0 after saving; on any error it rolls back its edits and rethrows.
        Try
            ' Get Main Input Theme
            pSubbasinLayer = apLayers.GetApLayerByTagName("Subbasin")
            pIFeatureLayer = CType(pSubbasinLayer.pLayer, IFeatureLayer)
            pFeatureClass = pIFeatureLayer.FeatureClass
            ' Refreshes cached field positions against the current feature class, so the later
            ' Value(index) reads and writes hit the right columns.
            pSubbasinLayer.Fields.UpdateFieldsIndex(pFeatureClass) 'update field index

            pLongestFlowpathLayer = apLayers.GetApLayerByTagName("LongestFlowpath")
            pLongestFlowpathFeatureLayer = CType(pLongestFlowpathLayer.pLayer, IFeatureLayer)
            pLongestFlowpathFeatureClass = pLongestFlowpathFeatureLayer.FeatureClass
            pLongestFlowpathLayer.Fields.UpdateFieldsIndex(pLongestFlowpathFeatureClass) 'update field index

            pPointLayer = apLayers.GetApLayerByTagName("Centroid")
            pPointFeatureLayer = CType(pPointLayer.pLayer, IFeatureLayer)
            pPointFeatureClass = pPointFeatureLayer.FeatureClass
            pPointLayer.Fields.UpdateFieldsIndex(pPointFeatureClass) 'update field index

            pCentroidalFlowpathLayer = apLayers.GetApLayerByTagName("CentroidalLongestFlowpath")
            pCentroidalFeatureLayer = CType(pCentroidalFlowpathLayer.pLayer, IFeatureLayer)
            pCentroidalFeatureClass = pCentroidalFeatureLayer.FeatureClass
            pCentroidalFlowpathLayer.Fields.UpdateFieldsIndex(pCentroidalFeatureClass) 'update field index

            'define fields
            pDrainageIDFLD = pSubbasinLayer.Fields.GetApFieldByTagName("HYDROID")
            ' These tags must match the field tags given in fieldSpecs by the wrapper, or the
            ' lookup finds no field.
            pCentroidalFLField = pCentroidalFlowpathLayer.Fields.GetApFieldByTagName("CENTROIDALFL")
            pCentroidalFlowpathFLD = pCentroidalFlowpathLayer.Fields.GetApFieldByTagName("DRAINID")
            pPointIDFLD = pPointLayer.Fields.GetApFieldByTagName("DRAINID")
            pFlowpathIDFLD = pLongestFlowpathLayer.Fields.GetApFieldByTagName("DRAINID")

            pDataset = CType(pCentroidalFeatureClass, IDataset)
            ' The output class's workspace hosts both the edit session and the temporary
            ' all-features selection.
            pWorkspace = pDataset.Workspace
            'select active subbasins
            pFeatureSelection = CType(pIFeatureLayer, IFeatureSelection)
            selectionSet = pFeatureSelection.SelectionSet
            selectionCount = selectionSet.Count
            ' With no selection, every subbasin is processed. selectionWasEmpty then stops the
            ' selection from being reassigned at the end.
            If selectionCount = 0 Then
                ' A Nothing filter selects every row as an ID set, so an empty selection means
                ' process everything.
                selectionSet = pFeatureClass.Select(Nothing, esriSelectionType.esriSelectionTypeIDSet, _
                    esriSelectionOption.esriSelectionOptionNormal, pWorkspace)
                selectionWasEmpty = True
            End If

            ' Recycling is False, so each NextFeature gives its own feature object, which stays
            ' valid while other cursors are opened.
            selectionSet.Search(Nothing, False, pFeatCursor)
            pSubbasinFeature = pFeatCursor.NextFeature

            'turn on hour glass
            m_mousecursor.SetCursor(2)

            ' One edit operation covers every subbasin, so the save below commits all new paths
            ' together and the rollback in the catch discards them all.
            ApConfig.Editor.StartEditing(pWorkspace)
            editStarted = True
            ApConfig.Editor.StartOperation()
            Do While Not pSubbasinFeature Is Nothing
                'get drainage id
                hydroID = pSubbasinFeature.Value(pDrainageIDFLD.index)
                If Not IsDBNull(hydroID) Then
                    queryFilter = New QueryFilter
                    ' Val turns the ID into a plain number, e.g. HydroID 57 gives "DrainID = 57"
                    ' using the flow path's DrainID field name.
                    queryFilter.WhereClause = pFlowpathIDFLD.Name & _
                        " = " & Val(hydroID) & ""
                    pLongestFlowPathCursor = pLongestFlowpathFeatureClass.Search(queryFilter, False)
                    ' Only the first matching flow path is used; any other path with the same ID
                    ' is ignored.
                    pLongestFlowpathFeature = pLongestFlowPathCursor.NextFeature
                    ' A missing flow path aborts the whole run, and the catch rolls back every
                    ' path made so far.
                    If pLongestFlowpathFeature Is Nothing Then
                        strMessage = "Compute flow path for the drainage area and try again!"
                        Throw New System.ApplicationException(strMessage)
                    End If
                    ' Released as soon as it is used so cursors do not pile up per subbasin;
                    ' setting Nothing keeps the Finally block from releasing it again.
                    ReleaseComObject(pLongestFlowPathCursor)
                    pLongestFlowPathCursor = Nothing

                    queryFilter = New QueryFilter
                    queryFilter.WhereClause = pPointIDFLD.Name & _
                        " = " & Val(hydroID) & ""
                    pPointCursor = pPointFeatureClass.Search(queryFilter, False)
                    ' As with flow paths, only the first centroid with this ID is used, and a
                    ' missing one aborts the run.
                    pPointFeature = pPointCursor.NextFeature
                    If pPointFeature Is Nothing Then
                        strMessage = "Compute centroid for the drainage area and try again!"
                        Throw New System.ApplicationException(strMessage)
                    End If
                    ReleaseComObject(pPointCursor)
                    pPointCursor = Nothing

                End If

                'trim the input lines
                pTestCursor = HMSFunctions.SpatialQuery(pCentroidalFeatureClass, pSubbasinFeature.ShapeCopy, _
                    esriSpatialRelEnum.esriSpatialRelIntersects, total)
                ' Old output lines that intersect the subbasin are found here, for every subbasin,
                ' including one with no HydroID.
                pTestFeature = pTestCursor.NextFeature

                pRelOp = CType(pSubbasinFeature.ShapeCopy, ESRI.ArcGIS.Geometry.IRelationalOperator)
                Do While Not pTestFeature Is Nothing
                    tmpCurve = CType(pTestFeature.ShapeCopy, ESRI.ArcGIS.Geometry.ICurve)
                    ' With asRatio True this keeps 0.1% to 99.9% of the line, e.g. 1 to 999 on a
                    ' 1000-unit line, so a line that only touches the boundary at an end is not
                    ' deleted for that reason alone.
                    tmpCurve.GetSubcurve(0.001, 0.999, True, tailCurve)
                    ' A line with either trimmed end inside the subbasin is removed, so rerunning
                    ' the command replaces paths instead of duplicating them.
                    If pRelOp.Contains(tailCurve.FromPoint) Then
                        pTestFeature.Delete()
                    ElseIf pRelOp.Contains(tailCurve.ToPoint) Then
                        pTestFeature.Delete()
                    End If
                    pTestFeature = pTestCursor.NextFeature
                Loop
                If Not pTestCursor Is Nothing Then
                    ReleaseComObject(pTestCursor)
                    pTestCursor = Nothing
                End If

                ' A subbasin without HydroID gets no centroidal path.
                If Not IsDBNull(hydroID) Then
                ' Uses the flow path and centroid found above, which are only looked up when
                ' HydroID is present, hence the same test.
                pFlowPathCurve = CType(pLongestFlowpathFeature.ShapeCopy, ESRI.ArcGIS.Geometry.ICurve)
                pTmpPoint = New ESRI.ArcGIS.Geometry.Point
                ' asRatio is never assigned and so is False. dist is therefore the distance along the
                ' curve in map units, matching the False passed to GetSubcurve.
                pFlowPathCurve.QueryPointAndDistance(ESRI.ArcGIS.Geometry.esriSegmentExtension.esriNoExtension, _
                    CType(pPointFeature.ShapeCopy, ESRI.ArcGIS.Geometry.IPoint), asRatio, pTmpPoint, _
                    dist, distFromCurve, bRightSide)
                ' E.g. a 1200-unit path whose nearest point to the centroid lies at 450 gives a
                ' new path from 450 to 1200, 750 long. With no extension, a centroid beyond either
                ' end snaps to that end, giving the whole path or a zero-length one.
                pFlowPathCurve.GetSubcurve(dist, pFlowPathCurve.Length, False, pNewPath)

                pNewFeature = pCentroidalFeatureClass.CreateFeature
                pNewFeature.Shape = pNewPath
                ' DrainID is written as Val of the HydroID, the same number used in the queries
                ' above.
                pNewFeature.Value(pCentroidalFlowpathFLD.index) = Val(hydroID)
                ' CentroidalFL stores the new path's length in the units of its spatial reference,
                ' e.g. 750 in the example above.
                pNewFeature.Value(pCentroidalFLField.index) = pNewPath.Length
                pNewFeature.Store()
                End If
                pSubbasinFeature = pFeatCursor.NextFeature
            Loop
            If Not pFeatCursor Is Nothing Then
                ReleaseComObject(pFeatCursor)
                pFeatCursor = Nothing
            End If

            'apply renderer
            m_hmsFunctions.setApLayerRenderer(pCentroidalFlowpathLayer, Nothing, "")
            ' UpdateContents refreshes the table of contents after the renderer changes.
            m_doc.UpdateContents()

            ApConfig.Editor.StopOperation("")
            ' Saving here commits the single operation, so the new paths and deletions are kept
            ' together.
            ApConfig.Editor.StopEditing(True)
            ' The return value is set only after the save succeeds.
            CentroidalLongestFlowpathWk = 0

            ' Stores the subbasin layer's alias as a tag on the output layer.
            pCentroidalFlowpathLayer.SetTagValue("Subbasin", pSubbasinLayer.Alias)

            ' Only a selection the user made is restored; the all-features set built for an empty
            ' selection is not applied.
            If Not selectionWasEmpty Then
                'reassign selection set
                m_hmsFunctions.ReAssignSelectionSet(m_map, pIFeatureLayer, selectionSet)
            End If

            ' Leaves before the catch; the Finally block still runs.
            Exit Function

        Catch ex As Exception
            ' Rolls back the whole edit session this run opened so no partial set of paths is saved.
            ' A session the user had open stays open.
            If editStarted AndAlso ApConfig.Editor.EditState = esriEditState.esriStateEditing Then
                ' Stops the open operation and the session without saving, so deletions and new
                ' paths from this run are discarded.
                ApConfig.Editor.StopOperation("")
                ApConfig.Editor.StopEditing(False)
            End If
            ' The return value is set, but the rethrow means callers receive the exception
            ' instead.
            CentroidalLongestFlowpathWk = ApConstant.Forced_BY_EXCEPTION_Error_Number
            Throw ex
        Finally
            ' Releases any cursor left open when an error interrupted the loop; cursors already
            ' released were set to Nothing and are skipped.
            If Not pFeatCursor Is Nothing Then
                ReleaseComObject(pFeatCursor)
                pFeatCursor = Nothing
            End If
            If Not pPointCursor Is Nothing Then
                ReleaseComObject(pPointCursor)
                pPointCursor = Nothing
            End If
            If Not pLongestFlowPathCursor Is Nothing Then
                ReleaseComObject(pLongestFlowPathCursor)
                pLongestFlowPathCursor = Nothing
            End If
            ' Redraws the view after both success and failure, so kept or discarded edits show.
            m_activeview.Refresh()
        End Try

    End Function

End Class
