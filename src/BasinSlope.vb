' Adds an ArcMap command that writes the mean slope of each subbasin polygon into that polygon's
' BASINSLOPE field. OnCreate sets the command's captions and help topic. OnClick captures the
' document, focus map and active view, then calls BasinSlopeWp, which asks the framework wrapper
' for a Subbasin feature layer and a Slope raster layer. BasinSlopeWk runs zonal statistics of the
' slope raster over the selected subbasins, with each zone keyed by feature OID, and stores each
' zone's MEAN inside one edit operation. BasinSlopeWk depends on the fields that OnClick sets, so
' OnClick must run first.
Imports System
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.ArcCatalog
Imports ESRI.ArcGIS.ArcCatalogUI
Imports ESRI.ArcGIS.Controls
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Geoprocessor
Imports ESRI.ArcGIS.DataSourcesFile
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.DataSourcesGDB
Imports ESRI.ArcGIS.DataSourcesRaster
Imports ESRI.ArcGIS.GeoAnalyst
Imports ESRI.ArcGIS.SpatialAnalyst
Imports ESRI.ArcGIS.Editor

Imports ESRI.ArcGIS.Utility.BaseClasses
Imports ESRI.ArcGIS.Utility.CmdLine
Imports ESRI.ArcGIS.AnalysisTools

Imports ESRI.APWR.ApHydro

<ComClass(BasinSlope.ClassId, BasinSlope.InterfaceId, BasinSlope.EventsId)> _
Public Class BasinSlope : Inherits BaseCommand
#Region "COM GUIDs"
    ''' <summary>
    ''' These fixed identifiers register the class with COM through the ComClass attribute, so
    ''' changing them changes the command's registered identity.
    ''' </summary>
    Public Const ClassId As String = "FEFBA47F-CB8B-4B70-856D-CC71F23328B8"
    Public Const InterfaceId As String = "2A1A7583-F570-4925-B13B-721CEA3C8C34"
    Public Const EventsId As String = "673D5D0B-3249-49A8-8100-923AC0AD943E"
#End Region

    Private m_app As IApplication
    Private m_doc As IMxDocument
    Private m_map As IMap
    Private m_activeview As IActiveView
    Private m_hmsConfig As HMSConfig
    Private m_mousecursor As IMouseCursor
    ''' <summary>
    ''' This shared helper supplies the layer wrapper dialog, the selection lookup, the zonal
    ''' statistics table and the selection restore used below.
    ''' </summary>
    Private m_hmsFunctions As New HMSFunctions

    Private m_helpTopic As String
    ''' <summary>
    ''' This is used only to try to register the subbasin dataset as versioned before editing
    ''' starts.
    ''' </summary>
    Private m_utilsGen As ApFramework9.ApUtilsGen = New ApFramework9.ApUtilsGenClass

    Public Overrides Sub OnCreate(ByVal hook As Object)

        m_app = hook        ' Get the application object
        m_hmsConfig = New HMSConfig(m_app, True, "hms")
        m_bitmap = Nothing
        m_category = m_hmsConfig.ToolsCategory   'localizable text.
        m_caption = "Basin Slope"    'localizable text
        m_message = "Basin Slope"   'localizable text
        m_name = m_category & "_" & m_caption  'unique id, non-localizable (e.g. "MyCategory_MyCommand")
        m_toolTip = m_caption
        m_helpFile = ApConfig.helpFileName
        ' Reads the help topic for this command from the configuration node, with a localized
        ' resource string passed as the fallback argument.
        m_helpTopic = ApConfig.apProgMgr.GetFunctionParam(ApConfig.configNodeName, "BasinSlope", ApConfig.apProgMgr.GetResString(ApFramework9.ApKeyConstants.ApLoc_Help))

        ' An empty configured topic falls back to the caption, so the help link built in
        ' BasinSlopeWp always has a topic to point to.
        m_helpTopic = CStr(IIf(m_helpTopic = "", m_caption, m_helpTopic))
    End Sub

    Public Overrides Sub OnClick() 'Execute the command's action.

        Try

            m_doc = m_app.Document
            m_map = m_doc.FocusMap
            ' The focus map is also used as the active view, and BasinSlopeWk refreshes that view
            ' in its Finally block. BasinSlopeWk therefore needs this assignment to have happened
            ' first.
            m_activeview = m_map
            m_mousecursor = New MouseCursor
            m_mousecursor.SetCursor(2)

            BasinSlopeWp()

        Catch ex As Exception
            ' A message equal to the user-quit code is treated as a cancel and shown to no one.
            ' BasinSlopeWp reports its own exceptions, so this handler mainly sees failures from
            ' the document and map lookups above.
            If StrComp(ex.Message, ApConstant.User_Quit_Error_Number, vbTextCompare) <> 0 Then
                MsgBox(ex.Message, MsgBoxStyle.Information, m_caption)
            End If
        Finally

        End Try
    End Sub

    ''' <summary>
    ''' When silent is nonzero, only the completion and error messages that follow a BasinSlopeWk
    ''' call are suppressed. Failures are still reported through this method's catch.
    ''' </summary>
    Private Sub BasinSlopeWp(Optional ByVal silent As Integer = 0)
        Try
            Dim apLayers As ApFramework9.ApLayers
            Dim dcLayers As ApFramework9.dCollection

            If ApConfig.apProgMgr Is Nothing Then
                MsgBox("ApFramework9 is not loaded, load the framework and try again!")
                Exit Sub
            End If

            'set the inputs for the wrapper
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

            ' Each list below is comma separated with one entry per theme, in the same order as
            ' layerTags. Every list must keep exactly two entries, Subbasin then Slope.
            layerTags = "Subbasin,Slope"
            inputFlags = "1,1"
            creationTypes = "0,0"
            layerTypes = "0,1"
            geometryTypes = "4,7"
            featureTypes = "1,1"
            layerFilter = ""
            defaultNames = "Subbasin,Slope"
            layerCaptions = "Subbasin,Slope Grid"
            layerNames = "Subbasin,Slope"

            ' The wrapper takes the ten parallel lists in this fixed order. BasinSlopeWk later
            ' looks up the returned layers by the tags Subbasin and Slope.
            Dim layerSpec() As Object = {layerTags, inputFlags, creationTypes, _
                                                   layerTypes, geometryTypes, _
                                                   featureTypes, layerFilter, defaultNames, _
                                                    layerCaptions, layerNames}


            Dim optionalInputs() As Object


            'set the shared fields (optional parameters)
            Dim title As String
            Dim mapName As String
            Dim helpFile As String
            Dim helpTopic As String
            Dim configNode As String
            Dim reportToDefaultLoc As String
            Dim dialogMode As String

            title = "Basin Slope"
            mapName = ApConfig.apProgMgr.GetElementName(ApConfig.apProgMgr.pMxDoc.FocusMap)
            ' Builds a compiled help link with the topic as its anchor, with spaces turned into
            ' underscores, so "Basin Slope" becomes "Basin_Slope".
            helpFile = ApConfigBasic.getAppPath & ApConfig.helpFileName & "::/BrinoDor4.2.htm#" & Replace(Trim(m_helpTopic), " ", "_")
            helpTopic = ""
            dialogMode = 1
            configNode = ApConfig.configNodeName

            Dim dialogSpec() As Object = {title, helpFile, helpTopic, _
                            dialogMode, mapName, configNode}


            Dim fieldSpecs As Collection
            fieldSpecs = New Collection
            With fieldSpecs
                ' This field spec gives the Subbasin layer a field tagged BASINSLOPE. BasinSlopeWk
                ' reads the column index of that tag to know where to write each mean.
                .Add("Subbasin,BASINSLOPE, 0, 3, 14, 2, 1, BasinSlope, BasinSlope, BasinSlope")
            End With

            Dim sError As String


            'initialize and check the selection of inputs to the wrapper
            dcLayers = m_hmsFunctions.GetApLayersByWrapper(ApConfig.apProgMgr, layerSpec, dialogSpec, fieldSpecs)
            If dcLayers Is Nothing Then
                sError = "Problem with input themes.  Operation cancelled!"
                Dim appException = New System.ApplicationException(sError)
                Throw appException
            Else
                apLayers = dcLayers.GetValue(0)
                ' With no layers, a user-quit error leaves quietly. Any other error is thrown with
                ' its text prefixed. If there is no layer collection and no error object, the
                ' method just returns.
                If apLayers Is Nothing Then
                    Dim pError As ApFramework9.ApError
                    pError = dcLayers.GetValue(1)
                    If Not pError Is Nothing Then
                        sError = "Problem with input themes.  Operation cancelled!"
                        If pError.Number <> ApConstant.User_Quit_Error_Number Then
                            sError = pError.toString & " " & sError
                            ' Exceptions thrown in this method are caught by its own handler
                            ' below, which shows them with the method name as the box title.
                            Dim appException = New System.ApplicationException(sError)
                            Throw appException
                        End If
                        Exit Sub
                    End If
                Else
                    If apLayers.Count = 0 Then
                        sError = "Problem with input layers,Operation cancelled!"
                        Dim appException = New System.ApplicationException(sError)
                        Throw appException
                    End If

                    Dim result As Long
                    result = BasinSlopeWk(apLayers, title)
                    ' A result equal to the user-quit code produces no message at all. A result of
                    ' 0 is reported as a completed run.
                    If result <> ApConstant.User_Quit_Error_Number Then
                        If result = 0 Then
                            If silent = 0 Then
                                MsgBox("Slope computation is completed!", MsgBoxStyle.Information, title)
                            End If
                        Else
                            If silent = 0 Then
                                MsgBox("Error occurred while slope computation!", MsgBoxStyle.Information, title)
                            End If
                        End If
                    End If
                End If
            End If
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Information, "BasinSlopeWp")
        End Try
    End Sub

    ''' <summary>
    ''' Returns 0 on success. Any failure is rolled back and rethrown, so the caller receives an
    ''' exception rather than a nonzero result.
    ''' </summary>
    Public Function BasinSlopeWk(ByVal apLayers As ApFramework9.ApLayers, ByVal title As String) As Long
        Dim pStepProgressor As IStepProgressor = Nothing
        Dim pResultCursor As ICursor = Nothing
        Dim pFeatureCursor As IFeatureCursor = Nothing
        Dim selectionWasEmpty As Boolean
        Dim selectionCount As Long
        Dim selectionSet As ISelectionSet = Nothing
        Dim editStarted As Boolean

        Try
            Dim apLayer As ApFramework9.ApLayer
            Dim pFeatureTheme As IFeatureLayer
            Dim pFeatureClass As IFeatureClass
            Dim pFields As ApFramework9.ApFields
            Dim pFeature As IFeature

            Dim theDataset As IDataset
            Dim apLayer2 As ApFramework9.ApLayer
            Dim pRasterTheme As IRasterLayer
            Dim pGeodataset As IGeoDataset
            Dim inRasterAnEnv As IRasterAnalysisEnvironment

            'get the input themes
            apLayer = apLayers.GetApLayerByTagName("Subbasin")
            pFeatureTheme = apLayer.pLayer
            pFeatureClass = pFeatureTheme.FeatureClass
            ' Field indexes are refreshed against this feature class before the BASINSLOPE index
            ' is read from them.
            apLayer.Fields.UpdateFieldsIndex(pFeatureClass)

            apLayer2 = apLayers.GetApLayerByTagName("Slope")
            pRasterTheme = apLayer2.pLayer
            pGeodataset = pRasterTheme.Raster

            m_app.StatusBar.Message(0) = "Computing slope.."

            inRasterAnEnv = HMSFunctions.SetNewDefaultEnvironment(pGeodataset)

            Dim zonalOp As IZonalOp
            zonalOp = New RasterZonalOp

            'get the selection
            Dim getSelectionResult As Long
            ' Fills the feature cursor that the update loop walks and the selection set that
            ' defines the zones. Any nonzero return aborts the run before editing begins.
            getSelectionResult = m_hmsFunctions.GetSelectionFeatureLayer(pFeatureTheme, pFeatureCursor, selectionCount, selectionSet, selectionWasEmpty)
            If getSelectionResult <> 0 Then
                Dim sError As String
                sError = "Could not get the selection set for " & apLayer.Name & ",Operation cancelled!"
                Dim appException = New System.ApplicationException(sError)
                Throw appException
            End If
            Dim fcDescriptor As IFeatureClassDescriptor
            fcDescriptor = New FeatureClassDescriptor
            ' Zones take their value from the OID field, which is why each result row is matched
            ' with VALUE equal to the feature's OID. For example, the feature with OID 17 receives
            ' the MEAN from the row where VALUE = 17.
            fcDescriptor.CreateFromSelectionSet(selectionSet, Nothing, pFeatureClass.OIDFieldName)
            Dim pRasterZoneDef As IGeoDataset
            pRasterZoneDef = fcDescriptor

            theDataset = pFeatureClass
            Dim pworkspace As IWorkspace
            pworkspace = theDataset.Workspace


            m_utilsGen.Try2RegisterAsVersioned(theDataset, True)
            ApConfig.Editor.StartEditing(pworkspace)
            ' This flag is set right after the session opens, so the catch block can tell whether
            ' there is an edit session of its own to discard.
            editStarted = True
            ' All feature stores below fall into this single operation, which is closed before the
            ' session is saved.
            ApConfig.Editor.StartOperation()

            Dim iBasinSlope As Integer
            iBasinSlope = apLayer.Fields.GetApFieldByTagName("BASINSLOPE").index

            m_mousecursor.SetCursor(2)
            Dim pResultTable As ITable
            ' The zonal table is expected to hold a VALUE column with the zone ids and a MEAN
            ' column with the average slope per zone.
            pResultTable = m_hmsFunctions.GetZonalTable(zonalOp, pRasterZoneDef, pGeodataset, True, 0)
            m_mousecursor.SetCursor(2)
            If Not pResultTable Is Nothing Then
                pFeature = pFeatureCursor.NextFeature
                Do Until pFeature Is Nothing
                    Dim pQueryFilter2 As IQueryFilter
                    pQueryFilter2 = New QueryFilter
                    ' One search runs per feature. A feature with no matching row is skipped and
                    ' keeps its old BASINSLOPE value.
                    pQueryFilter2.WhereClause = "VALUE = " & pFeature.OID & ""
                    pResultCursor = pResultTable.Search(pQueryFilter2, False)
                    Dim pResultRow As IRow
                    pResultRow = pResultCursor.NextRow
                    If Not pResultRow Is Nothing Then
                        pFeature.Value(iBasinSlope) = pResultRow.Value(pResultTable.FindField("MEAN"))

                        pFeature.Store()
                    End If
                    ' Each search cursor is released before the next feature, so at most one is
                    ' open at a time. Setting it to Nothing stops the cleanup code from releasing
                    ' it twice.
                    ReleaseComObject(pResultCursor)
                    pResultCursor = Nothing
                    pFeature = pFeatureCursor.NextFeature
                Loop

                theDataset = pResultTable
                ' The zonal table is a generated dataset, so it is deleted once its values are
                ' copied. This happens only when its workspace allows deletion.
                If theDataset.CanDelete Then theDataset.Delete()
                pResultTable = Nothing

            Else
                Dim sError As String
                sError = "ZonalStatistics function might have failed!"
                sError = sError & vbCrLf & "Run 'Compute Local Parameters' from ArcHydro Tools."
                Dim appException = New System.ApplicationException(sError)
                Throw appException
            End If

            ' The operation is closed before the session stops. StopEditing(True) then saves every
            ' stored BASINSLOPE value.
            ApConfig.Editor.StopOperation("")
            ApConfig.Editor.StopEditing(True)
            BasinSlopeWk = 0
            ' This runs only when selectionWasEmpty is false.
            If Not selectionWasEmpty Then m_hmsFunctions.ReAssignSelectionSet(m_map, pFeatureTheme, selectionSet)
            ' These cursors are released here and again in Finally. Setting each to Nothing after
            ' release makes the second pass skip it.
            If Not pFeatureCursor Is Nothing Then
                ReleaseComObject(pFeatureCursor)
                pFeatureCursor = Nothing
            End If
            If Not pResultCursor Is Nothing Then
                ReleaseComObject(pResultCursor)
                pResultCursor = Nothing
            End If

        Catch ex As Exception
            ' The rollback happens only if this run opened the edit session, since a failure before
            ' StartEditing leaves nothing to roll back and a session the user had open stays open.
            If editStarted AndAlso ApConfig.Editor.EditState = esriEditState.esriStateEditing Then
                ApConfig.Editor.StopOperation("")
                ApConfig.Editor.StopEditing(False)
            End If
            ' This return value is set just before the rethrow, so callers see the exception
            ' rather than this code.
            BasinSlopeWk = ApConstant.Forced_BY_EXCEPTION_Error_Number
            Throw ex
        Finally
            If Not pStepProgressor Is Nothing Then pStepProgressor.Hide()
            ' The view is refreshed after success and after failure, so the map reflects either
            ' the saved values or the rolled-back state.
            m_activeview.Refresh()
            If Not pFeatureCursor Is Nothing Then
                ReleaseComObject(pFeatureCursor)
                pFeatureCursor = Nothing
            End If
            If Not pResultCursor Is Nothing Then
                ReleaseComObject(pResultCursor)
                pResultCursor = Nothing
            End If
        End Try

    End Function

End Class
