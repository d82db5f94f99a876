' Adds an ArcMap command that fills each subbasin feature's RAIN2YR field with the mean of a
' 2-year rainfall raster over that subbasin. OnCreate sets the command's caption and help topic.
' OnClick captures the focus map and active view, then calls Rainfall2YearWp. That method asks the
' framework, through a layer dialog, for the subbasin feature layer and the rainfall raster, and
' hands them to Rainfall2YearWk. Rainfall2YearWk runs zonal statistics keyed by feature OID and
' writes each zone's MEAN into its feature inside an edit session. Failures travel as exceptions
' back to message boxes, except a user quit, which stays silent.
Imports System
Imports System.Runtime.InteropServices
Imports System.Windows.Forms
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.GeoAnalyst
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Catalog
Imports ESRI.ArcGIS.SpatialAnalyst
Imports ESRI.ArcGIS.Carto
Imports ApFramework9
Imports APK = ApFramework9.ApKeyConstants

Imports ESRI.APWR.ApHydro.UI

''' <summary>
''' The ComClass attribute and the three GUIDs below give the command a fixed COM identity; changing
''' a GUID makes it a different COM class to ArcMap.
''' </summary>
<ComClass(Rainfall2Year.ClassId, Rainfall2Year.InterfaceId, Rainfall2Year.EventsId)> _
Public Class Rainfall2Year
    Inherits ESRI.ArcGIS.Utility.BaseClasses.BaseCommand

#Region "COM GUIDs"
    Public Const ClassId As String = "97C7916B-7054-4F7C-86F1-165C6AD9CC6B"
    Public Const InterfaceId As String = "A8CD68A8-27A3-4558-9475-01D7001CF877"
    Public Const EventsId As String = "83D68820-DC8F-4B25-8F29-8F3323AAECB2"
#End Region

    ''' <summary>
    ''' m_app is set once in OnCreate. The document, map, view and cursor fields are refreshed on
    ''' every OnClick, and Rainfall2YearWk relies on them being set.
    ''' </summary>
    Private m_app As IApplication
    Private m_doc As IMxDocument
    Private m_map As IMap
    Private m_activeview As IActiveView
    Private m_hmsConfig As HMSConfig
    Private m_mousecursor As IMouseCursor
    Private m_hmsFunctions As HMSFunctions = New HMSFunctions
    Private m_helpTopic As String
    Private m_utilsGen As ApFramework9.ApUtilsGen = New ApFramework9.ApUtilsGen

    Public Sub New()
        'constructor
    End Sub

    ''' <summary>
    ''' The hook is the ArcMap application. The command name joins the category and caption, so a
    ''' category "Tools" gives "Tools_Rainfall 2 Year".
    ''' </summary>
    Public Overrides Sub OnCreate(ByVal hook As Object)
        m_app = hook
        m_hmsConfig = New HMSConfig(m_app, True, "hms")

        m_bitmap = Nothing
        m_category = m_hmsConfig.ToolsCategory
        m_caption = "Rainfall 2 Year"
        m_message = "Rainfall 2 Year"
        m_name = m_category & "_" & m_caption
        m_toolTip = m_caption
        m_helpFile = ApConfig.helpFileName
        m_helpTopic = apProgMgr.GetFunctionParam(ApConfig.configNodeName, "Rainfall2Year", apProgMgr.GetResString(APK.KeyHelpTopic), "")
        ' A missing or empty configured topic falls back to the caption, so help still opens at
        ' "Rainfall 2 Year".
        m_helpTopic = IIf(m_helpTopic = "", m_caption, m_helpTopic)

    End Sub

    Public Overrides Sub OnClick()
        Try
            ' The focus map is read on each click, so the command works on whichever map is active
            ' at that moment.
            m_doc = m_app.Document
            m_map = m_doc.FocusMap
            m_activeview = CType(m_map, IActiveView)

            m_mousecursor = New MouseCursor()
            m_mousecursor.SetCursor(2)

            Rainfall2YearWp()
        Catch ex As Exception
            ' The exception message is compared case-insensitively with the user-quit code, so a
            ' cancelled run closes without a message box.
            If StrComp(ex.Message, ApConstant.User_Quit_Error_Number, vbTextCompare) <> 0 Then
                MsgBox(ex.Message, MsgBoxStyle.Information, m_caption)
            End If
        Finally

        End Try
    End Sub

    ''' <summary>
    ''' Any nonzero silent suppresses the completion messages. OnClick uses the default 0, so the
    ''' user sees them.
    ''' </summary>
    Private Sub Rainfall2YearWp(Optional ByVal silent As Integer = 0)
        Try
            ' apProgMgr is the framework's shared manager; every later step depends on it, so the
            ' method stops here when it is absent.
            If apProgMgr Is Nothing Then
                MsgBox("ApFramework9 is not loaded, load the framework and try again!")
                Exit Sub
            End If

            Dim pApLayers As ApLayers
            ' Each comma-separated string holds one entry per layer, in the order of layerTags.
            ' The first entry describes the Subbasin layer and the second the Rainfall2Yr raster,
            ' so all of these strings must keep two entries.
            Dim layerTags As String = "Subbasin,Rainfall2Yr"
            Dim inputFlags As String = "1,1"
            Dim creationTypes As String = "0,0"
            Dim layerTypes As String = "0,1"
            Dim geometryTypes As String = "4,7"
            Dim featureTypes As String = "1,1"
            Dim layerFilter As String = ""
            Dim defaultNames As String = "DrainageArea,Rainfall2Year"
            Dim layerCaptions As String = "Drainage Area,2Year Rainfall"
            Dim layerNames As String = "DrainageArea,Rainfall2Year"

            Dim layerSpec() As Object = {layerTags, inputFlags, creationTypes, layerTypes, geometryTypes, featureTypes, layerFilter, _
            defaultNames, layerCaptions, layerNames}

            Dim title As String = "2 Year Rainfall"
            Dim mapName As String = apProgMgr.GetElementName(apProgMgr.pMxDoc.FocusMap)
            Dim dialogMode As String = 1
            Dim dialogSpec() As Object = {title, ApConfigBasic.getAppPath() & ApConfig.helpFileName, m_helpTopic, dialogMode, mapName, ApConfig.configNodeName}

            Dim fieldSpecs As Microsoft.VisualBasic.Collection
            fieldSpecs = New Microsoft.VisualBasic.Collection
            With fieldSpecs
                ' A single field spec ties the RAIN2YR field tag to the Subbasin layer;
                ' Rainfall2YearWk later looks the field up by that tag.
                .Add("Subbasin,RAIN2YR, 0, 3, 14, 2, 1, Rain2Yr, Rain2Yr, Rain2Yr")
            End With

            'get apLayers
            Dim dcLayers As dCollection = m_hmsFunctions.GetApLayersByWrapper(apProgMgr, layerSpec, dialogSpec, fieldSpecs)

            Dim errorMessage As String
            If dcLayers Is Nothing Then
                errorMessage = "Problem with input themes.  Operation cancelled!"
                Dim ex As ApplicationException
                ex = New ApplicationException(errorMessage)
                Throw (ex)
            End If

            ' The returned collection holds the chosen ApLayers at index 0 and, when that is
            ' Nothing, an ApError at index 1.
            pApLayers = dcLayers.GetValue(0)

            If pApLayers Is Nothing Then
                'try to get apError object if any
                Dim pError As ApError = CType(dcLayers.GetValue(1), ApError)
                ' A user quit returns quietly; any other error is prefixed to the message and
                ' thrown. With no error object either, nothing is computed and no message appears.
                If pError IsNot Nothing Then
                    errorMessage = "Problem with input themes.  Operation cancelled!"
                    If pError.Number <> ApConstant.User_Quit_Error_Number Then 'weird stuck
                        errorMessage = pError.toString & " " & errorMessage
                        Dim ex As ApplicationException
                        ex = New ApplicationException(errorMessage)
                        Throw (ex)
                    Else 'just return
                        Exit Sub
                    End If
                End If
            End If

            If pApLayers Is Nothing = False Then
                'Set different sources and file names
                If pApLayers.Count = 0 Then
                    errorMessage = "Problem with input layers,Operation cancelled!"
                    Dim ex As ApplicationException
                    ex = New ApplicationException(errorMessage)
                    Throw (ex)
                End If

                Dim retVal As Long
                ' Rainfall2YearWk returns 0 on success. A user-quit code shows nothing, and any
                ' other value reports an error unless silent is set.
                retVal = Rainfall2YearWk(pApLayers, title)
                If retVal <> ApConstant.User_Quit_Error_Number Then 'weird stuck
                    If silent = 0 Then
                        If retVal = 0 Then
                            MsgBox("2 Year rainfall computation is completed!", MsgBoxStyle.Information, title)
                        Else
                            MsgBox("Error occurred while 2 year rainfall computation!", MsgBoxStyle.Information, title)
                        End If
                    End If
                End If
            End If

        Catch ex As Exception
            ' Everything thrown above ends here, titled with the procedure name, so these
            ' exceptions never reach OnClick's handler.
            MsgBox(ex.Message, MsgBoxStyle.Information, "Rainfall2YearWp")
        End Try
    End Sub

    '4/8/2007
    Public Function Rainfall2YearWk(ByVal apLayers As ApLayers, ByVal title As String) As Long
        Dim pProgressor As IStepProgressor
        Dim cursor As ICursor
        Dim featureCursor As IFeatureCursor
        Dim editStarted As Boolean
        Try
            'get layers
            Dim pApLayer As ApLayer
            Dim pLayer As IFeatureLayer
            Dim pRasterLayer As IRasterLayer

            ' The tags must match those passed in Rainfall2YearWp. UpdateFieldsIndex refreshes the
            ' field positions against this feature class, so the RAIN2YR index used with
            ' pFeature.Value is correct.
            pApLayer = apLayers.GetApLayerByTagName("Subbasin")
            pLayer = pApLayer.pLayer
            Dim pFeatureClass As IFeatureClass
            pFeatureClass = pLayer.FeatureClass
            pApLayer.Fields.UpdateFieldsIndex(pFeatureClass)

            'get layers
            Dim apLayerRain As ApLayer
            apLayerRain = apLayers.GetApLayerByTagName("Rainfall2Yr")
            pRasterLayer = apLayerRain.pLayer

            'get grid datasets
            Dim pGeoDataset As IGeoDataset
            pGeoDataset = pRasterLayer.Raster

            m_app.StatusBar.Message(0) = "Computing 2 year rainfall.."

            'set environment
            Dim pRasterAnalEnv As IRasterAnalysisEnvironment
            ' The raster analysis environment is derived from the rainfall raster before the zonal
            ' operation is created.
            pRasterAnalEnv = HMSFunctions.SetNewDefaultEnvironment(pGeoDataset)

            'create Zonal statistic
            Dim pZOp As IZonalOp
            pZOp = New RasterZonalOp

            'make a selection set
            Dim retVal As Long
            Dim pSelectionSet As ISelectionSet = Nothing
            Dim oldFeatureCount As Long = 0
            Dim selectionWasEmpty As Boolean
            Dim errorMessage As String

            ' Fills featureCursor with the selected features, or with every feature when none is
            ' selected; a selection the user made is given back after saving.
            retVal = m_hmsFunctions.GetSelectionFeatureLayer(pLayer, featureCursor, oldFeatureCount, pSelectionSet, selectionWasEmpty)
            If retVal <> 0 Then
                'could not get the selection set
                errorMessage = "Could not get the selection set for " & pApLayer.Name & ",Operation cancelled!"
                Dim ex As ApplicationException
                ex = New ApplicationException(errorMessage)
                Throw (ex)
            End If

            Dim shpfieldsname As String = pFeatureClass.OIDFieldName

            Dim pFieldsDescriptor As IFeatureClassDescriptor
            pFieldsDescriptor = New FeatureClassDescriptor
            ' The descriptor uses the OID field as the zone field, so each zone value in the
            ' statistics table equals a feature's OID.
            pFieldsDescriptor.CreateFromSelectionSet(pSelectionSet, Nothing, shpfieldsname)

            'get zonal statistics
            Dim pDesDataset As IGeoDataset
            pDesDataset = CType(pFieldsDescriptor, IGeoDataset)

            Dim pDataset As IDataset
            pDataset = CType(pFeatureClass, IDataset)
            'get workspace
            Dim pWorkspace As IWorkspace
            pWorkspace = pDataset.Workspace

            'check if the geodatabase is versioned or not and set the datasets as versioned
            m_utilsGen.Try2RegisterAsVersioned(pDataset, True)

            'start edit operation
            editor.StartEditing(pWorkspace)
            ' The flag is set only after StartEditing succeeds, so the catch block never stops a
            ' session this run did not start.
            editStarted = True
            editor.StartOperation()

            'required field 
            Dim rain2YrIdx As Integer
            ' This is the index refreshed by UpdateFieldsIndex above.
            rain2YrIdx = pApLayer.Fields.GetApFieldByTagName("RAIN2YR").index

            m_mousecursor.SetCursor(2)

            Dim pTable As ITable
            ' A Nothing table means the zonal statistics produced no output, and the Else branch
            ' below throws.
            pTable = m_hmsFunctions.GetZonalTable(pZOp, pDesDataset, pGeoDataset, True, 0)
            m_mousecursor.SetCursor(2)

            'create a cursor to iterate through this table and then assign values to the lookup table.
            If Not pTable Is Nothing Then
                Dim pFeature As IFeature
                pFeature = featureCursor.NextFeature

                Dim pQBF As IQueryFilter

                While Not pFeature Is Nothing
                    pQBF = New QueryFilter
                    ' The lookup follows from the OID zone field. For feature OID 17 the query is
                    ' "VALUE = 17", and that row's MEAN is stored in RAIN2YR. A feature with no
                    ' matching row keeps its old value.
                    pQBF.WhereClause = "VALUE = " & pFeature.OID & ""
                    cursor = pTable.Search(pQBF, False)
                    Dim pRow2 As IRow
                    pRow2 = cursor.NextRow

                    If pRow2 Is Nothing = False Then
                        'the value is another field
                        pFeature.Value(rain2YrIdx) = pRow2.Value(pTable.FindField("MEAN"))
                        pFeature.Store()
                    End If
                    'release the cursor
                    ReleaseComObject(cursor)
                    cursor = Nothing

                    pFeature = featureCursor.NextFeature
                End While

                ' The statistics table is only an intermediate result, so it is deleted once its
                ' means have been copied, when the dataset allows deletion.
                pDataset = CType(pTable, IDataset)
                If pDataset.CanDelete Then
                    pDataset.Delete()
                End If
                pTable = Nothing
            Else
                errorMessage = "ZonalStatistics function might have failed!"
                errorMessage = errorMessage & vbCrLf & "Run 'Compute Local Parameters' from ArcHydro Tools."
                Dim ex As ApplicationException
                ex = New ApplicationException(errorMessage)
                Throw (ex)
            End If

            'save edits
            editor.StopOperation("")
            ' StopEditing(True) saves the stored values. The user's own selection is restored only
            ' when there was one; when nothing was selected, every feature was processed.
            editor.StopEditing(True)
            Rainfall2YearWk = 0
            If selectionWasEmpty = False Then
                m_hmsFunctions.ReAssignSelectionSet(m_map, pLayer, pSelectionSet)
            End If

            ' Setting the cursors to Nothing here keeps the Finally block from releasing them a
            ' second time.
            If featureCursor Is Nothing = False Then
                ReleaseComObject(featureCursor)
                featureCursor = Nothing
            End If

            If cursor Is Nothing = False Then
                ReleaseComObject(cursor)
                cursor = Nothing
            End If

            Exit Function
        Catch ex As Exception
            ' Edits are stopped only if this run opened the session, since failure can occur before
            ' editing starts, and a session the user had open stays open.
            If editStarted AndAlso editor.EditState = ESRI.ArcGIS.Editor.esriEditState.esriStateEditing Then
                editor.StopOperation("")
                editor.StopEditing(False)
            End If
            Rainfall2YearWk = ApConstant.Forced_BY_EXCEPTION_Error_Number
            Throw ex
        Finally
            ' Runs on both success and failure, so the view is redrawn and any open cursors are
            ' released either way.
            If pProgressor Is Nothing = False Then pProgressor.Hide()
            m_activeview.Refresh()
            If featureCursor Is Nothing = False Then
                ReleaseComObject(featureCursor)
                featureCursor = Nothing
            End If
            If cursor Is Nothing = False Then
                ReleaseComObject(cursor)
                cursor = Nothing
            End If
        End Try
    End Function
End Class
