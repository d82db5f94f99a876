' Adds an ArcMap command that creates one point feature in a Centroid layer for each selected
' subbasin polygon, using one of three placement methods picked in a CentroidMethod dialog.
' OnClick refreshes the document references and shows the dialog. BasinCentroidWp turns the chosen
' method into layer and field specifications and asks the framework for matching layers.
' BasinCentroidWk does the geometry and editing: it deletes old centroids inside each selected
' subbasin, then walks the same selection again to create new ones. All of this happens in one
' edit operation that is saved on success and discarded on error or cancel.
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geometry
Imports ApUniqueIDMgrExt
Imports System.Windows.Forms
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.Catalog
Imports ESRI.ArcGIS.CatalogUI
Imports ESRI.ArcGIS.GeoAnalyst
Imports ESRI.APWR.ApHydro
Imports ESRI.ArcGIS.SpatialAnalyst
Imports ESRI.ArcGIS.DataSourcesGDB
Imports ApFramework9
''' <summary>
''' The ComClass attribute exposes the command to COM under the three identifiers declared below,
''' which is how ArcMap finds and creates it.
''' </summary>
<ComClass(BasinCentroid.ClassId, BasinCentroid.InterfaceId, BasinCentroid.EventsId)> _
Public Class BasinCentroid
    Inherits ESRI.ArcGIS.Utility.BaseClasses.BaseCommand

    ''' <summary>
    ''' These identifiers must stay the same once the command is registered; changing any of them
    ''' makes COM see a different class.
    ''' </summary>
    Public Const ClassId As String = "2CCDC2BF-2044-47E0-B62D-F116A837C21F"
    Public Const InterfaceId As String = "286C0ADC-7DA0-406B-B993-D13DF5DDC82F"
    Public Const EventsId As String = "AA501EAD-8474-4E0D-824F-336FF908756F"

    ''' <summary>
    ''' Set once from the hook in OnCreate. The document, map and view fields below are fetched
    ''' again on every OnClick, so they follow whichever map has focus at click time.
    ''' </summary>
    Dim m_app As ESRI.ArcGIS.Framework.IApplication
    Dim m_doc As ESRI.ArcGIS.ArcMapUI.IMxDocument
    Dim m_map As ESRI.ArcGIS.Carto.IMap
    Dim m_activeview As ESRI.ArcGIS.Carto.IActiveView
    ''' <summary>
    ''' Built in OnCreate; supplies the tool category and holds the ProjectID that BasinCentroidWp
    ''' sets before it builds default layer names.
    ''' </summary>
    Dim m_hmsConfig As HMSConfig
    ''' <summary>
    ''' Created in OnClick and set again by the worker before the long loops; the worker needs
    ''' OnClick to have run first.
    ''' </summary>
    Dim m_mousecursor As IMouseCursor
    Dim m_hmsFunctions As New HMSFunctions

    ''' <summary>
    ''' Help anchor for the layer dialog. Filled in OnCreate and falls back to the caption when the
    ''' configuration gives none.
    ''' </summary>
    Dim m_helpTopic As String

    Private m_utilsGen As ApFramework9.ApUtilsGen = _
                            New ApFramework9.ApUtilsGenClass


    ''' <summary>
    ''' Receives the ArcMap application as the hook and fills the BaseCommand fields. The caption is
    ''' reused as the tooltip, as part of the unique command name and as the fallback help topic.
    ''' </summary>
    Public Overrides Sub OnCreate(ByVal hook As Object)
        m_app = hook
        m_hmsConfig = New HMSConfig(m_app, True, "hms")

        m_bitmap = Nothing
        m_category = m_hmsConfig.ToolsCategory
        m_caption = "Basin Centroid"
        m_message = "Basin Centroid"
        ' The name joins the category and caption, for example "<category>_Basin Centroid", and it
        ' must be unique among the commands ArcMap loads.
        m_name = m_category & "_" & m_caption  'UNIQUE
        m_toolTip = m_caption
        m_helpFile = ApConfig.helpFileName
        m_helpTopic = ApConfig.apProgMgr.GetFunctionParam(ApConfig.configNodeName, "BasinCentroid", _
                        ApConfig.apProgMgr.GetResString(ApKeyConstants.API102), "")
        ' An empty configured topic becomes "Basin Centroid", which BasinCentroidWp later turns
        ' into the anchor "Basin_Centroid".
        m_helpTopic = IIf(m_helpTopic = "", m_caption, m_helpTopic)
    End Sub

    ''' <summary>
    ''' Entry point for the button. A cancel at any step is signalled by throwing an
    ''' ApplicationException whose message is the user-quit error number, so each exit path runs
    ''' through the single Catch below.
    ''' </summary>
    Public Overrides Sub OnClick()
        Try
            Dim bok As Boolean

            m_doc = m_app.Document
            m_map = m_doc.FocusMap
            m_activeview = m_map

            m_mousecursor = New MouseCursor
            m_mousecursor.SetCursor(2)

            ' Closes a method dialog left over from an earlier run before a new one replaces it in
            ' the shared HMSCentroidMethodForms slot.
            If Not (HMSCentroidMethodForms.CentroidMethodForm Is Nothing) Then HMSCentroidMethodForms.CentroidMethodForm.Close()

            ' A False result is treated like a user cancel and ends the command without a message.
            bok = m_utilsGen.IsDocumentSaved(m_app, "", m_caption, False)
            If Not bok Then Throw New ApplicationException(CStr(ApConstant.User_Quit_Error_Number))

            ' The dialog stays in the shared slot after ShowDialog returns, because both
            ' BasinCentroidWp and BasinCentroidWk read its option buttons later.
            HMSCentroidMethodForms.CentroidMethodForm = New CentroidMethod
            HMSCentroidMethodForms.CentroidMethodForm.ShowDialog()

            ' A missing form or a False bok flag both count as a cancel.
            If HMSCentroidMethodForms.CentroidMethodForm Is Nothing Then Throw New ApplicationException(CStr(ApConstant.User_Quit_Error_Number))
            If Not HMSCentroidMethodForms.CentroidMethodForm.bok Then Throw New ApplicationException(CStr(ApConstant.User_Quit_Error_Number))

            ' Passing 0 makes BasinCentroidWp show the worker's completion or error text.
            BasinCentroidWp(0)
        Catch ex As Exception
            ' StrComp returns 0 only when the message equals the user-quit number, so every other
            ' error is shown and cancels stay silent.
            If StrComp(ex.Message, CStr(ApConstant.User_Quit_Error_Number), vbTextCompare) Then _
                MsgBox(ex.Message, MsgBoxStyle.Information, m_caption)
        Finally

        End Try
    End Sub


    ''' <summary>
    ''' Checks that the framework and the unique ID extension are loaded, builds the layer, dialog
    ''' and field specifications for the chosen method, gets the layers through the framework dialog
    ''' and hands them to BasinCentroidWk. A nonzero silent value suppresses only the final message
    ''' from the worker.
    ''' </summary>
    Private Sub BasinCentroidWp(ByVal silent As Integer)
        Dim apLayers As ApLayers
        Dim dcLayers As dCollection
        Dim myErr As ApError
        Dim msgReturn As String
        Try
            If ApConfig.apProgMgr Is Nothing Then
                MsgBox("ApFramework9 is not loaded, load the framework and try again!")
                Exit Sub
            End If
            ' The extension is looked up through the editor by its ProgID; it is only checked for
            ' presence here, and a missing extension ends the command with a message.
            Dim uidUniqueIDMgr As New UID
            uidUniqueIDMgr.Value = "ApUniqueIDMgrExt.UniqueIDMgr"
            Dim uniqueIDMgr As ApUniqueIDMgrExt.UniqueIDMgr
            uniqueIDMgr = ApConfig.Editor.FindExtension(uidUniqueIDMgr)
            If uniqueIDMgr Is Nothing Then
                MsgBox("UniqueIDMgrExt is not found, load the extension and try again!")
                Exit Sub
            End If

            ' The active project ID is read from configuration under the current map's name. An
            ' empty value becomes "999". A non-numeric value leaves m_hmsConfig.ProjectID as it
            ' was.
            Dim pActiveProjectID As String = ApConfig.apProgMgr.GetFunctionParam(ApConfig.configNodeName, "GenerateProject", _
                    "ActiveProjectID", m_map.Name)
            pActiveProjectID = IIf(pActiveProjectID = "", "999", pActiveProjectID)
            If IsNumeric(pActiveProjectID) Then
                m_hmsConfig.ProjectID = CLng(pActiveProjectID)
            End If

            Dim layerTags As String
            Dim inputFlags As String
            Dim creationTypes As String
            Dim layerTypes As String
            Dim geometryTypes As String
            Dim featureTypes As String
            Dim layerFilter As String
            Dim defaultNames As String
            Dim layerCaptions As String
            Dim layerNames As String
            ' In each block, the comma lists are read by position, so every list must keep the
            ' same count and order as layerTags. Centroid is last in every block.
            If HMSCentroidMethodForms.CentroidMethodForm.optFP.Checked Then
                ' This option needs the subbasins and their longest flow paths as inputs. Centroid
                ' is the only entry with input flag 0 and creation type 2.
                layerTags = "Subbasin,LongestFlowpath,Centroid"
                inputFlags = "1,1,0"
                creationTypes = "0,0,2"
                layerTypes = "0,0,0"
                geometryTypes = "4,3,1"
                featureTypes = "1,1,1"
                layerFilter = ""

                ' The project ID is appended only to the last name, so with ProjectID 999 the list
                ' ends in "Centroid999" and the input layers keep their plain names.
                defaultNames = "Subbasin,LongestFlowpath,Centroid" & m_hmsConfig.ProjectID
                layerCaptions = "Subbasin,LongestFlowpath,Centroid"
                layerNames = layerTags
            End If
            If HMSCentroidMethodForms.CentroidMethodForm.optCG.Checked Then
                ' This option needs only the subbasin polygons as input.
                layerTags = "Subbasin,Centroid"
                inputFlags = "1,0"
                creationTypes = "0,2"
                layerTypes = "0,0"
                geometryTypes = "4,1"
                featureTypes = "1,1"
                layerFilter = ""

                defaultNames = "Subbasin,Centroid" & m_hmsConfig.ProjectID
                layerCaptions = "Subbasin,Centroid"
                layerNames = layerTags
            End If

            If HMSCentroidMethodForms.CentroidMethodForm.optArea.Checked Then
                ' This option also needs the flow accumulation raster and the river reaches.
                ' FlowAccGrid is the only entry with layer type 1.
                layerTags = "FlowAccGrid,Subbasin,River,Centroid"
                inputFlags = "1,1,1,0"
                creationTypes = "0,0,0,2"
                layerTypes = "1,0,0,0"
                geometryTypes = "7,4,3,1"
                featureTypes = "1,1,1,1"
                layerFilter = ""

                defaultNames = "FlowAccGrid,Subbasin,River,Centroid" & m_hmsConfig.ProjectID
                layerCaptions = "FlowAccGrid,Subbasin,River,Centroid"
                layerNames = layerTags
            End If

            'For equivalent source properties
            Dim layerSpec(9) As Object
            ' The ten slots are positional and must keep this order for GetApLayersByWrapper.
            layerSpec(0) = layerTags
            layerSpec(1) = inputFlags
            layerSpec(2) = creationTypes
            layerSpec(3) = layerTypes
            layerSpec(4) = geometryTypes
            layerSpec(5) = featureTypes
            layerSpec(6) = layerFilter
            layerSpec(7) = defaultNames
            layerSpec(8) = layerCaptions
            layerSpec(9) = layerNames

            Dim title As String
            title = "Basin Centroid Computation"
            Dim mapName As String
            mapName = ApConfig.apProgMgr.GetElementName(ApConfig.apProgMgr.pMxDoc.FocusMap)
            Dim dialogMode As String
            ' dialogMode is a String, so the 1 is stored as "1".
            dialogMode = 1
            Dim dialogSpec(5) As Object
            dialogSpec(0) = title
            ' Builds the help link from the application path, help file and a page anchor. Spaces
            ' in the topic become underscores, so "Basin Centroid" ends the link with
            ' "#Basin_Centroid".
            dialogSpec(1) = ApConfigBasic.getAppPath & ApConfig.helpFileName & "::/BrinoDor4.2.htm#" & Replace(Trim(m_helpTopic), " ", "_")
            dialogSpec(2) = ""
            dialogSpec(3) = dialogMode
            dialogSpec(4) = mapName
            dialogSpec(5) = ApConfig.configNodeName

            Dim fieldSpecs As New Collection
            With fieldSpecs
                ' Each spec begins with a layer tag and a field tag that the worker later looks up
                ' with GetApFieldByTagName. Dropping a spec here breaks that lookup for the chosen
                ' method.
                .Add("Subbasin,HYDROID, 1, 3, 12, 2, 1, HydroID, HydroID, HydroID")
                ' The Centroid DRAINID spec has 0 in the third position where the input layers'
                ' specs have 1.
                .Add("Centroid,DRAINID, 0, 3, 12, 2, 1, DrainID, DrainID, DrainID")
                If HMSCentroidMethodForms.CentroidMethodForm.optFP.Checked Then
                    .Add("LongestFlowpath,DRAINID, 1, 3, 12, 2, 1, DrainID, DrainID, DrainID")

                End If
                If HMSCentroidMethodForms.CentroidMethodForm.optArea.Checked Then
                    ' The area method needs River HYDROID and NEXTDOWNID to find the upstream
                    ' reach, and River DRAINID to match reaches to a subbasin.
                    .Add("River,HYDROID, 1, 3, 12, 2, 1, HydroID, HydroID, HydroID")
                    .Add("River,DRAINID, 1, 3, 12, 2, 1, DrainID, DrainID, DrainID")
                    .Add("River,NEXTDOWNID, 1, 3, 12, 2, 1, NextDownID, NextDownID, NextDownID")
                End If
            End With

            ' The returned collection carries the chosen ApLayers under key "0" and an ApError
            ' under key "1", as read below. Nothing returned at all is reported as a failure.
            dcLayers = m_hmsFunctions.GetApLayersByWrapper(ApConfig.apProgMgr, layerSpec, dialogSpec, fieldSpecs)
            If dcLayers Is Nothing Then
                msgReturn = "Problem with input themes.  " & _
                    "Operation cancelled!"
                Throw New ApplicationException(msgReturn)
            End If

            apLayers = dcLayers.GetValue(CStr(0))
            If apLayers Is Nothing Then
                myErr = dcLayers.GetValue(CStr(1))
                If Not (myErr Is Nothing) Then
                    msgReturn = "Problem with input themes.  " & _
                            "Operation cancelled!"
                    ' A user cancel in the layer dialog leaves quietly. If neither layers nor an
                    ' error come back, the method also ends with no message.
                    If myErr.Number <> ApConstant.User_Quit_Error_Number Then
                        msgReturn = myErr.toString & " " & msgReturn
                        Throw New ApplicationException(msgReturn)
                    Else
                        Exit Sub
                    End If
                End If
            Else
                If apLayers.Count = 0 Then
                    msgReturn = "Problem with input layers," & _
                            "Operation cancelled!"
                    Throw New ApplicationException(msgReturn)
                End If

                Dim msgReturn2 As String
                ' The worker reports through msgReturn2 rather than an exception, so its text is
                ' shown here only when not silent.
                Dim Status = BasinCentroidWk(apLayers, title, msgReturn2)
                If msgReturn2 <> "" AndAlso silent = 0 Then _
                    MsgBox(msgReturn2, MsgBoxStyle.Information, m_caption)
            End If
        Catch ex As Exception
            ' Errors raised in this method, including the input-theme failures above, are shown
            ' with "BasinCentroidWp" as the title.
            MsgBox(ex.Message, MsgBoxStyle.Information, "BasinCentroidWp")
        End Try

    End Sub


    ''' <summary>
    ''' Rebuilds centroid points for the selected subbasins. Pass one deletes old centroids in each
    ''' subbasin; pass two creates one new centroid per subbasin and copies the subbasin's HYDROID
    ''' into the centroid's DRAINID. The point comes from a flow-accumulation threshold on the river
    ''' (optArea), the midpoint of the longest flow path (optFP) or the polygon centroid (optCG).
    ''' msgReturn carries the outcome text. The return value is set only on raster-helper failure
    ''' and otherwise keeps the Long default of 0.
    ''' </summary>
    Public Function BasinCentroidWk(ByVal apLayers As ApLayers, ByVal title As String, ByRef msgReturn As String) As Long
        Dim cursor As ESRI.ArcGIS.Geodatabase.IFeatureCursor = Nothing
        Dim cursor2 As ESRI.ArcGIS.Geodatabase.IFeatureCursor = Nothing
        Dim cursor3 As ESRI.ArcGIS.Geodatabase.IFeatureCursor = Nothing
        Dim geoDataSet As ESRI.ArcGIS.Geodatabase.IGeoDataset = Nothing
        Dim pstepProgressor As IStepProgressor = Nothing
        Dim rasEnv As IRasterAnalysisEnvironment = Nothing
        Dim cur As IFeatureCursor = Nothing
        Dim pPointDefault As IPoint = Nothing
        Dim flowAccThreshold As Integer
        Dim bLeft As Boolean
        Dim dist_from_start As Double
        Dim dist_from_point As Double
        Dim asRatio As Boolean
        Dim editStarted As Boolean
        Try
            Dim apLayer As ApLayer
            Dim pFeatLayer As IFeatureLayer
            Dim pFeatClass As IFeatureClass
            Dim pFeature As IFeature
            Dim pFeatureDrainId As ApField
            Dim pFeatureDrainIdIndex As Integer

            Dim apLayer2 As ApLayer
            Dim pFeatLayer2 As IFeatureLayer
            Dim pFeatClass2 As IFeatureClass
            Dim pFeatureId2 As ApField
            Dim pFeatureId2Index As Integer

            Dim apLayer3 As ApLayer

            ' Both layers are found by the tags used in the specs. The field indexes are resolved
            ' once, against each layer's own feature class, and reused for every feature in the
            ' loops.
            apLayer = apLayers.GetApLayerByTagName("Centroid")
            pFeatLayer = apLayer.pLayer
            pFeatClass = pFeatLayer.FeatureClass
            pFeatureDrainId = apLayer.Fields.GetApFieldByTagName("DRAINID")
            pFeatureDrainIdIndex = pFeatClass.FindField(pFeatureDrainId.Name)

            apLayer2 = apLayers.GetApLayerByTagName("Subbasin")
            pFeatLayer2 = apLayer2.pLayer
            pFeatClass2 = pFeatLayer2.FeatureClass
            pFeatureId2 = apLayer2.Fields.GetApFieldByTagName("HYDROID")
            pFeatureId2Index = pFeatClass2.FindField(pFeatureId2.Name)

            'Check for a selection set.
            Dim selectionSetNo As Long
            Dim mySelectionSet As ISelectionSet = Nothing
            Dim clearSelection As Boolean
            Dim selectionStatus As Long
            ' The call supplies the cursor over the subbasins to process, their count, the
            ' selection set and the clearSelection flag, all used below. A nonzero status stops
            ' the run before any edit session starts.
            selectionStatus = m_hmsFunctions.GetSelectionFeatureLayer(pFeatLayer2, cursor, selectionSetNo, mySelectionSet, _
                        clearSelection)
            If selectionStatus <> 0 Then
                msgReturn = "Could not get the selection set for " & _
                        apLayer2.Name & ",Operation cancelled!"
                Exit Function
            End If

            Dim pStatusBar As IStatusBar = m_app.StatusBar
            pstepProgressor = pStatusBar.ProgressBar
            pstepProgressor.Show()
            ' The progress range is set only for more than one subbasin, and each loop's Step
            ' calls use the same test.
            If selectionSetNo > 1 Then
                pstepProgressor.MaxRange = selectionSetNo
                pstepProgressor.MinRange = 0
                pstepProgressor.Message = "Computing centroid."
                pstepProgressor.StepValue = 1
                pstepProgressor.Position = 0
            End If

            m_mousecursor.SetCursor(2)
            m_app.StatusBar.Message(0) = "Computing centroid.."
            ' The first subbasin is read before editing starts; pass one advances the same cursor.
            Dim pFeature2 As IFeature = cursor.NextFeature
            Dim pDataset As ESRI.ArcGIS.Geodatabase.IDataset
            pDataset = pFeatClass
            Dim pWorkspace As IWorkspace = pDataset.Workspace
            ' Editing is opened on the Centroid class's workspace. editStarted lets Catch and
            ' Finally discard only a session that this run opened.
            m_utilsGen.Try2RegisterAsVersioned(pDataset, True)
            ApConfig.Editor.StartEditing(pWorkspace)
            editStarted = True
            ApConfig.Editor.StartOperation()

            Dim aFeatureCount As Long = 0
            Dim cancel As ESRI.ArcGIS.esriSystem.ITrackCancel = New ESRI.ArcGIS.Display.CancelTracker
            Dim pNumberSelected As Long
            ' Pass one removes every Centroid point the spatial query returns for the subbasin
            ' shape with the contains relation, so a rerun leaves one centroid per subbasin
            ' instead of stacking duplicates.
            If mySelectionSet.Count > 0 Then

                While Not pFeature2 Is Nothing
                    Dim mindGeom As IGeometry = pFeature2.ShapeCopy
                    Dim ifcursor As ESRI.ArcGIS.Geodatabase.IFeatureCursor = HMSFunctions.SpatialQuery( _
                    pFeatClass, mindGeom, esriSpatialRelEnum.esriSpatialRelContains, pNumberSelected)

                    Dim pFeatureOld As IFeature = ifcursor.NextFeature()
                    While Not pFeatureOld Is Nothing
                        pFeatureOld.Delete()
                        pFeatureOld = ifcursor.NextFeature
                    End While
                    If Not ifcursor Is Nothing Then
                        ReleaseComObject(ifcursor)
                        ifcursor = Nothing
                    End If

                    pFeature2 = cursor.NextFeature
                End While
            End If
            ' Pass one exhausted the cursor, so it is released and a fresh cursor over the same
            ' selection set drives pass two.
            If Not cursor Is Nothing Then
                ReleaseComObject(cursor)
                cursor = Nothing
            End If
            mySelectionSet.Search(Nothing, False, cursor)

            pFeature2 = cursor.NextFeature

            ' Area method: within the subbasin it keeps the cells whose flow accumulation is the
            ' smallest value above a threshold taken from the river reach, and uses the first such
            ' cell as the centroid.
            If HMSCentroidMethodForms.CentroidMethodForm.optArea.Checked Then
                apLayer3 = apLayers.GetApLayerByTagName("FlowAccGrid")
                Dim pRasterLayer As IRasterLayer
                pRasterLayer = apLayer3.pLayer
                geoDataSet = pRasterLayer.Raster

                Dim apLayer4 As ApLayer
                Dim pFeatLayer4 As IFeatureLayer
                Dim pFeatClass4 As IFeatureClass

                apLayer4 = apLayers.GetApLayerByTagName("River")
                pFeatLayer4 = apLayer4.pLayer
                pFeatClass4 = pFeatLayer4.FeatureClass
                ' Refreshes the River field indexes against this class before reading values by
                ' index.
                apLayer4.Fields.UpdateFieldsIndex(pFeatClass4)
                Dim pFeatureDrainId4 As ApField
                pFeatureDrainId4 = apLayer4.Fields.GetApFieldByTagName("DRAINID")
                Dim pFeatureHydroId4 As ApField
                pFeatureHydroId4 = apLayer4.Fields.GetApFieldByTagName("HYDROID")
                Dim pFeatureNext As ApField
                pFeatureNext = apLayer4.Fields.GetApFieldByTagName("NEXTDOWNID")

                Dim hmsHelper As New RasterHelper
                ' The flow accumulation raster sets the default analysis environment. A helper
                ' message aborts with the forced error code, and Finally then discards the edit
                ' session.
                rasEnv = RasterHelper.SetNewDefaultEnvironment(geoDataSet, msgReturn)
                If msgReturn <> "" Then
                    BasinCentroidWk = ApConstant.Forced_BY_EXCEPTION_Error_Number
                    Exit Function
                End If

                'get the siz of one cell
                Dim pdistCellSize As Double
                ' The mean cell size is used to pull the sampling point back from the end of the
                ' reach.
                pdistCellSize = RasterHelper.GetMeanCellSize(DirectCast(geoDataSet, ESRI.ArcGIS.Geodatabase.IRaster), msgReturn)
                If msgReturn = "" Then
                    'then do nothing
                Else
                    BasinCentroidWk = ApConstant.Forced_BY_EXCEPTION_Error_Number
                    Exit Function
                End If

                While Not pFeature2 Is Nothing
                    pPointDefault = Nothing
                    ' Limits raster work to the subbasin's envelope for each feature, which keeps
                    ' each step's rasters small.
                    rasEnv.SetExtent(esriRasterEnvSettingEnum.esriRasterEnvValue, _
                                     pFeature2.Extent.Envelope, geoDataSet)

                    rasEnv.SetAsNewDefaultEnvironment()
                    aFeatureCount = aFeatureCount + 1
                    If cancel.Continue = False Then
                        msgReturn = ""
                        Exit Function
                    End If
                    ' The subbasin's HYDROID value is matched against River DRAINID and later
                    ' stored as the centroid's DRAINID. The value is joined into the where clause
                    ' without quotes, so it is used as a number.
                    Dim DrainID As Object = pFeature2.Value(pFeatureId2Index)
                    Dim pQueryFilter01 As IQueryFilter = New QueryFilter
                    pQueryFilter01.WhereClause = pFeatureDrainId4.Name & " = " & _
                                    DrainID & _
                                    ""
                    ' Only the first reach with this DRAINID is used. The cursor is released at
                    ' once because only that feature is needed.
                    cur = pFeatClass4.Search(pQueryFilter01, False)
                    Dim pFeature4 As IFeature = cur.NextFeature
                    If Not cur Is Nothing Then
                        ReleaseComObject(cur)
                        cur = Nothing
                    End If
                    ' A subbasin with no river reach gets a centroid without a point.
                    If Not pFeature4 Is Nothing Then
                    ' A reach whose NEXTDOWNID equals this reach's HYDROID flows into it; its
                    ' existence decides which threshold formula applies below.
                    Dim HydroID4 As Object = pFeature4.Value(pFeatureHydroId4.index)
                    pQueryFilter01.WhereClause = pFeatureNext.Name & " = " & _
                                    HydroID4 & _
                                    ""
                    Dim cur4 As IFeatureCursor = pFeatClass4.Search(pQueryFilter01, False)
                    Dim pFeature5 As IFeature = cur4.NextFeature
                    If Not cur4 Is Nothing Then
                        ReleaseComObject(cur4)
                        cur4 = Nothing
                    End If

                    Dim riverCurve As ICurve = pFeature4.ShapeCopy
                    Dim subCurve As ICurve
                    Dim flowAccAtEnd As Long
                    Dim flowAccAtStart As Long
                    ' Cuts one cell size off the end of the reach. For a 1500 length and a 30 cell
                    ' size the subcurve runs from 0 to 1470, and its ToPoint is sampled.
                    riverCurve.GetSubcurve(0, riverCurve.Length - pdistCellSize, _
                                                False, subCurve)
                    flowAccAtEnd = RasterHelper.GetCellValue(subCurve.ToPoint, pRasterLayer, msgReturn)

                    ' Without an upstream reach the threshold is half the end value (3000 gives
                    ' 1500). With one it is the mean of start and end (1000 and 3000 give 2000).
                    ' CInt rounds halves to even, so 1250.5 becomes 1250.
                    If pFeature5 Is Nothing Then
                        flowAccThreshold = CInt(flowAccAtEnd / 2)
                    Else
                        flowAccAtStart = RasterHelper.GetCellValue(subCurve.FromPoint, pRasterLayer, msgReturn)
                        flowAccThreshold = CInt((flowAccAtStart + flowAccAtEnd) / 2)
                    End If

                    ' The filter selects only this subbasin by OID. It is rasterized into a mask
                    ' so that the raster steps below see only cells inside the polygon.
                    Dim pQueryFilter As IQueryFilter = New QueryFilter
                    pQueryFilter.WhereClause = pFeatClass2.OIDFieldName & " = " & _
                                    pFeature2.OID
                    Dim pFeatureClassDescriptor As IFeatureClassDescriptor = New FeatureClassDescriptor
                    pFeatureClassDescriptor.Create(pFeatClass2, pQueryFilter, pFeatClass2.OIDFieldName)
                    Dim rasConverter As IRasterConvertHelper = New RasterConvertHelper
                    Dim geoDataSetMask As IGeoDataset
                    geoDataSetMask = rasConverter.ToRaster1(pFeatureClassDescriptor, "GRID", rasEnv)
                    rasEnv.Mask = geoDataSetMask
                    rasEnv.SetAsNewDefaultEnvironment()

                    Dim pMyRasterMakerOp As IRasterMakerOp = New RasterMakerOp
                    Dim mathOp As ILogicalOp = New RasterMathOps
                    Dim condOp As IConditionalOp = New RasterConditionalOp
                    Dim zonalOp As IZonalOp = New RasterZonalOp

                    Dim geoDataSet1 As IGeoDataset
                    ' A constant raster at the threshold, compared cell by cell with the flow
                    ' accumulation raster.
                    geoDataSet1 = pMyRasterMakerOp.MakeConstant(flowAccThreshold, True)
                    ' With debug enabled, each intermediate raster is added to the map under its
                    ' own name.
                    If ApConfig.apProgMgr.iProgDebug > 0 Then
                        m_utilsGen.AddRasterLayer(m_app, geoDataSet1, "geoConst", True, True)
                    End If
                    Dim geoDataSet3 As IGeoDataset
                    ' Cells whose flow accumulation is at or below flowAccThreshold become 1 and the
                    ' rest become 0.
                    geoDataSet3 = mathOp.LessThanEqual(geoDataSet, geoDataSet1)
                    If ApConfig.apProgMgr.iProgDebug > 0 Then
                        m_utilsGen.AddRasterLayer(m_app, geoDataSet3, "geoLessThan", True, True)
                    End If
                    Dim geoDataSet4 As IGeoDataset
                    ' SetNull blanks the cells where its condition is nonzero. Cells at or below
                    ' the threshold turn to NoData, and cells above it keep the value 0 and form
                    ' the single zone.
                    geoDataSet4 = condOp.SetNull(geoDataSet3, geoDataSet3)
                    If ApConfig.apProgMgr.iProgDebug > 0 Then
                        m_utilsGen.AddRasterLayer(m_app, geoDataSet4, "geoZone", True, True)
                    End If

                    Dim geoDataSet2 As IGeoDataset
                    ' Takes the minimum flow-accumulation value over that one zone and ignores
                    ' NoData. The later steps keep only the cells that equal this value.
                    geoDataSet2 = zonalOp.ZonalStatistics(geoDataSet4, geoDataSet, esriGeoAnalysisStatisticsEnum.esriGeoAnalysisStatsMinimum, True)
                    If ApConfig.apProgMgr.iProgDebug > 0 Then
                        m_utilsGen.AddRasterLayer(m_app, geoDataSet2, "geoMin", True, True)
                    End If
                    Dim geoDataSet5 As IGeoDataset
                    ' After the zonal minimum, for example 2004 with a threshold of 2000, this
                    ' marks 1 where a cell differs from that minimum and 0 where it equals it.
                    geoDataSet5 = mathOp.NotEqual(geoDataSet, geoDataSet2)
                    If ApConfig.apProgMgr.iProgDebug > 0 Then
                        m_utilsGen.AddRasterLayer(m_app, geoDataSet5, "geoCondition", True, True)
                    End If
                    Dim geoDataSet6 As IGeoDataset
                    ' Keeps only the cells equal to the zone minimum and blanks the rest, leaving
                    ' the candidate centroid cells.
                    geoDataSet6 = condOp.SetNull(geoDataSet5, geoDataSet2)
                    If ApConfig.apProgMgr.iProgDebug > 0 Then
                        m_utilsGen.AddRasterLayer(m_app, geoDataSet6, "geoPoint", True, True)
                    End If
                    ' The remaining cells become points. Only the first point is used, and if none
                    ' is found the centroid is stored without a shape.
                    Dim pFC As IFeatureClass = rasConverter.ToShapefile(geoDataSet6, _
                         ESRI.ArcGIS.Geometry.esriGeometryType.esriGeometryPoint, rasEnv)
                    If Not pFC Is Nothing Then
                        cursor3 = pFC.Search(Nothing, False)
                        pFeature = cursor3.NextFeature()
                        If Not pFeature Is Nothing Then
                            pPointDefault = pFeature.ShapeCopy
                        End If
                        If Not cursor3 Is Nothing Then
                            ReleaseComObject(cursor3)
                            cursor3 = Nothing
                        End If
                    End If
                    End If
                    ' A Centroid feature is created for every subbasin visited, with or without a
                    ' point, and always carries the subbasin's ID.
                    Dim pFeature3 As IFeature
                    pFeature3 = pFeatClass.CreateFeature()
                    If Not pPointDefault Is Nothing Then
                        pFeature3.Shape = pPointDefault
                    End If
                    pFeature3.Value(pFeatureDrainIdIndex) = DrainID
                    pFeature3.Store()

                    pFeature2 = cursor.NextFeature
                    If selectionSetNo > 1 Then
                        pstepProgressor.Step()
                        pstepProgressor.Message = "Computing centroid " & CStr(aFeatureCount) & ".. Hit Esc to Cancel"
                    End If
                End While
            End If

            If HMSCentroidMethodForms.CentroidMethodForm.optFP.Checked Then
                Dim apLayer4 As ApLayer
                Dim pFeatLayer4 As IFeatureLayer
                Dim pFeatClass4 As IFeatureClass

                apLayer4 = apLayers.GetApLayerByTagName("LongestFlowpath")
                pFeatLayer4 = apLayer4.pLayer
                pFeatClass4 = pFeatLayer4.FeatureClass
                apLayer4.Fields.UpdateFieldsIndex(pFeatClass4)
                Dim pFeatureDrainId4 As ApField
                pFeatureDrainId4 = apLayer4.Fields.GetApFieldByTagName("DRAINID")

                ' Flow-path method: the point sits halfway along the first LongestFlowpath feature
                ' whose DRAINID matches the subbasin's HYDROID.
                While Not pFeature2 Is Nothing
                    pPointDefault = Nothing
                    aFeatureCount = aFeatureCount + 1
                    If cancel.Continue = False Then
                        msgReturn = ""
                        Exit Function
                    End If
                    Dim DrainID As Object = pFeature2.Value(pFeatureId2Index)
                    Dim pQueryFilter01 As IQueryFilter = New QueryFilter
                    pQueryFilter01.WhereClause = pFeatureDrainId4.Name & " = " & _
                                    DrainID & _
                                    ""
                    cursor2 = pFeatClass4.Search(pQueryFilter01, False)
                    Dim pFeature4 As IFeature = cursor2.NextFeature
                    Dim curve As ESRI.ArcGIS.Geometry.ICurve
                    If Not pFeature4 Is Nothing Then
                        curve = pFeature4.ShapeCopy
                        pPointDefault = New Point
                        ' With asRatio True, 0.5 means half the curve length whatever its units.
                        curve.QueryPoint(esriSegmentExtension.esriNoExtension, 0.5, True, pPointDefault)

                    End If
                    If Not cursor2 Is Nothing Then
                        ReleaseComObject(cursor2)
                        cursor2 = Nothing
                    End If
                    Dim pFeature3 As IFeature
                    pFeature3 = pFeatClass.CreateFeature()
                    If Not pPointDefault Is Nothing Then
                        pFeature3.Shape = pPointDefault
                    End If
                    pFeature3.Value(pFeatureDrainIdIndex) = DrainID
                    pFeature3.Store()

                    pFeature2 = cursor.NextFeature
                    If selectionSetNo > 1 Then
                        pstepProgressor.Step()
                        pstepProgressor.Message = "Computing centroid " & CStr(aFeatureCount) & ".. Hit Esc to Cancel"
                    End If
                End While
            End If

            If HMSCentroidMethodForms.CentroidMethodForm.optCG.Checked Then
                ' Polygon method: uses the area centroid and moves it onto the boundary when it
                ' falls outside the polygon, as it can for crescent or multi-part shapes.
                While Not pFeature2 Is Nothing
                    aFeatureCount = aFeatureCount + 1
                    If cancel.Continue = False Then
                        msgReturn = ""
                        Exit Function
                    End If
                    Dim DrainID As Object = pFeature2.Value(pFeatureId2Index)
                    ' Shape, not ShapeCopy, is simplified here, so the centroid is computed on the
                    ' corrected geometry. The feature is not stored, so the change is not saved.
                    Dim newPolygon As IPolygon = pFeature2.Shape
                    Dim fTopoOp As ESRI.ArcGIS.Geometry.ITopologicalOperator2
                    fTopoOp = newPolygon
                    fTopoOp.IsKnownSimple = False
                    fTopoOp.Simplify()
                    Dim areaM As ESRI.ArcGIS.Geometry.IArea
                    areaM = newPolygon
                    pPointDefault = areaM.Centroid
                    Dim rOp As ESRI.ArcGIS.Geometry.IRelationalOperator
                    rOp = pFeature2.ShapeCopy

                    ' QueryPointAndDistance returns the nearest point on the polygon's boundary to
                    ' the outside centroid, and that point replaces it.
                    If rOp.Disjoint(pPointDefault) Then
                        Dim p As ESRI.ArcGIS.Geometry.ICurve = pFeature2.ShapeCopy
                        Dim newPoint As IPoint = New Point
                        p.QueryPointAndDistance(esriSegmentExtension.esriNoExtension, pPointDefault, _
                                                asRatio, newPoint, dist_from_start, _
                                                 dist_from_point, bLeft)
                        pPointDefault = newPoint
                        ReleaseComObject(p)
                    End If

                    Dim pFeature3 As IFeature
                    pFeature3 = pFeatClass.CreateFeature()
                    If Not pPointDefault Is Nothing Then
                        pFeature3.Shape = pPointDefault
                    End If
                    pFeature3.Value(pFeatureDrainIdIndex) = DrainID
                    pFeature3.Store()

                    pFeature2 = cursor.NextFeature
                    If selectionSetNo > 1 Then
                        pstepProgressor.Step()
                        pstepProgressor.Message = "Computing centroid " & CStr(aFeatureCount) & ".. Hit Esc to Cancel"
                    End If
                End While
            End If
            ' These steps run only after a full pass. Stopping the operation and then editing with
            ' True saves both the deletions and the new centroids.
            m_hmsFunctions.setApLayerRenderer(apLayer, Nothing, "")
            m_doc.UpdateContents()
            ApConfig.Editor.StopOperation("")
            ApConfig.Editor.StopEditing(True)
            ' Puts the original subbasin selection back unless the selection helper reported that
            ' it should be cleared.
            If Not clearSelection Then
                m_hmsFunctions.ReAssignSelectionSet(m_map, pFeatLayer2, mySelectionSet)
            End If
            If Not cursor Is Nothing Then
                ReleaseComObject(cursor)
                cursor = Nothing
            End If
            ' Tags the Centroid layer with the subbasin layer's alias, linking the output to the
            ' polygons it came from.
            apLayer.SetTagValue("Subbasin", _
               apLayer2.Alias)

            msgReturn = "Basin centroid computation is completed!"
        Catch ex As Exception
            ' Edits are discarded only if this run opened the session and it is still open, so an
            ' error raised before StartEditing does not stop a session the user had open.
            If editStarted AndAlso ApConfig.Editor.EditState = ESRI.ArcGIS.Editor.esriEditState.esriStateEditing Then
                ApConfig.Editor.StopOperation("")
                ApConfig.Editor.StopEditing(False)
            End If
            ' The full exception text, including the stack trace, goes back to BasinCentroidWp for
            ' display.
            msgReturn = ex.ToString
        Finally
            ' Esc or a raster helper error leaves the function with this run's edit session still
            ' open; its deletions and new centroids are discarded here.
            If editStarted AndAlso ApConfig.Editor.EditState = ESRI.ArcGIS.Editor.esriEditState.esriStateEditing Then
                ApConfig.Editor.StopOperation("")
                ApConfig.Editor.StopEditing(False)
            End If
            If Not pstepProgressor Is Nothing Then pstepProgressor.Hide()
            m_activeview.Refresh()
            If Not cursor Is Nothing Then
                ReleaseComObject(cursor)
                cursor = Nothing
            End If
            If Not cursor2 Is Nothing Then
                ReleaseComObject(cursor2)
                cursor2 = Nothing
            End If
            If Not cursor3 Is Nothing Then
                ReleaseComObject(cursor3)
                cursor3 = Nothing
            End If
            If Not cur Is Nothing Then
                ReleaseComObject(cur)
                cur = Nothing
            End If
            If Not rasEnv Is Nothing Then
                ' The mask is reset to the flow accumulation raster before the environment is made
                ' the default again, so later raster work is not confined to the last subbasin's
                ' mask.
                rasEnv.Mask = geoDataSet
                rasEnv.SetAsNewDefaultEnvironment()
                ReleaseComObject(rasEnv)
                rasEnv = Nothing
            End If
        End Try

    End Function

End Class
