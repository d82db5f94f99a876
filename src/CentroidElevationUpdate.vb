' An ArcMap command that copies, for each point in a centroid feature layer, the value of the DEM
' raster cell under that point into the point's elevation field, scaled by a unit factor. OnCreate
' sets the caption, category and help topic. OnClick caches the document, focus map and active
' view, shows a wait cursor and calls CentroidElevationWp. That wrapper checks that the framework
' and the unique ID extension are loaded, asks for the two tagged layers through a dialog
' described by parallel spec strings, and passes the chosen layers to CentroidElevationWk. The
' worker makes every update inside one edit operation and returns 0 or an error number, which the
' wrapper turns into a message.
Option Strict Off
Option Explicit On

Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Catalog
Imports ESRI.ArcGIS.CatalogUI
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Editor
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.DataSourcesRaster
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.DataSourcesFile
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.DataSourcesGDB
Imports ESRI.ArcGIS.GeoDatabaseUI
Imports ESRI.ArcGIS.Display
Imports ESRI.ArcGIS.GeoAnalyst
Imports ESRI.ArcGIS.Utility.CheckOutLicenses

''' <summary>
''' The three GUIDs below fix the COM identity under which this command is exposed; changing any of
''' them makes it a different COM class to existing registrations.
''' </summary>
<ComClass(CentroidElevationUpdate.ClassId, CentroidElevationUpdate.InterfaceId, CentroidElevationUpdate.EventsId)> _
Public Class CentroidElevationUpdate

  Inherits ESRI.ArcGIS.Utility.BaseClasses.BaseCommand

#Region "COM GUIDs"
  Public Const ClassId As String = "435B5165-5E07-494D-A32F-972D67861DAD"
  Public Const InterfaceId As String = "87C9B13C-8D74-419C-8C65-E3452184DC99"
  Public Const EventsId As String = "769F0B8D-385D-4074-91AC-0CB9AAEE78E7"
#End Region

  Private m_app As IApplication
  Private m_doc As IMxDocument
  ''' <summary>
  ''' m_map is set only in OnClick, and CentroidElevationWk reads it for the unit lookup, so the
  ''' worker relies on OnClick having run first.
  ''' </summary>
  Private m_map As IMap
  Private m_activeview As IActiveView

  Private m_hmsConfig As HMSConfig
  Private m_mousecursor As IMouseCursor
  Private m_hmsFunctions As New HMSFunctions
  Private m_helpTopic As String

  ''' <summary>
  ''' Used only to try registering the centroid dataset as versioned before editing starts.
  ''' </summary>
  Private m_utilsGen As New ApFramework9.ApUtilsGen

  Public Sub New()

  End Sub
  Public Overrides Sub OnCreate(ByVal hook As Object)

    ' The hook is kept as the application object; OnClick later reads the current document through
    ' it.
    m_app = hook

    '***** Configure Parameters
    m_hmsConfig = New HMSConfig(m_app, True, "hms")
    '*****************************

    'bitmap resource
    m_bitmap = Nothing
    m_category = m_hmsConfig.ToolsCategory
    m_caption = "Centroid Elevation"  'localizable text
    m_message = "Centroid Elevation" 'localizable text
    ' The unique id is built from category and caption, so renaming either one changes the id
    ' under which the command is found.
    m_name = m_category & "_" & m_caption     'unique id, non-localizable (e.g. "MyCategory_MyCommand")
    m_toolTip = m_caption 'localizable text 
    m_helpFile = ApConfig.helpFileName

    '7.27.2010
    m_helpTopic = ApConfig.apProgMgr.GetFunctionParam(ApConfig.configNodeName, _
        "CentroidElevation", _
    ApConfig.apProgMgr.GetResString(ApFramework9.ApKeyConstants.ReadSymbolFail), _
    "")
    ' Falls back to the caption when the configuration has no topic; the wrapper later turns
    ' spaces into underscores, so "Centroid Elevation" becomes the anchor "Centroid_Elevation".
    m_helpTopic = IIf(m_helpTopic = "", m_caption, m_helpTopic)

  End Sub

  Public Overrides Sub OnClick()

    Try
      m_doc = m_app.Document
      m_map = m_doc.FocusMap
      m_activeview = m_map
      'Set cursor to wait
      m_mousecursor = New MouseCursor
      m_mousecursor.SetCursor(2)

      CentroidElevationWp()
    Catch ex As Exception
      ' StrComp returns 0 only for equal text, so every message except the user-quit code is
      ' shown; the wrapper catches its own errors, so this mostly sees failures before it runs,
      ' such as a missing document.
      If StrComp(ex.Message, CStr(ApConstant.User_Quit_Error_Number), CompareMethod.Text) Then
        ApConfigBasic.ShowMsg(ex.Message, vbOKOnly + vbInformation, m_caption, False, -1)
      End If
    Finally
    End Try

  End Sub

  'copied 2/27/2008 then modified for BrinoDor 3.0
  'modification: use ApLayers instead of ApLayer for wrapper function
  Private Sub CentroidElevationWp(Optional ByVal silent As Integer = 0)
    Dim apLayers As ApFramework9.ApLayers
    Dim dcLayers As ApFramework9.dCollection
    Dim eError As ApplicationException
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
    Dim sMsg As String
    Dim layerSpec() As Object
    Dim dialogSpec() As Object
    Dim lResult As Long
    Dim title As String
    Dim mapName As String
    Dim pUID As UID
    Dim dialogMode As String

    Try
      '*******************************
      'Make sure there is BrinoDor
      If ApConfig.apProgMgr Is Nothing Then
        ApConfigBasic.ShowMsg("ApFramework9 is not loaded, load the framework and try again!", vbOKOnly, "", False, -1)
        Return
      End If

      pUID = New UID
      pUID.Value = "ApUniqueIDMgrExt.UniqueIDMgr"
      ' Each missing prerequisite returns without throwing, so the user gets one notice and
      ' OnClick shows nothing more.
      Dim pUniqueIDMgr As ApUniqueIDMgrExt.UniqueIDMgr = ApConfig.Editor.FindExtension(pUID)
      '*****  Check the name of extension
      If pUniqueIDMgr Is Nothing Then
        ApConfigBasic.ShowMsg("UniqueIDMgrExt is not found, load the extension and try again!", vbOKOnly, "", False, -1)
        Return
      End If
      '**********************************

      '*** updated the layer names 2/26/2008
      layerTags = "RawDEM,Centroid"
      ' These lists are parallel: position 1 of each describes the layer tagged RawDEM and
      ' position 2 the layer tagged Centroid, so an added layer needs an entry in every list.
      inputFlags = "1,1"
      creationTypes = "0,0"
      layerTypes = "1,0"
      geometryTypes = "7,1"
      featureTypes = "1,1"

      layerFilter = ""  'June 26, 2008

      defaultNames = "RawDEM,Centroid"

      layerCaptions = "RawDEM,Centroid"
      layerNames = "RawDEM,Centroid"

      ' The wrapper reads this array by position, so the element order must not change.
      layerSpec = New Object() {layerTags, inputFlags, creationTypes, layerTypes, geometryTypes, _
                              featureTypes, layerFilter, _
                              defaultNames, layerCaptions, layerNames}

      title = "Centroid Elevation Computation"
      mapName = ApConfig.apProgMgr.GetElementName(ApConfig.apProgMgr.pMxDoc.FocusMap)
      dialogMode = 1
      dialogSpec = New Object() {title, ApConfigBasic.getAppPath & ApConfig.helpFileName & _
                              "::/BrinoDor4.2.htm#" & _
                              Replace(Trim(m_helpTopic), " ", "_"), _
                              "", dialogMode, mapName, _
                              ApConfig.configNodeName()}
      '***********************************************************

      '*** unique integer IDS for some layers
      Dim fieldSpecs As New Collection

      '** layerID, Orientation flag1,comparison methodflag 2, fields1 2, field2 2, Field1 type, Field2 Type,field3,field3 name,field3 type
      With fieldSpecs
        ' The ELEVATION tag named here is the one CentroidElevationWk looks up on the Centroid
        ' layer, so the two tags must match.
        .Add("Centroid,ELEVATION, 0, 3, 12, 2, 1, Elevation, Elevation, Elevation")  '**2=tagname, 3=tagname
      End With

      ' Per its use below, element 0 holds the chosen layers and element 1 an error object when no
      ' layers came back.
      dcLayers = m_hmsFunctions.GetApLayersByWrapper(ApConfig.apProgMgr, layerSpec, dialogSpec, fieldSpecs)

      If dcLayers Is Nothing Then
        sMsg = "Problem with input themes.  Operation cancelled!"
        eError = New ApplicationException(sMsg)
        Throw eError
      End If

      '*** Check outputs
      apLayers = dcLayers.GetValue(0)

      ' If both elements are Nothing, nothing is shown and the run simply ends.
      If (apLayers Is Nothing) Then
        '*** Try output 1
        Dim apErr As ApFramework9.ApError
        apErr = dcLayers.GetValue(1)
        If (apErr IsNot Nothing) Then
          sMsg = "Problem with input themes.  Operation cancelled!"

          ' A user quit ends quietly; any other error is thrown with its text prefixed and is
          ' shown by the catch below.
          If apErr.Number <> ApConstant.User_Quit_Error_Number Then
            sMsg = apErr.toString & " " & sMsg
            eError = New ApplicationException(sMsg)
            Throw eError
          Else
            Return
          End If
        End If
      Else
        If apLayers.Count = 0 Then
          sMsg = "Problem with input layers,Operation cancelled!"
          eError = New ApplicationException(sMsg)
          Throw eError
        End If

        '*** Process the layer
        lResult = CentroidElevationWk(apLayers, title)

        ' Only a user quit suppresses the result message; OnClick always passes silent as 0, so
        ' otherwise a success or failure notice follows.
        If lResult = ApConstant.User_Quit_Error_Number Then
          '*** do nothing
        Else
          If silent = 0 Then
            If lResult = 0 Then
              ApConfigBasic.ShowMsg("Centroid elevation computation is completed!", vbOKOnly + vbInformation, title, False, -1)
            Else
              ApConfigBasic.ShowMsg("Error occurred while centroid elevation computation!", vbOKOnly + vbInformation, title, False, -1)
            End If
          End If
        End If


      End If '***** check outputs
    Catch ex As Exception
      ' Every exception raised above ends here, so none reaches the catch in OnClick.
      ApConfigBasic.ShowMsg(ex.Message, vbOKOnly + vbInformation, "CentroidElevationWp", False, -1)
    End Try

  End Sub

  'assign the grid value to the centroid elevation attribute
  'copied :034/20/2008
  Private Function CentroidElevationWk(ByVal apLayers As ApFramework9.ApLayers, _
                                     ByVal title As String) As Long
    Dim sErr As String
    Dim eError As ApplicationException
    Dim pFeatureLayer As IFeatureLayer
    Dim pFeatureClass As IFeatureClass
    Dim pFeatureCursor As IFeatureCursor
    Dim pFeature As IFeature
    Dim apMask As ApFramework9.ApLayer
    Dim apThemes As ApFramework9.ApLayer
    Dim pIdentify As IIdentify
    Dim pIdentifyObjects As IArray
    Dim apField As ApFramework9.ApField
    Dim pRasterLayer As IRasterLayer
    Dim pGeoDataset As IGeoDataset
    Dim dMapUnit As Double
    Dim dDemUnit As Double
    Dim dElevFactor As Double
    Dim dElev As Double
    Dim pRasterIdentifyObj As IRasterIdentifyObj
    Dim dataset As IDataset
    Dim workspace As IWorkspace
    Dim editStarted As Boolean

    Try
      '*****  get the layer and field
      apMask = apLayers.GetApLayerByTagName("Centroid")
      pFeatureLayer = apMask.pLayer
      pFeatureClass = pFeatureLayer.FeatureClass
      ' Refreshes the stored field indexes against this feature class, which gives apField.index a
      ' valid column for the write below.
      apMask.Fields.UpdateFieldsIndex(pFeatureClass)
      '****************************************

      '*****  Get the layer tagged Rawdem
      apThemes = apLayers.GetApLayerByTagName("RawDEM")
      pRasterLayer = apThemes.pLayer
      pGeoDataset = pRasterLayer.Raster

      apField = apMask.Fields.GetApFieldByTagName("ELEVATION")
      pIdentify = pRasterLayer

      ' dMapUnit and dDemUnit are filled by reference; any non-empty return string is treated as
      ' failure and stops before editing begins.
      sErr = m_hmsFunctions.ReturnMetersPerUnit(pGeoDataset, m_map, dMapUnit, dDemUnit, True)

      If sErr <> "" Then
        eError = New ApplicationException(sErr)
        Throw eError
      End If

      '*** Get the ratio in meter
      dElevFactor = dDemUnit / dMapUnit

      '*** for each centroid, find the raster cell value and store it
      pFeatureCursor = pFeatureClass.Search(Nothing, False)
      pFeature = pFeatureCursor.NextFeature

      '*** ENABLE EDITOR
      dataset = pFeatureClass
      workspace = dataset.Workspace
      ' Registration is tried before StartEditing so the session opens on the dataset in its final
      ' state.
      m_utilsGen.Try2RegisterAsVersioned(dataset, True)
      ApConfig.Editor.StartEditing(workspace)
      ' Set only after StartEditing returns, so the catch stops editing only when this call opened
      ' a session.
      editStarted = True
      ApConfig.Editor.StartOperation()

      Do While Not pFeature Is Nothing
        ' Identifies at the point's own location; ShapeCopy hands over a copy, not the feature's
        ' geometry.
        pIdentifyObjects = pIdentify.Identify(pFeature.ShapeCopy)

        If pIdentifyObjects IsNot Nothing Then
          ' Element 0 is taken as the raster's result for the point.
          pRasterIdentifyObj = pIdentifyObjects.Element(0)

          ' When identify returns nothing or NoData, the centroid keeps its elevation.
          If pRasterIdentifyObj.MapTip <> "NoData" Then
            ' The map tip is text, so a value CDbl cannot parse throws, and the catch then
            ' discards every elevation written so far.
            dElev = CDbl(pRasterIdentifyObj.MapTip)
            ' This scales the cell value by dElevFactor = dDemUnit / dMapUnit. For example, a
            ' dDemUnit of 0.3048 and a dMapUnit of 1 give 0.3048, so a cell value of 100 becomes 30.48.
            dElev = dElev * dElevFactor
            pFeature.Value(apField.index) = dElev  'get the elevation value
            pFeature.Store()
          End If
        End If

        '*** Next point
        pFeature = pFeatureCursor.NextFeature
      Loop
      '****** Release
      If Not pFeatureCursor Is Nothing Then
        ReleaseComObject(pFeatureCursor)
        pFeatureCursor = Nothing
      End If
      ' All stores form one operation, so a single undo reverts the whole run; StopEditing(True)
      ' saves it.
      ApConfig.Editor.StopOperation("")
      ApConfig.Editor.StopEditing(True)
      CentroidElevationWk = 0
      Exit Function
    Catch ex As Exception
      ' StopEditing(False) discards every store made so far, so a failure partway through leaves
      ' the centroid layer unchanged. A session the user had open before the run stays open.
      If editStarted AndAlso ApConfig.Editor.EditState = esriEditState.esriStateEditing Then
        ApConfig.Editor.StopOperation("")
        ApConfig.Editor.StopEditing(False)
      End If

      If StrComp(ex.Message, CStr(ApConstant.User_Quit_Error_Number), CompareMethod.Text) Then
        ApConfigBasic.ShowMsg(ex.Message, vbOKOnly + vbInformation, title, False, -1)
      End If
      ' The wrapper treats this number as an error and adds its own failure notice after the
      ' message shown here.
      CentroidElevationWk = ApConstant.Forced_BY_EXCEPTION_Error_Number
      Exit Function
    Finally
      ' Runs on both paths; because the success path already set the cursor to Nothing, it is not
      ' released twice.
      If Not pFeatureCursor Is Nothing Then
        ReleaseComObject(pFeatureCursor)
        pFeatureCursor = Nothing
      End If
    End Try

  End Function
End Class
