' Adds an ArcMap command that fills slope and end-elevation fields on every feature of a river
' layer from a DEM raster. OnCreate sets the button text and help topic. OnClick caches the focus
' map and calls RiverSlopeWp. RiverSlopeWp checks that the framework and the unique-ID extension
' are loaded, asks the framework dialog for the RawDEM and River layers and the SLP, ELEVUP and
' ELEVDS fields, and hands them to RiverSlopeWk. RiverSlopeWk reads the raster value at each
' line's two ends, scales it by a unit factor, divides the drop by the line length and writes the
' results inside one edit operation. m_map is set in OnClick and feeds the unit lookup, so it must
' be in place before RiverSlopeWk runs.
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.Display
Imports System.Runtime.InteropServices
Imports ESRI.ArcGIS.Editor
Imports ESRI.ArcGIS.DataSourcesGDB
Imports ApUniqueIDMgr
Imports ESRI.ArcGIS.DataSourcesFile
Imports ESRI.APWR.ApHydro
Imports ESRI.ArcGIS.ADF
Imports ESRI.ArcGIS.Utility.BaseClasses
Imports System.Windows.Forms
Imports System.Data
Imports ESRI.ArcGIS.Catalog
Imports ApUniqueIDMgrExt
Imports ESRI.ArcGIS.Geoprocessing
Imports ApFramework9

<ComClass(RiverSlope.ClassId, RiverSlope.InterfaceId, RiverSlope.EventsId)> _
Public Class RiverSlope
    Inherits ESRI.ArcGIS.Utility.BaseClasses.BaseCommand

#Region "COM GUIDs"    ' These  GUIDs provide the COM identity for this class 
    ' and its COM interfaces. If you change them, existing clients will 
    ' no longer be able to access the class.
    Public Const ClassId As String = "9E1DA7FC-A76D-4035-8B1E-094BA553292A"
    Public Const InterfaceId As String = "14C8CC50-C4F3-4D84-8DA9-CA0F601875BF"
    Public Const EventsId As String = "822D3C61-7821-4350-AD0E-9D082136E7FC"
#End Region


    ''' <summary>
    ''' Host application, kept from OnCreate; the document, map and view below are re-read from it
    ''' on every click so the command follows the current focus map.
    ''' </summary>
    Private m_app As IApplication
    Private m_doc As IMxDocument
    Private m_map As IMap
    Private m_activeview As IActiveView
    Private m_hmsConfig As HMSConfig
    Private m_mousecursor As IMouseCursor
    ''' <summary>
    ''' Supplies the layer-picking dialog and the unit lookup used by the two working methods.
    ''' </summary>
    Private m_hmsFunctions As HMSFunctions = New HMSFunctions
    ''' <summary>
    ''' Help anchor, filled in OnCreate and used to build the help link in RiverSlopeWp.
    ''' </summary>
    Private m_helpTopic As String
    Private m_utilsGen As ApUtilsGen = New ApUtilsGenClass

#Region "Public Methods"
    ''' <summary>
    ''' Runs once when the command is created; it reads the tools category from the HMS config and
    ''' looks up a configured help topic for RiverSlope.
    ''' </summary>
    Public Overrides Sub OnCreate(ByVal hook As Object)
        m_app = CType(hook, IApplication)
        'get config
        m_hmsConfig = New HMSConfig(m_app, True, "hms")

        m_bitmap = Nothing
        m_category = m_hmsConfig.ToolsCategory
        m_caption = "River Slope"
        m_message = "River Slope"
        m_name = m_category & "_" & m_caption   'unique command name
        m_toolTip = m_caption
        m_helpFile = ApConfig.helpFileName
        m_helpTopic = ApConfig.apProgMgr.GetFunctionParam(ApConfig.configNodeName(""), "RiverSlope", ApConfig.apProgMgr.GetResString(CType(ApKeyConstants.ApHelpTopicKey, Integer)), "")

        ' With no configured topic the caption is used, so the anchor becomes River_Slope once
        ' RiverSlopeWp swaps spaces for underscores.
        m_helpTopic = IIf(m_helpTopic = "", m_caption, m_helpTopic)
    End Sub

    ''' <summary>
    ''' Refreshes the map references on each click so a changed focus map is picked up, then runs
    ''' the workflow.
    ''' </summary>
    Public Overrides Sub OnClick()
        Try
            m_doc = CType(m_app.Document, IMxDocument)
            m_map = m_doc.FocusMap
            m_activeview = CType(m_map, IActiveView)
            m_mousecursor = New MouseCursorClass
            m_mousecursor.SetCursor(2)
            RiverSlopeWp()
        Catch ex As Exception
            ' A failure whose message equals the user-quit number as text is a cancellation and is
            ' dropped without a message box.
            If StrComp(ex.Message, CStr(ApConstant.User_Quit_Error_Number), CompareMethod.Text) <> 0 Then
                MsgBox(ex.Message, vbInformation, m_caption)
            End If
        Finally
        End Try
    End Sub
#End Region

#Region "Working functions"
    ''' <summary>
    ''' Gathers the inputs and runs the computation; with silent left at 0, as OnClick calls it, the
    ''' outcome is reported in a message box, and every exception is caught here and shown.
    ''' </summary>
    Private Sub RiverSlopeWp(Optional ByVal silent As Integer = 0)
        Try
            If ApConfig.apProgMgr Is Nothing Then
                MsgBox("ApFramework9 is not loaded, load the framework and try again!")
                Exit Sub
            End If

            'make sure UniqueIDMgr is loaded
            Dim pUID As New UID
            pUID.Value = "ApUniqueIDMgrExt.UniqueIDMgr"
            ' The extension is looked up through the editor by its ProgID; without it the command
            ' stops before any dialog opens.
            Dim ext As UniqueIDMgr = ApConfig.Editor.FindExtension(pUID)
            If ext Is Nothing Then
                MsgBox("UniqueIDMgrExt is not found, load the extension and try again!")
                Exit Sub
            End If

            'get input layers
            Dim layerSpec(9) As Object
            ' Ten entries, each a comma list with one item per layer in the order RawDEM then
            ' River; the tags named here are the ones RiverSlopeWk later looks up.
            layerSpec(0) = "RawDEM,River"
            layerSpec(1) = "1,1"
            layerSpec(2) = "0,0"
            layerSpec(3) = "1,0"
            layerSpec(4) = "7,3"
            layerSpec(5) = "1,1"
            layerSpec(6) = ""
            layerSpec(7) = "RawDEM,River"
            layerSpec(8) = "RawDEM,River"
            layerSpec(9) = "RawDEM,River"

            'get ap fields
            Dim title As String = "River Slope Computation"

            Dim dialogSpec(5) As Object
            dialogSpec(0) = title
            ' Help link built from the app path, help file and topic anchor, with spaces in the
            ' topic turned into underscores.
            dialogSpec(1) = ApConfigBasic.getAppPath() & ApConfig.helpFileName & "::/GARNEMEX-GeoHMS4.2.htm#" & Replace(Trim(m_helpTopic), " ", "_")
            dialogSpec(2) = ""
            dialogSpec(3) = CStr(1)
            dialogSpec(4) = ApConfig.apProgMgr.GetElementName(ApConfig.apProgMgr.pMxDoc.FocusMap)
            dialogSpec(5) = ApConfig.configNodeName("")

            ' Each entry names the River layer, a field tag and its settings; the tags SLP, ELEVUP
            ' and ELEVDS are how RiverSlopeWk finds the real field names.
            Dim fieldSpecs As Collection = New Collection
            With fieldSpecs
                .Add("River,SLP, 0, 3, 12, 2, 1, Slp, Slp, Slp")
                .Add("River,ELEVUP, 0, 3, 12, 2, 1, ElevUP, ElevUP, ElevUP")
                .Add("River,ELEVDS, 0, 3, 12, 2, 1, ElevDS, ElevDS, ElevDS")
            End With

            Dim dcLayers As dCollection = m_hmsFunctions.GetApLayersByWrapper(ApConfig.apProgMgr, layerSpec, dialogSpec, fieldSpecs)
            If dcLayers Is Nothing Then 'Error
                Dim strErr As String = "Problem with input themes.  Operation cancelled!"
                Dim ex As New ApplicationException(strErr)
                Throw ex
            End If

            ' The result holds the chosen layers at index 0 and, when none came back, an ApError
            ' at index 1.
            Dim apLayers As ApLayers = CType(dcLayers.GetValue(0), ApLayers)
            If apLayers Is Nothing Then 'Error
                Dim pError As ApError = CType(dcLayers.GetValue(1), ApError)

                'error
                If Not pError Is Nothing Then
                    Dim strError1 = "Problem with input themes.  Operation cancelled!"
                    ' A user-quit error means the dialog was cancelled, so the method leaves
                    ' quietly; a missing error object also ends the method with no message.
                    If pError.Number <> ApConstant.User_Quit_Error_Number Then
                        strError1 = pError.toString() & " " & strError1
                        Dim ex As ApplicationException = New ApplicationException(strError1)
                        Throw ex
                    Else 'cancel
                        Exit Sub
                    End If
                End If
            Else
                If apLayers.Count = 0 Then
                    Dim strError1 = "Problem with input layers,Operation cancelled!"
                    Dim ex As ApplicationException = New ApplicationException(strError1)
                    Throw ex
                End If

                'actual work start here
                Dim lRet As Long = RiverSlopeWk(apLayers, title)
                ' A return of 0 means success; the user-quit value suppresses both messages.
                If lRet <> ApConstant.User_Quit_Error_Number AndAlso silent = 0 Then
                    If lRet = 0 Then
                        MsgBox("River slope computation is completed!", vbInformation, title)
                    Else
                        MsgBox("Error occurred while river slope computation!", vbInformation, title)
                    End If
                End If
            End If
        Catch ex As Exception
            MsgBox(ex.Message, vbInformation, "RiverSlopeWp")
        End Try
    End Sub

    ''' <summary>
    ''' Returns 0 once every feature has been visited and the edits saved, or the
    ''' forced-by-exception number after the error has been reported.
    ''' </summary>
    Private Function RiverSlopeWk(ByVal apLayers As ApLayers, ByVal title As String) As Long
        Dim editStarted As Boolean
        Try
            Dim pField As ApField
            Dim pApRiverLayer As ApLayer
            Dim pFeatCls As IFeatureClass
            Dim pRiverLayer As IFeatureLayer
            Dim pRawDemApLayer As ApLayer
            Dim pRawDemRasLayer As IRasterLayer
            Dim pGeoDataset As IGeoDataset

            pApRiverLayer = apLayers.GetApLayerByTagName("River")
            pRiverLayer = pApRiverLayer.pLayer
            pFeatCls = pRiverLayer.FeatureClass
            pRawDemApLayer = apLayers.GetApLayerByTagName("RawDEM")
            pRawDemRasLayer = pRawDemApLayer.pLayer
            pGeoDataset = pRawDemRasLayer.Raster
            ' === get the field indices
            pField = pApRiverLayer.Fields.GetApFieldByTagName("SLP")
            ' Field tags resolve to names and names to indexes in the feature class, so the writes
            ' below go to whichever fields the user mapped.
            Dim iSlpIndex As Integer = pFeatCls.FindField(pField.Name)
            pField = pApRiverLayer.Fields.GetApFieldByTagName("ELEVUP")
            Dim iElevUPIndex As Integer = pFeatCls.FindField(pField.Name)
            pField = pApRiverLayer.Fields.GetApFieldByTagName("ELEVDS")
            Dim iElevDSIndex As Integer = pFeatCls.FindField(pField.Name)

            Dim pIdentify As IIdentify
            ' The raster layer is used through IIdentify so a map point can be turned into a cell
            ' value.
            pIdentify = pRawDemRasLayer

            Dim dfUnitsIn As Double
            Dim dfUnitsOut As Double
            ' Fails with a message when the DEM's units can't be resolved; otherwise the two out
            ' values give the scale applied to every elevation.
            Dim strErrDem As String = m_hmsFunctions.ReturnMetersPerUnit(pGeoDataset, m_map, dfUnitsIn, dfUnitsOut, True)
            If strErrDem <> "" Then
                Dim ex = New ApplicationException(strErrDem)
                Throw ex
            End If
            Dim dfConvFactor As Double
            ' For example, with dfUnitsIn 1 and dfUnitsOut 0.3048, a cell value of 100 becomes
            ' 30.48.
            dfConvFactor = dfUnitsOut / dfUnitsIn

            Dim pFeatureCursor As IFeatureCursor
            Dim pFeature As IFeature
            Dim pCurve As ICurve
            Dim pPointLeft As IPoint
            Dim pPointRt As IPoint
            Dim pPointArr As IArray
            Dim pRasterIdfObj As IRasterIdentifyObj
            Dim dfElevUP As Double
            Dim dfElevDS As Double
            Dim dfSlope As Double
            ' A null filter walks every feature in the class.
            pFeatureCursor = pFeatCls.Search(Nothing, False)
            pFeature = pFeatureCursor.NextFeature
            Dim pDataset As IDataset
            Dim pSpaceWksp As IWorkspace
            pDataset = pFeatCls
            pSpaceWksp = pDataset.Workspace
            ' Registration and the start of editing come before the loop because Store below needs
            ' an open edit session on the river's workspace.
            m_utilsGen.Try2RegisterAsVersioned(pDataset, True)
            ApConfig.Editor.StartEditing(pSpaceWksp)
            editStarted = True
            ' All stores fall inside one operation, so the whole run is undone as a single step.
            ApConfig.Editor.StartOperation()
            Do Until pFeature Is Nothing
                ' The curve's from-point is taken as upstream and its to-point as downstream, so
                ' the digitizing direction decides which end is which.
                pCurve = pFeature.ShapeCopy
                pPointLeft = pCurve.FromPoint
                pPointRt = pCurve.ToPoint
                dfElevUP = Double.NaN
                dfElevDS = Double.NaN
                'get the elevations for the left and right points to get down slope
                pPointArr = pIdentify.Identify(pPointLeft)
                If Not pPointArr Is Nothing Then
                    pRasterIdfObj = pPointArr.Element(0)
                    ' The elevation is parsed from the identify map tip text. A "NoData" cell
                    ' leaves the elevation of this end NaN, and the river keeps its values.
                    If pRasterIdfObj.MapTip <> "NoData" Then
                        dfElevUP = CDbl(pRasterIdfObj.MapTip)
                        dfElevUP = dfElevUP * dfConvFactor
                    End If
                End If
                pPointArr = pIdentify.Identify(pPointRt)
                If Not pPointArr Is Nothing Then
                    pRasterIdfObj = pPointArr.Element(0)
                    If pRasterIdfObj.MapTip <> "NoData" Then
                        dfElevDS = CDbl(pRasterIdfObj.MapTip)
                        dfElevDS = dfElevDS * dfConvFactor
                    End If
                End If
                dfSlope = (dfElevUP - dfElevDS) / pCurve.Length
                ' Only features with data cells at both ends are written; all others keep their
                ' prior values.
                If Not (Double.IsNaN(dfElevUP) OrElse Double.IsNaN(dfElevDS)) Then
                    pFeature.Value(iSlpIndex) = dfSlope
                    pFeature.Value(iElevUPIndex) = dfElevUP
                    pFeature.Value(iElevDSIndex) = dfElevDS
                    pFeature.Store()
                End If
                pFeature = pFeatureCursor.NextFeature
            Loop
            ApConfig.Editor.StopOperation("")
            ' True saves the edits; the cursor is then released explicitly to free its COM
            ' reference.
            ApConfig.Editor.StopEditing(True)
            ReleaseComObject(pFeatureCursor)
            pFeatureCursor = Nothing
            Return 0
        Catch ex As Exception
            ' On any failure the session this run started is stopped without saving, so no feature
            ' keeps partial values. A session the user had open stays open.
            If editStarted AndAlso ApConfig.Editor.EditState = esriEditState.esriStateEditing Then
                ApConfig.Editor.StopOperation("")
                ApConfig.Editor.StopEditing(False)
            End If
            If StrComp(ex.Message, CStr(ApConstant.User_Quit_Error_Number), CompareMethod.Text) <> 0 Then
                MsgBox(ex.Message, vbInformation, title)
            End If
            Return ApConstant.Forced_BY_EXCEPTION_Error_Number
        Finally
        End Try
    End Function
#End Region
End Class
