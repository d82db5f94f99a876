' Fills a combined land use, soil code and curve number text field on each polygon of a
' soil/land-use layer, then converts that field into a GRID raster and adds it to the map.
' OnCreate sets the command's captions and help topic. OnClick takes the current document, map and
' cursor into fields and calls GenerateLUSTWp. GenerateLUSTWp checks that the framework and unique
' ID extension are loaded, collects three layers and their fields through the framework dialog,
' and passes them to GenerateLUSTWk. GenerateLUSTWk uses m_app, m_mousecursor and m_activeview, so
' OnCreate and OnClick must have run before it is called.
Option Strict Off
Option Explicit On

Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Catalog
Imports ESRI.ArcGIS.CatalogUI
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.GeoDatabaseUI
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.DataSourcesFile
Imports ESRI.ArcGIS.DataSourcesGDB
Imports ESRI.ArcGIS.Display 'for cancel tracker
Imports System.IO
Imports ESRI.ArcGIS.Geometry
Imports ESRI.APWR.ApHydro
Imports ESRI.ArcGIS.ADF
Imports ApUniqueIDMgrExt
Imports ApFramework9
Imports ESRI.ArcGIS.Utility
Imports ESRI.ArcGIS.Utility.BaseClasses
Imports ESRI.ArcGIS.Editor
Imports ESRI.ArcGIS.GeoAnalyst
Imports ESRI.ArcGIS.DataSourcesRaster
Imports ESRI.ArcGIS.SpatialAnalyst

''' <summary>
''' The three GUIDs below register the command as a COM class with its interface and events;
''' changing any of them makes the host see a different component.
''' </summary>
<ComClass(GenerateLUSTGrid.ClassId, GenerateLUSTGrid.InterfaceId, GenerateLUSTGrid.EventsId)> _
Public Class GenerateLUSTGrid
    Inherits BaseCommand

    Public Const ClassId As String = "E4A95861-8B0E-4C81-8F78-4C09DC26AF19"
    Public Const InterfaceId As String = "1099AAF7-FA93-4140-A72E-56AD6C730CA8"
    Public Const EventsId As String = "D5A9C910-6CE2-4886-9B5F-474574B8128A"

    Private m_app As IApplication
    Private m_doc As IMxDocument
    Private m_map As IMap
    Private m_activeview As IActiveView
    Private m_hmsConfig As HMSConfig
    Private m_mousecursor As IMouseCursor
    Private m_hmsFunctions As New HMSFunctions
    Private m_helpTopic As String
    Private m_utilsGen As New ApFramework9.ApUtilsGen

    ''' <summary>
    ''' The hook is the host application; every later call to m_app depends on it being kept here.
    ''' </summary>
    Public Overrides Sub OnCreate(ByVal hook As Object)
        m_app = hook
        m_hmsConfig = New HMSConfig(m_app, True, "hms")
        m_bitmap = Nothing
        m_category = m_hmsConfig.ToolsCategory
        m_caption = "Generate LU/ST Grid"
        m_message = "Generate LU/ST Grid"
        m_name = m_category & "_" & m_caption
        m_toolTip = m_caption
        m_helpFile = ApConfig.helpFileName
        m_helpTopic = ApConfig.apProgMgr.GetFunctionParam(ApConfig.configNodeName, "GenerateLUSTGrid", ApConfig.apProgMgr.GetResString(ApKeyConstants.apFG_HelpTopic), "")
        ' When the configuration has no entry and returns "", the help topic falls back to the
        ' caption, "Generate LU/ST Grid".
        m_helpTopic = IIf(m_helpTopic = "", m_caption, m_helpTopic)
    End Sub

    ''' <summary>
    ''' Document, map and active view are re-read on each click, so the map that has focus at click
    ''' time is the one processed and refreshed.
    ''' </summary>
    Public Overrides Sub OnClick()
        Try
            m_doc = m_app.Document
            m_map = m_doc.FocusMap
            m_activeview = m_map
            m_mousecursor = New MouseCursor
            m_mousecursor.SetCursor(2)

            GenerateLUSTWp(0)


        Catch ex As Exception
            ' StrComp with CompareMethod.Text ignores case, so a message matching the user-quit
            ' constant in any casing closes without a message box.
            If StrComp(ex.Message, ApConstant.User_Quit_Error_Number, CompareMethod.Text) <> 0 Then
                MsgBox(ex.Message, MsgBoxStyle.Information, m_caption)
            End If
        Finally
        End Try
    End Sub

    ''' <summary>
    ''' A nonzero silent value suppresses only the final success or failure box; OnClick always
    ''' passes 0, and errors caught below are still shown.
    ''' </summary>
    Private Sub GenerateLUSTWp(ByVal silent As Integer)

        Dim apLayers As ApLayers 'all theme layers of the map
        Dim dLayers As dCollection
        Dim fieldSpecs As Collection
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
        Dim layerSpec(9) As Object
        Dim dialogSpec(5) As Object
        Dim processName As String
        Dim mapName As String
        Dim pUID As UID
        Dim idMgr As UniqueIDMgr
        Dim functionReturn As ApError
        Dim dialogMode As String
        Dim returnCode As Long
        Dim s As String

        Try
            If ApConfig.apProgMgr Is Nothing Then
                MsgBox("ApFramework9 is not loaded, load the framework and try again!")
                Exit Sub
            End If
            pUID = New UID
            pUID.Value = "ApUniqueIDMgrExt.UniqueIDMgr"
            idMgr = ApConfig.Editor.FindExtension(pUID)

            If idMgr Is Nothing Then
                MsgBox("UniqueIDMgrExt is not found, load the extension and try again!")
                Exit Sub
            End If

            ' These comma lists are parallel: the n-th item of each describes the n-th layer, so
            ' every list must keep three items in the same order, and the tags must match the ones
            ' GenerateLUSTWk looks up.
            layerTags = "HydroDEM,SoilLUPoly,SoilLUCNGrid"
            inputFlags = "1,1,0"
            creationTypes = "0,0,1"
            layerTypes = "1,0,1"
            geometryTypes = "7,4,7"
            featureTypes = "1,1,1"
            layerFilter = ""
            defaultNames = "HydroDEM,CNPoly,LUSoilType"
            layerCaptions = "HydroDEM,Curve Number Polygon,Land Use Soil Type"
            layerNames = "HydroDEM,CNPoly,LUSoilType"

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

            processName = "Land Use Soil Type Grid Generation"
            mapName = ApConfig.apProgMgr.GetElementName(ApConfig.apProgMgr.pMxDoc.FocusMap)
            ' dialogMode is a String, so under Option Strict Off the integer 1 is stored as "1"
            ' and passed that way in dialogSpec(3).
            dialogMode = 1 'ApKeyConstants.apReturnStringCOOKIE
            dialogSpec(0) = processName
            dialogSpec(1) = ApConfigBasic.getAppPath & ApConfig.helpFileName 'help file
            dialogSpec(2) = m_helpTopic 'help topic
            dialogSpec(3) = dialogMode
            dialogSpec(4) = mapName
            dialogSpec(5) = ApConfig.configNodeName

            ' Each entry begins with the layer tag and a field tag; GenerateLUSTWk resolves these
            ' same field tags (LANDUSE through LUSOIL) to column indexes, so renaming a tag here
            ' means renaming it there too.
            fieldSpecs = New Collection
            With fieldSpecs
                .Add("SoilLUPoly,LANDUSE, 1, 3, 12, 2, 1, LandUse, LandUse, LandUse")
                .Add("SoilLUPoly,PCTA, 1, 3, 12, 2, 1, PctA, PctA, PctA")
                .Add("SoilLUPoly,PCTB, 1, 3, 12, 2, 1, PctB, PctB, PctB")
                .Add("SoilLUPoly,PCTC, 1, 3, 12, 2, 1, PctC, PctC, PctC")
                .Add("SoilLUPoly,PCTD, 1, 3, 12, 2, 1, PctD, PctD, PctD")
                .Add("SoilLUPoly,CN, 1, 3, 12, 2, 1, CN, CN, CN")
                .Add("SoilLUPoly,SOILCODE, 1, 4, 50, 2, 1, SoilCode, SoilCode, SoilCode")
                .Add("SoilLUPoly,LUSOIL, 0, 4, 50, 2, 1, LUSoil, LUSoil, LUSoil")
            End With


            ' The returned collection holds the chosen layers under key "0" and, when no layers
            ' are returned, an error object under key "1".
            dLayers = m_hmsFunctions.GetApLayersByWrapper(ApConfig.apProgMgr, layerSpec, dialogSpec, fieldSpecs)

            If dLayers Is Nothing Then
                s = "Problem with input themes.  Operation cancelled!"
                Throw New ApplicationException(s)
            End If

            apLayers = dLayers.GetValue(CStr(0))

            ' No layers and no error object means the dialog was cancelled, so the method exits
            ' quietly; a user-quit error also exits quietly, and any other error is thrown to the
            ' handler below.
            If apLayers Is Nothing Then
                functionReturn = dLayers.GetValue(CStr(1))
                If functionReturn Is Nothing Then
                    'user cancelled, do nothing
                Else
                    s = "Problem with input themes.  Operation cancelled!"
                    If functionReturn.Number <> ApConstant.User_Quit_Error_Number Then
                        s = functionReturn.toString & " " & s
                        Throw New ApplicationException(s)
                    End If
                End If
                Exit Sub
            End If

            'if we reach here, everythings seems to be ok, carry on with the function

            If apLayers.Count = 0 Then
                s = "Problem with input layers,Operation cancelled!"
                Throw New ApplicationException(s)
            End If

            ' GenerateLUSTWk returns 0 when it finishes; on failure it rethrows its exception,
            ' which reaches the Catch below rather than the failure branch here.
            returnCode = GenerateLUSTWk(apLayers, processName)

            If returnCode <> ApConstant.User_Quit_Error_Number Then
                If silent = 0 Then
                    If returnCode = 0 Then
                        MsgBox("Landuse soil type grid computation is completed!", MsgBoxStyle.Information, processName)
                    Else
                        MsgBox("Error occurred while landuse soil type grid computation!", MsgBoxStyle.Information, processName)
                    End If
                End If
            End If



        Catch ex As Exception
            ' A cancel raised by the worker arrives here as "Operation cancelled by the user!" and
            ' is shown even when silent is nonzero.
            MsgBox(ex.Message, MsgBoxStyle.Information, "GenerateLUSTWp")
        End Try
    End Sub

    ''' <summary>
    ''' Works through the selected polygons, or all polygons when none are selected, committing
    ''' edits in batches, then rasterizes the LUSOIL field into the grid layer's target location.
    ''' Returns 0 on success; on any failure it stops its own edit session without saving and
    ''' rethrows.
    ''' </summary>
    Public Function GenerateLUSTWk(ByVal apLayers As ApLayers, ByVal title As String) As Long
        Dim pProgBar As IStepProgressor

        Dim pLayer As ApLayer

        Dim pClass As IFeatureClass
        Dim pFLayer As IFeatureLayer

        Dim pConversionOp As IConversionOp
        Dim pDataset As IDataset
        Dim pRasDataset As IRasterDataset
        Dim pCursor As IFeatureCursor
        Dim pFeature As IFeature

        Dim pFCDescriptor As IFeatureClassDescriptor

        Dim pFSelection As ESRI.ArcGIS.Carto.IFeatureSelection

        Dim pGeoDataset As IGeoDataset
        Dim pRasterLayer As IRasterLayer

        Dim fileCN As String
        Dim fileLU As String
        Dim fileST As String
        Dim errReport As System.ApplicationException
        Dim msg As String

        Dim ctr As Long
        Dim totalNumFeat As Long
        Dim selectedIDs As ISelectionSet
        Dim editBatch As Integer

        Dim winStatusBar As IStatusBar
        Dim strVal As Object
        Dim pWS As IWorkspace

        Dim pRaster As IRaster
        Dim pRasAnaEnv As IRasterAnalysisEnvironment

        Dim apLayerDEM As ApLayer
        Dim apLayerLUSoilGrid As ApLayer
        Dim pRasWS As IWorkspace
        Dim editStarted As Boolean


        Try

            ' These tag names must match the entries in layerTags in GenerateLUSTWp.
            pLayer = apLayers.GetApLayerByTagName("SoilLUPoly")
            pFLayer = pLayer.pLayer
            pClass = pFLayer.FeatureClass

            ' Field indexes are refreshed against this feature class first, so the index lookups
            ' below point at its actual columns.
            pLayer.Fields.UpdateFieldsIndex(pClass)


            apLayerDEM = apLayers.GetApLayerByTagName("HydroDEM")
            pRasterLayer = apLayerDEM.pLayer

            ' The DEM raster, taken as a geodataset, later supplies the analysis environment for
            ' the conversion.
            pGeoDataset = pRasterLayer.Raster


            apLayerLUSoilGrid = apLayers.GetApLayerByTagName("SoilLUCNGrid")


            Dim fdPCTA As Long
            Dim fdPCTB As Long
            Dim fdPCTC As Long
            Dim fdPCTD As Long
            Dim fdLandUse As Long
            Dim fdCN As Long
            Dim fdSoilCode As Long
            Dim fdLUSoil As Long

            fdPCTA = pLayer.Fields.GetApFieldByTagName("PCTA").index
            fdPCTB = pLayer.Fields.GetApFieldByTagName("PCTB").index
            fdPCTC = pLayer.Fields.GetApFieldByTagName("PCTC").index
            fdPCTD = pLayer.Fields.GetApFieldByTagName("PCTD").index
            fdLandUse = pLayer.Fields.GetApFieldByTagName("LANDUSE").index
            fdCN = pLayer.Fields.GetApFieldByTagName("CN").index
            fdSoilCode = pLayer.Fields.GetApFieldByTagName("SOILCODE").index
            fdLUSoil = pLayer.Fields.GetApFieldByTagName("LUSOIL").index

            pFSelection = pFLayer
            selectedIDs = pFSelection.SelectionSet
            totalNumFeat = selectedIDs.Count
            ' With nothing selected, every feature is selected into an ID set held in the scratch
            ' workspace; for example, a layer of 120 features with no selection gives totalNumFeat
            ' = 120. pWS is reassigned to the layer's workspace further down.
            If totalNumFeat = 0 Then 'all features in the theme 
                Dim sWSF As IScratchWorkspaceFactory
                sWSF = New ScratchWorkspaceFactory
                pWS = sWSF.DefaultScratchWorkspace()
                selectedIDs = pClass.Select(Nothing, esriSelectionType.esriSelectionTypeIDSet, esriSelectionOption.esriSelectionOptionNormal, pWS)
                totalNumFeat = selectedIDs.Count
            End If

            winStatusBar = m_app.StatusBar
            pProgBar = winStatusBar.ProgressBar

            pProgBar.Show()
            ' The bar is shown in every case but its range is set only for more than one feature;
            ' the Step call in the loop uses the same test.
            If totalNumFeat > 1 Then
                pProgBar.MaxRange = totalNumFeat
                pProgBar.MinRange = 0
                pProgBar.Message = "Computing landuse soil type field.."
                pProgBar.StepValue = 1
                pProgBar.Position = 0
            End If

            m_mousecursor.SetCursor(2)
            m_app.StatusBar.Message(0) = "Computing landuse soil type field.."

            pDataset = pClass

            pWS = pDataset.Workspace

            'If the teatures are versioned, we need to register it.
            m_utilsGen.Try2RegisterAsVersioned(pDataset, True)

            ' editStarted is set immediately after StartEditing, so the Catch only stops a session
            ' that this method opened.
            ApConfig.Editor.StartEditing(pWS)
            editStarted = True
            ApConfig.Editor.StartOperation()

            ' A non-recycling cursor gives each fetched feature its own object while its value is
            ' set and stored. It is opened inside the edit session, so the stores belong to it.
            selectedIDs.Search(Nothing, False, pCursor)
            pFeature = pCursor.NextFeature

            ctr = 0
            ' The tracker is polled once per feature; when it reports false, the thrown exception
            ' sends control to the Catch, which discards unsaved edits.
            Dim pT As ITrackCancel
            pT = New CancelTracker
            m_mousecursor.SetCursor(2)

            Do Until pFeature Is Nothing
                ctr = ctr + 1

                editBatch = editBatch + 1

                ' Need to ensure that the cursor is not stopped accidently
                If pT.Continue = False Then

                    'Throw cancel error
                    msg = "Operation cancelled by the user!"
                    errReport = New ApplicationException(msg)
                    Throw errReport
                End If


                ' A feature with a null LANDUSE or a null CN is skipped and keeps its current
                ' LUSOIL value; a null, empty or single-space SOILCODE becomes "None".
                strVal = pFeature.Value(fdLandUse)

                If Not IsDBNull(strVal) Then

                    fileLU = strVal

                    strVal = pFeature.Value(fdCN)

                    If Not IsDBNull(strVal) Then

                        fileCN = strVal

                        'recover SoilType from SoilCode
                        strVal = pFeature.Value(fdSoilCode)

                        If Not IsDBNull(strVal) Then
                            fileST = strVal
                            If fileST = " " Then
                                fileST = "None"
                            ElseIf fileST = "" Then
                                fileST = "None"

                            End If
                        Else

                            fileST = "None"

                        End If


                        'added condition for cell value of CN.
                        pFeature.Value(fdLUSoil) = CStr(fileLU) & "_" & CStr(fileST) & "_" & Math.Round(CDbl(fileCN))

                        pFeature.Store()

                    End If

                End If

                ' The next feature is fetched before the batch check, so the loop continues with
                ' it after any batch commit.
                pFeature = pCursor.NextFeature

                If totalNumFeat > 1 Then
                    pProgBar.Step()
                    pProgBar.Message = "Computing landuse soil type field " & CStr(ctr) & ".. Hit Esc to Cancel"
                End If
                ' editBatch counts every visited feature, skipped ones included, so a
                ' save-and-restart of the edit session happens after each 4999 features visited.
                If editBatch = 4999 Then
                    ApConfig.Editor.StopOperation("")
                    ApConfig.Editor.StopEditing(True)
                    ApConfig.Editor.StartEditing(pWS)
                    ApConfig.Editor.StartOperation()
                    editBatch = 0
                End If
            Loop

            ' The remaining edits are saved before conversion, so the grid reads the LUSOIL values
            ' just written.
            ApConfig.Editor.StopOperation("")
            ApConfig.Editor.StopEditing(True)
            ' The analysis environment is derived from the DEM raster before the conversion
            ' operator is created.
            pRasAnaEnv = m_utilsGen.SetAnalysisEnvironment(pGeoDataset, Nothing)


            ' The output workspace path is the grid layer's target location and target dataset
            ' joined with a backslash.
            pRasWS = m_utilsGen.OpenRasterWorkspace(apLayerLUSoilGrid.TargetLocation & "\" & apLayerLUSoilGrid.TargetDatasets)

            m_mousecursor.SetCursor(2)
            pConversionOp = New RasterConversionOp

            pFCDescriptor = New FeatureClassDescriptor
            ' The descriptor reuses the same selection set as the edit loop, with LUSOIL as the
            ' value field, so the grid covers exactly the features that were visited.
            pFCDescriptor.CreateFromSelectionSet(selectedIDs, Nothing, pLayer.Fields.GetApFieldByTagName("LUSOIL").Name)


            ' A GRID dataset named after the grid layer is written, and a layer is added to the
            ' map only when a dataset is returned.
            pRasDataset = pConversionOp.ToRasterDataset(pFCDescriptor, "GRID", pRasWS, apLayerLUSoilGrid.Name)

            If Not pRasDataset Is Nothing Then
                pRaster = pRasDataset.CreateDefaultRaster
                m_utilsGen.AddRasterLayer(m_app, pRaster, apLayerLUSoilGrid.Name, True, True)
            End If

            GenerateLUSTWk = 0 'completed successfully

            Call ReleaseComObject(pCursor)


        Catch ex As Exception

            ' Leaves the editor without saving, so only edits since the last batch save are lost.
            ' Already saved batches are not undone. A session the user had open before this one
            ' could start is left as it is.
            If editStarted AndAlso ApConfig.Editor.EditState() = esriEditState.esriStateEditing Then
                ApConfig.Editor.StopOperation("")
                ApConfig.Editor.StopEditing(False)
            End If
            GenerateLUSTWk = ApConstant.Forced_BY_EXCEPTION_Error_Number
            Throw ex

        Finally

            ' Runs after both success and failure: the progress bar is hidden and the active view
            ' redrawn to show the edits and any new layer.
            If Not pProgBar Is Nothing Then
                pProgBar.Hide()
            End If
            m_activeview.Refresh()
        End Try

    End Function

End Class
