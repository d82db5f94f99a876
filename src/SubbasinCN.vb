' Adds an ArcMap command that fills each subbasin's BASINCN field with the mean of a curve number
' raster over that subbasin. OnCreate sets the command's caption, category and help topic. OnClick
' stores the document, focus map, active view and a mouse cursor in fields, then runs SubBasinWp,
' which asks the ApFramework9 layer wrapper for the Subbasin polygon layer and the CNGrid raster
' and passes them to SubbasinCNWk. SubbasinCNWk runs zonal statistics keyed by feature OID inside
' an edit session, writes each zone's MEAN into the matching feature, deletes the temporary
' statistics table and may reassign the earlier selection. SubbasinCNWk uses the map, view and
' cursor fields, so OnClick must have run first.
Imports System.Runtime.InteropServices

Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.GeoAnalyst
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Editor
Imports ESRI.ArcGIS.Utility
Imports ESRI.ArcGIS.SpatialAnalyst


''' <summary>
''' The three GUID constants give the COM class, interface and events identities, so changing any of
''' them registers the command as a different COM class.
''' </summary>
<ComClass(SubbasinCN.ClassId, SubbasinCN.InterfaceId, SubbasinCN.EventsId)> _
Public Class SubbasinCN
    Inherits ESRI.ArcGIS.Utility.BaseClasses.BaseCommand

    Public Const ClassId As String = "0F79CF10-C180-4BF7-913C-5D89E83A23CE"
    Public Const InterfaceId As String = "D380F4A7-2068-45F7-8150-1C657917666F"
    Public Const EventsId As String = "F6D32FED-DAC4-461A-B81F-BAC4B537CD74"

    ''' <summary>
    ''' m_app is set once in OnCreate, while m_doc, m_map and m_activeview are reassigned on every
    ''' OnClick, so a focus map changed between clicks is picked up.
    ''' </summary>
    Private m_app As IApplication
    Private m_doc As IMxDocument
    Private m_map As IMap
    Private m_activeview As IActiveView

    Private m_hmsConfig As HMSConfig
    Private m_mousecursor As IMouseCursor

    Private m_hmsFunctions As New HMSFunctions
    Private m_helpTopic As String


    Private m_utilsGen As ApFramework9.ApUtilsGen = New ApFramework9.ApUtilsGenClass

    Public Overrides Sub OnCreate(ByVal hook As Object)
        m_app = CType(hook, IApplication)

        m_hmsConfig = New HMSConfig(m_app, True)

        MyBase.m_bitmap = Nothing
        m_category = m_hmsConfig.ToolsCategory
        MyBase.m_caption = "Basin Curve Number"
        MyBase.m_message = "Basin Curve Number"
        ' The name is the tools category, an underscore and the caption, e.g. the category
        ' followed by "_Basin Curve Number".
        MyBase.m_name = m_category & "_" & m_caption

        MyBase.m_toolTip = m_caption
        MyBase.m_helpFile = ApConfig.helpFileName

        'get help topic
        m_helpTopic = ApConfig.apProgMgr.GetFunctionParam(ApConfig.configNodeName, "BasinCN", ApConfig.apProgMgr.GetResString(ApFramework9.ApKeyConstants.kAPKEY_CONTEXT_HELPTOPIC), "")
        ' When the configuration holds no BasinCN help topic, the caption is used as the topic.
        m_helpTopic = IIf(m_helpTopic = "", m_caption, m_helpTopic)

    End Sub




    Public Overrides Sub OnClick()
        Try

            m_doc = CType(m_app.Document, IMxDocument)
            m_map = m_doc.FocusMap
            ' The focus map object also serves as the active view, so the refresh at the end of
            ' SubbasinCNWk redraws this map.
            m_activeview = m_map

            m_mousecursor = New MouseCursor
            m_mousecursor.SetCursor(2)

            SubBasinWp()

        Catch ex As Exception
            ' A cancel arrives as an exception whose message is the user-quit number as text; a
            ' case-insensitive match suppresses the message box.
            If StrComp(ex.Message, CStr(ApConstant.User_Quit_Error_Number), CompareMethod.Text) <> 0 Then
                MsgBox(ex.Message, vbInformation, m_caption)
            End If
        End Try

    End Sub

    Private Sub SubBasinWp(Optional ByVal silent As Integer = 0)


        Dim apLayers As ApFramework9.ApLayers
        Dim dcLayers As ApFramework9.dCollection
        Try

            If ApConfig.apProgMgr Is Nothing Then
                MsgBox("ApFramework9 is not loaded, load the framework and try again!")
                Return
            End If



            ' Each comma-separated list below holds one entry per layer in the order of layerTags,
            ' so the first entry of every list describes Subbasin and the second CNGrid;
            ' SubbasinCNWk finds the layers again by these tags.
            Dim layerTags As String = "Subbasin,CNGrid"
            Dim inputFlags As String = "1,1"
            Dim creationTypes As String = "0,0"
            Dim layerTypes As String = "0,1"
            Dim geometryTypes As String = "4,7"
            Dim featureTypes As String = "1,1"
            Dim layerFilter As String = ""
            Dim defaultNames As String = "Subbasin,CurveNumber"
            Dim layerCaptions As String = "Drainage Area,Curve Number Grid"
            Dim layerNames As String = "Subbasin,CurveNumber"


            Dim layerSpec() As Object = {layerTags, inputFlags, creationTypes, layerTypes, geometryTypes, featureTypes, layerFilter, _
                                          defaultNames, layerCaptions, layerNames}
            Dim title As String = "Basin Curve Number"
            Dim dialogSpec() As Object = {title, ApConfigBasic.getAppPath & ApConfig.helpFileName, m_helpTopic, _
                                         CStr(1), _
                                         ApConfig.apProgMgr.GetElementName(ApConfig.apProgMgr.pMxDoc.FocusMap), _
                                         ApConfig.configNodeName}
            Dim fieldSpecs As New Collection
            ' This field spec ties the tag BASINCN to the Subbasin layer; SubbasinCNWk looks up
            ' the target field index by that tag.
            fieldSpecs.Add("Subbasin,BASINCN, 0, 3, 14, 2, 1, BasinCN, BasinCN, BasinCN")

            ' The returned collection holds the ApLayers under key "0" and an ApError under key
            ' "1".
            dcLayers = m_hmsFunctions.GetApLayersByWrapper(ApConfig.apProgMgr, layerSpec, dialogSpec, fieldSpecs)
            If dcLayers Is Nothing Then
                Dim msg As String
                msg = "Problem with input themes.  Operation cancelled!"
                Dim ex As ApplicationException = New ApplicationException(msg)
                Throw (ex)
            Else
                apLayers = CType(dcLayers.GetValue(CType(0, String)), ApFramework9.ApLayers)
                ' When both the layers and the error are Nothing, the method ends without any
                ' message.
                If apLayers Is Nothing Then
                    Dim pError As ApFramework9.ApError = CType(dcLayers.GetValue(CType(1, String)), ApFramework9.ApError)
                    If Not pError Is Nothing Then
                        Dim msg As String
                        msg = "Problem with input themes.  Operation cancelled!"
                        ' A user cancel returns quietly instead of reporting an error.
                        If pError.Number = ApConstant.User_Quit_Error_Number Then
                            'make sure the error is not a cancel error.
                            Return
                        Else
                            msg = pError.toString & " " & msg
                            Dim ex As ApplicationException = New ApplicationException(msg)
                            Throw (ex)
                        End If
                    End If
                Else
                    'identify
                    If apLayers.Count = 0 Then
                        Dim msg As String
                        msg = "Problem with input layers,Operation cancelled!"
                        Dim ex As ApplicationException = New ApplicationException(msg)
                        Throw (ex)
                    End If

                    Dim lngReturn As Long
                    lngReturn = SubbasinCNWk(apLayers, title)
                    ' A nonzero silent suppresses both completion boxes; lngReturn is 0 whenever
                    ' SubbasinCNWk returns normally, because its failures arrive as exceptions at
                    ' the Catch below.
                    If lngReturn <> ApConstant.User_Quit_Error_Number And silent = 0 Then
                        If lngReturn = 0 Then
                            'success
                            MsgBox("Basin curve number computation is completed!", vbInformation + vbOKOnly, title)
                        Else
                            MsgBox("Error occurred while Basin curve number computation!", vbInformation + vbOKOnly, title)

                        End If
                    End If
                End If

            End If

        Catch ex As Exception
            ' Every exception raised in this method, including the ones thrown above, ends here as
            ' a message box and is not passed on to OnClick.
            MsgBox(ex.Message, vbInformation, "SubbasinCNWp")

            Return
        End Try

    End Sub

    ''' <summary>
    ''' Returns 0 on success; on failure it rolls back its edit session, drops the statistics table
    ''' and rethrows, so callers must handle exceptions rather than test the return value.
    ''' </summary>
    Public Function SubbasinCNWk(ByVal apLayers As ApFramework9.ApLayers, ByVal title As String) As Long
        Dim apStepProg As IStepProgressor

        Dim lngReturn As Long

        'DA table and the CN table call
        Dim pDAFeatureClass As IFeatureClass
        Dim pDAFeatureLayer As IFeatureLayer
        Dim pGeoDataSet As IGeoDataset
        Dim pDataset As IDataset
        Dim curveNumberGridLayer As IRasterLayer

        Dim DAFeatureCursor As IFeatureCursor
        Dim pDAFeature As IFeature
        Dim lngCurveNumberFieldIndex As Integer
        Dim messageStr As String


        Dim pRasterAnalEnv As IRasterAnalysisEnvironment

        Dim pCurveNumberStatTable As ITable
        Dim pRow As IRow
        Dim pCursor As ICursor
        Dim lRecNum As Long
        Dim bNewSelSet As Boolean
        Dim pSelectionSet As ISelectionSet
        Dim editStarted As Boolean


        Try

            With apLayers
                pDAFeatureLayer = CType(.GetApLayerByTagName("Subbasin").pLayer, IFeatureLayer)
                pDAFeatureClass = pDAFeatureLayer.FeatureClass
                ' Refreshing the field indexes against this feature class keeps the BASINCN index
                ' read later in line with the actual table.
                CType(.GetApLayerByTagName("Subbasin").Fields, ApFramework9.ApFields).UpdateFieldsIndex(pDAFeatureClass)

                curveNumberGridLayer = CType(.GetApLayerByTagName("CNGrid").pLayer, IRasterLayer)
                pGeoDataSet = curveNumberGridLayer.Raster

            End With

            m_app.StatusBar.Message(0) = "Computing Curve Number.."

            'set raster environment settings to raster dataset VAT definiton and extent
            pRasterAnalEnv = HMSFunctions.SetNewDefaultEnvironment(pGeoDataSet)

            'get the selection feature layer that has the proper extent
            Dim pZOp As IZonalOp
            Dim pGDS As IGeoDataset

            ' The zonal operation uses the raster analysis environment built just above from the
            ' curve number raster.
            pZOp = New RasterZonalOpClass


            'get the data set that has all the right extents
            lngReturn = m_hmsFunctions.GetSelectionFeatureLayer(pDAFeatureLayer, DAFeatureCursor, lRecNum, pSelectionSet, bNewSelSet)
            ' A nonzero result means failure; on success DAFeatureCursor walks the subbasins to
            ' update and pSelectionSet defines the zones.
            If lngReturn <> 0 Then
                'could not get the selection set
                messageStr = "Could not get the selection set for " & apLayers.GetApLayerByTagName("Subbasin").Name & ",Operation cancelled!"
                Dim ex As ApplicationException = New ApplicationException(messageStr)
                Throw (ex)
            End If

            'Define DA feature class descriptor
            'to feed as an extent source in zonal stat filtering
            Dim pGPFCDescriptor As IFeatureClassDescriptor

            pGPFCDescriptor = New FeatureClassDescriptor
            With pGPFCDescriptor
                ' Using the OID field as the value field makes each zone's VALUE equal to its
                ' feature's OID, which is what the "VALUE = OID" filter below relies on.
                .CreateFromSelectionSet(pSelectionSet, Nothing, _
                        pDAFeatureClass.OIDFieldName)
                pGDS = CType(pGPFCDescriptor, IGeoDataset)
            End With

            pDataset = CType(pDAFeatureClass, IDataset)


            Dim pWSpace As IWorkspace
            pWSpace = pDataset.Workspace
            ' Registration is attempted before the edit session starts so edits go to a workspace
            ' in the state the editor expects.
            m_utilsGen.Try2RegisterAsVersioned(pDataset, True)

            'start the editing session
            ApConfig.editor.StartEditing(pWSpace)
            ' editStarted is set right after StartEditing so the Catch stops only a session this
            ' run opened.
            editStarted = True
            ApConfig.editor.StartOperation()

            lngCurveNumberFieldIndex = CType(apLayers.GetApLayerByTagName("Subbasin").Fields, ApFramework9.ApFields).GetApFieldByTagName("BASINCN").index


            m_mousecursor.SetCursor(2)


            Dim pzonFilter As IQueryFilter

            ' The descriptor supplies the zones and the curve number raster the values; a Nothing
            ' result is treated as a failed zonal statistics run.
            pCurveNumberStatTable = m_hmsFunctions.GetZonalTable(pZOp, pGDS, pGeoDataSet, True)

            m_mousecursor.SetCursor(2)

            'make sure stat table has been created
            If Not pCurveNumberStatTable Is Nothing Then
                'go through each subbasin to populate BasinCN field
                pDAFeature = DAFeatureCursor.NextFeature
                Do Until pDAFeature Is Nothing
                    pzonFilter = New QueryFilter
                    ' For a subbasin with OID 12 the clause is "VALUE = 12", which selects zone
                    ' 12's row, and its MEAN is written into BASINCN.
                    pzonFilter.WhereClause() = "VALUE = " & pDAFeature.OID & ""

                    pCursor = pCurveNumberStatTable.Search(pzonFilter, False)


                    pRow = pCursor.NextRow
                    ' A subbasin with no matching row in the statistics table keeps its previous
                    ' BASINCN value.
                    If Not pRow Is Nothing Then
                        pDAFeature.Value(lngCurveNumberFieldIndex) = pRow.Value(pCurveNumberStatTable.FindField("MEAN"))
                        pDAFeature.Store()
                    End If

                    ' Each per-feature search cursor is released before the next search so cursors
                    ' do not pile up across subbasins.
                    ReleaseComObject(pCursor)
                    pCursor = Nothing

                    pDAFeature = DAFeatureCursor.NextFeature
                Loop

                pDataset = CType(pCurveNumberStatTable, IDataset)
                If pDataset.CanDelete Then
                    pDataset.Delete()
                End If
                ' Clearing the reference after deletion keeps the Finally block from deleting the
                ' table a second time.
                pCurveNumberStatTable = Nothing
            Else
                messageStr = "ZonalStatistics function might have failed!"
                messageStr = messageStr & vbCrLf & "Run 'Compute Local Parameters' from ArcHydro Tools."
                Dim ex As ApplicationException = New ApplicationException(messageStr)
                Throw (ex)
            End If

            ApConfig.editor.StopOperation("")
            ' Edits are saved only after every subbasin has been processed; any earlier exception
            ' skips this and goes to the Catch.
            ApConfig.editor.StopEditing(True)

            SubbasinCNWk = 0


            'Reassign the original selection set
            If Not bNewSelSet Then
                ' The selection is reassigned only when the selection helper did not report a new
                ' selection set.
                m_hmsFunctions.ReAssignSelectionSet(m_map, pDAFeatureLayer, pSelectionSet)
            End If

            ' These references are set to Nothing after release, so the same checks in Finally
            ' skip them.
            If Not DAFeatureCursor Is Nothing Then
                ReleaseComObject(DAFeatureCursor)
                DAFeatureCursor = Nothing
            End If
            If Not pCursor Is Nothing Then
                ReleaseComObject(pCursor)
                pCursor = Nothing
            End If

        Catch ex As Exception

            ' On failure the open operation is closed and the session this run started is stopped
            ' without saving, so no subbasin keeps a partial result. A session the user had open
            ' stays open.
            If editStarted AndAlso ApConfig.editor.EditState = esriEditState.esriStateEditing Then
                ApConfig.editor.StopOperation("")
                ApConfig.editor.StopEditing(False)
            End If
            ' The error number is assigned before the rethrow, so the exception, not this value,
            ' is what the caller receives.
            SubbasinCNWk = ApConstant.Forced_BY_EXCEPTION_Error_Number
            Throw ex

        Finally
            If Not apStepProg Is Nothing Then apStepProg.Hide()
            ' The refresh relies on m_activeview having been set by OnClick and runs on success
            ' and failure alike.
            m_activeview.Refresh()
            If Not DAFeatureCursor Is Nothing Then
                ReleaseComObject(DAFeatureCursor)
                DAFeatureCursor = Nothing
            End If
            If Not pCursor Is Nothing Then
                ReleaseComObject(pCursor)
                pCursor = Nothing
            End If
            ' A failure before the statistics table was deleted above leaves it behind; it goes here.
            If Not pCurveNumberStatTable Is Nothing Then
                pDataset = CType(pCurveNumberStatTable, IDataset)
                If pDataset.CanDelete Then pDataset.Delete()
            End If

        End Try

    End Function


End Class
