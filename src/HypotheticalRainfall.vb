' Fills a design-rainfall field on subbasin polygons with the mean value of a rainfall raster
' inside each polygon. OnCreate sets the command's captions and help topic. OnClick caches the
' document, map and view, then calls RainfallDesignWp, which gets the subbasin and rainfall layers
' through the framework's layer dialog and reports the outcome. RainfallDesignWk does the work:
' zonal statistics over the subbasin selection set, then one MEAN value per feature matched by
' OID. All of this runs inside an edit session that is saved on success and discarded on failure.
' RainfallDesignWk uses m_map and m_activeview, so OnClick must have set them first.
Imports System.Runtime.InteropServices
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.SystemUI
Imports ESRI.ArcGIS.Display
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Editor
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.GeoAnalyst
Imports ESRI.ArcGIS.SpatialAnalyst
Imports ESRI.ArcGIS.Utility.BaseClasses
Imports ESRI.ArcGIS.Utility.CATIDs

''' <summary>
''' COM registers and creates the command through these three GUIDs, so they must stay fixed once
''' the command is registered.
''' </summary>
<ComClass(HypotheticalRainfall.ClassId, HypotheticalRainfall.InterfaceId, HypotheticalRainfall.EventsId)> _
Public Class HypotheticalRainfall
    Inherits BaseCommand

#Region "COM GUIDs"
    Public Const ClassId As String = "38E02C7D-3A87-444C-B81F-7DED2B2FE21E"
    Public Const InterfaceId As String = "A279B461-E839-46F5-BCBB-961905D4F8D5"
    Public Const EventsId As String = "0D0BCC18-BA7F-4F76-A34D-EC7CB9458CCE"
#End Region

    'member variables declarations
    Private m_app As IApplication
    ''' <summary>
    ''' m_doc, m_map and m_activeview are set only in OnClick and are reused by RainfallDesignWk to
    ''' restore the selection and refresh the view.
    ''' </summary>
    Private m_doc As IMxDocument
    Private m_map As IMap
    Private m_activeview As IActiveView
    Private m_hmsConfig As HMSConfig
    Private m_mousecursor As IMouseCursor
    Private m_hmsFunctions As New HMSFunctions
    Private m_helpTopic As String
    Private m_utilsGen As New ApFramework9.ApUtilsGen

    Public Overrides Sub OnCreate(ByVal hook As Object)
        'Define the application
        m_app = hook

        ' The configuration object is built from the hook and supplies the toolbar category used
        ' below.
        m_hmsConfig = New HMSConfig(m_app, True, "hms")

        With Me
            .m_bitmap = Nothing
            .m_category = m_hmsConfig.ToolsCategory
            .m_caption = "Design Rainfall"
            .m_message = "Design Rainfall"
            ' The internal name joins category and caption, for example the category followed by
            ' "_Design Rainfall".
            .m_name = .m_category & "_" & .m_caption
            .m_toolTip = .m_caption
            .m_helpFile = ApConfig.helpFileName
            ' Reads a per-function help topic from the framework configuration under the
            ' "DesignRainfall" key.
            m_helpTopic = ApConfig.apProgMgr.GetFunctionParam(ApConfig.configNodeName(), "DesignRainfall", ApConfig.apProgMgr.GetResString(ApFramework9.ApKeyConstants.kGARNEMEXHelpTopicKeyStr), "")
            ' An empty configured topic falls back to the caption "Design Rainfall".
            m_helpTopic = IIf(m_helpTopic = "", .m_caption, m_helpTopic)
        End With

    End Sub
    Public Overrides Sub OnClick()
        Try
            'Initialize global variables
            m_doc = m_app.Document
            m_map = m_doc.FocusMap
            ' The focus map is used through its IActiveView interface for the refresh after
            ' computing.
            m_activeview = m_map

            'Set the cursor
            m_mousecursor = New MouseCursor
            m_mousecursor.SetCursor(2)
            'call workspace function
            Call RainfallDesignWp(0)

        Catch ex As Exception
            ' A user cancel arrives as an exception whose message is the user-quit number as text.
            ' That case is dropped silently, and any other message is shown.
            If StrComp(ex.Message, CStr(ApConstant.User_Quit_Error_Number), CompareMethod.Text) <> 0 Then
                MsgBox(ex.Message, vbInformation, m_caption)
            End If

        Finally
        End Try
    End Sub

    ''' <summary>
    ''' silent = 0 shows the completion or failure message box, and any other value suppresses it.
    ''' Exceptions are still shown by the catch below.
    ''' </summary>
    Private Sub RainfallDesignWp(ByVal silent As Integer)
        Dim apLayers As ApFramework9.ApLayers = Nothing
        Try
            'check if apFramework is loaded
            If ApConfig.apProgMgr Is Nothing Then
                MsgBox("ApFramework9 is not loaded, load the framework and try again!")
                Exit Sub
            End If
            'declare variables
            Dim layerTags As String = "Subbasin,RainfallDesign"
            Dim inputFlags As String = "1,1"
            Dim creationTypes As String = "0,0"
            Dim layerTypes As String = "0,1"
            Dim geometryTypes As String = "4,7"
            Dim featureTypes As String = "1,1"
            Dim layerFilter As String = ""
            Dim defaultNames As String = "DrainageArea,RainfallDesign"
            Dim layerCaptions As String = "Drainage Area,Design Rainfall"
            Dim layerNames As String = "DrainageArea,RainfallDesign"

            ' The wrapper reads this array by position, so the order of the ten strings must not
            ' change.
            Dim layerSpec() As Object = {layerTags, inputFlags, creationTypes, layerTypes, geometryTypes, featureTypes, layerFilter, defaultNames, layerCaptions, layerNames}

            Dim title As String = "Design Rainfall"
            Dim mapName As String = ApConfig.apProgMgr.GetElementName(ApConfig.apProgMgr.pMxDoc.FocusMap)
            Dim dialogMode As String = 1
            ' Passes the dialog title, full help file path, help topic, mode, focus map name and
            ' config node, again by position.
            Dim dialogSpec() As Object = {title, ApConfigBasic.getAppPath & ApConfig.helpFileName, m_helpTopic, dialogMode, mapName, ApConfig.configNodeName()}

            'check for and set the input themes, and the field names, validate existence, setup the input data layers collection according to the order specified and then return the requested layers
            Dim fieldSpecs As New Collection
            'set the input layers request string
            fieldSpecs.Add("Subbasin,RAINDESIGN, 0, 3, 14, 2, 1, RainDesign, RainDesign, RainDesign")

            ' The returned collection holds the chosen layers at index 0 and, when they are
            ' missing, an error object at index 1.
            Dim dcLayers As ApFramework9.dCollection = m_hmsFunctions.GetApLayersByWrapper(ApConfig.apProgMgr, layerSpec, dialogSpec, fieldSpecs)

            If dcLayers Is Nothing Then
                Dim errString As String = "Problem with input themes.  Operation cancelled!"
                Dim exc As New ApplicationException(errString)
                Throw exc
            End If

            'get subbasin apLayer
            apLayers = dcLayers.GetValue(0)

            ' No layers plus a user-quit error ends quietly, and other errors are rethrown with
            ' their text prefixed. No layers and no error object also ends without a message.
            If apLayers Is Nothing Then
                Dim err As ApFramework9.ApError = dcLayers.GetValue(1)
                If Not err Is Nothing Then
                    Dim errString As String = "Problem with input themes.  Operation cancelled!"
                    If err.Number <> ApConstant.User_Quit_Error_Number Then
                        errString = err.toString() & " " & errString
                        Dim exc As New ApplicationException(errString)
                        Throw exc
                    End If
                    Exit Sub
                End If
            Else
                If apLayers.Count = 0 Then
                    Dim errString As String = "Problem with input layers,Operation cancelled!"
                    Dim exc As New ApplicationException(errString)
                    Throw exc
                End If

                'now go compute
                Dim ret As Long = RainfallDesignWk(apLayers, title)
                If ret <> ApConstant.User_Quit_Error_Number Then
                    If ret = 0 Then
                        If silent = 0 Then MsgBox("Design rainfall computation is completed!", vbInformation, title)
                    Else
                        If silent = 0 Then MsgBox("Error occurred while design rainfall computation!", vbInformation, title)
                    End If
                End If
            End If

        Catch ex As Exception
            MsgBox(ex.Message, vbInformation, "RainfallDesignWp")
        End Try
    End Sub

    ''' <summary>
    ''' Returns 0 on success. On any failure it rolls back this run's edits, sets the
    ''' forced-exception code and rethrows, so callers see the exception and not the code.
    ''' </summary>
    Public Function RainfallDesignWk(ByVal apLayers As ApFramework9.ApLayers, ByVal title As String) As Long
        'variable declarations
        Dim pProg As IStepProgressor = Nothing
        Dim pZoneCursor As ICursor = Nothing
        Dim pSubbasinCursor As IFeatureCursor = Nothing
        Dim selectionWasEmpty As Boolean
        Dim count As Long
        Dim pSelSet As ISelectionSet
        Dim editStarted As Boolean
        Try
            'apLayers
            Dim layer As ApFramework9.ApLayer
            Dim rainfallLayer As ApFramework9.ApLayer
            Dim pSubbasinFeatureClass As IFeatureClass
            Dim pSubbasinFeatureLayer As IFeatureLayer
            Dim pRasterLayer As IRasterLayer
            Dim pDataset As IDataset
            Dim pGeoDataset As IGeoDataset
            Dim rainDesignIdx As Integer
            'work layer
            Dim pWorkspace As IWorkspace
            Dim pZoneTable As ITable
            Dim pRasterAnalysisEnv As IRasterAnalysisEnvironment
            Dim pZonalOp As IZonalOp

            Dim pZonalQFilter As IQueryFilter
            Dim pSubbasinFeature As IFeature
            Dim pZoneRow As IRow

            Dim zoneFeatureClassDescriptor As IFeatureClassDescriptor
            Dim pZoneGeoDataset As IGeoDataset
            Dim errString As String
            Dim ret As Long

            Try

                'get subbasin aplayer
                layer = apLayers.GetApLayerByTagName("Subbasin")
                pSubbasinFeatureLayer = layer.pLayer
                pSubbasinFeatureClass = pSubbasinFeatureLayer.FeatureClass
                ' Refreshes the field indexes against this feature class so the RAINDESIGN index
                ' read later points at the right column.
                layer.Fields.UpdateFieldsIndex(pSubbasinFeatureClass)
                'get rainfall aplayer
                rainfallLayer = apLayers.GetApLayerByTagName("RainfallDesign")
                pRasterLayer = rainfallLayer.pLayer
                ' The raster's geodataset is both the value raster for zonal statistics and the
                ' template for the analysis environment.
                pGeoDataset = pRasterLayer.Raster
                m_app.StatusBar.Message(0) = "Computing design rainfall.."
                'set the environment
                pRasterAnalysisEnv = HMSFunctions.SetNewDefaultEnvironment(pGeoDataset)
                'get zonal operator
                pZonalOp = New RasterZonalOp

                '===========================================================
                'make selection set on demand
                '===========================================================
                'dont reselect the selection again
                ret = m_hmsFunctions.GetSelectionFeatureLayer(pSubbasinFeatureLayer, pSubbasinCursor, count, pSelSet, selectionWasEmpty)
                If ret <> 0 Then
                    errString = "Could not get the selection set for " & layer.Name & ",Operation cancelled!"
                    Dim exc As New ApplicationException(errString)
                    Throw exc
                End If

                'create feature class descriptors
                zoneFeatureClassDescriptor = New FeatureClassDescriptor
                ' The zones are built from the selection set with the OID field as zone value, so
                ' each row's VALUE in the zone table is a subbasin OID.
                zoneFeatureClassDescriptor.CreateFromSelectionSet(pSelSet, Nothing, pSubbasinFeatureClass.OIDFieldName)
                pZoneGeoDataset = zoneFeatureClassDescriptor
                'call zonal stat function
                pDataset = pSubbasinFeatureClass
                pWorkspace = pDataset.Workspace
                'make sure pSubbasinFeatureClass is registered as versioned
                Call m_utilsGen.Try2RegisterAsVersioned(pDataset, True)

                'begin edit operation
                ApConfig.Editor.StartEditing((pWorkspace))
                ' Set right after StartEditing so the catch block only stops a session that this
                ' run opened.
                editStarted = True
                ApConfig.Editor.StartOperation()

                'get the index of the rain field
                rainDesignIdx = layer.Fields.GetApFieldByTagName("RAINDESIGN").index
                m_mousecursor.SetCursor(2)
                ' Returns Nothing when zonal statistics fail, which leads to the exception branch
                ' below.
                pZoneTable = m_hmsFunctions.GetZonalTable(pZonalOp, pZoneGeoDataset, pGeoDataset, True, 0) 'Use coverage only for cell centers falling within the boundary. 
                m_mousecursor.SetCursor(2)
                If Not pZoneTable Is Nothing Then
                    'now do the actual computation
                    pSubbasinFeature = pSubbasinCursor.NextFeature
                    While Not pSubbasinFeature Is Nothing
                        'search on the subbasin feature OID
                        pZonalQFilter = New QueryFilter
                        ' For a subbasin with OID 17 the filter is "VALUE = 17". A subbasin with
                        ' no matching zone row keeps its previous field value.
                        pZonalQFilter.WhereClause = "VALUE = " & pSubbasinFeature.OID & ""
                        pZoneCursor = pZoneTable.Search(pZonalQFilter, False)

                        pZoneRow = pZoneCursor.NextRow
                        If Not pZoneRow Is Nothing Then
                            'now assign the required value from pZoneRow using MEAN field
                            pSubbasinFeature.Value(rainDesignIdx) = pZoneRow.Value(pZoneTable.FindField("MEAN"))
                            pSubbasinFeature.Store()
                        End If
                        ' Releasing the zone cursor on every pass keeps only one search cursor
                        ' open on the zone table at a time.
                        ReleaseComObject(pZoneCursor)
                        pZoneCursor = Nothing
                        'get the next feature
                        pSubbasinFeature = pSubbasinCursor.NextFeature
                    End While

                    'cleanup
                    pDataset = pZoneTable
                    If pDataset.CanDelete() = True Then
                        Call pDataset.Delete()
                    End If
                    pZoneTable = Nothing
                Else
                    errString = "ZonalStatistics function might have failed!"
                    errString = errString & vbCrLf & "Run 'Compute Local Parameters' from ArcHydro Tools."
                    Dim exc As New ApplicationException(errString)
                    Throw exc
                End If

                'end edit operation
                ApConfig.Editor.StopOperation("")
                ApConfig.Editor.StopEditing(True)
                RainfallDesignWk = 0
                'reselection 
                If selectionWasEmpty = False Then
                    Call m_hmsFunctions.ReAssignSelectionSet(m_map, pSubbasinFeatureLayer, pSelSet)
                End If

                ' Each cursor is set to Nothing after release, so the guarded release in Finally
                ' does not release it a second time.
                If Not pSubbasinCursor Is Nothing Then
                    ReleaseComObject(pSubbasinCursor)
                    pSubbasinCursor = Nothing
                End If
                If Not pZoneCursor Is Nothing Then
                    ReleaseComObject(pZoneCursor)
                    pZoneCursor = Nothing
                End If

            Catch ex As Exception
                ' StopEditing(False) discards every feature stored in this session, so a failure
                ' partway through the loop leaves all subbasins unchanged. An edit session that was
                ' already open when the command started is not this run's and stays open.
                If editStarted AndAlso ApConfig.Editor.EditState = esriEditState.esriStateEditing Then
                    ApConfig.Editor.StopOperation("")
                    ApConfig.Editor.StopEditing(False)
                End If

                ' This value is not seen by callers, because the rethrow below replaces the normal
                ' return.
                RainfallDesignWk = ApConstant.Forced_BY_EXCEPTION_Error_Number

                Throw ex
            End Try

        Finally
            If Not pProg Is Nothing Then
                pProg.Hide()
            End If
            'refresh activeview
            m_activeview.Refresh()
            If Not pSubbasinCursor Is Nothing Then
                ReleaseComObject(pSubbasinCursor)
                pSubbasinCursor = Nothing
            End If
            If Not pZoneCursor Is Nothing Then
                ReleaseComObject(pZoneCursor)
                pZoneCursor = Nothing
            End If
        End Try

    End Function
End Class
