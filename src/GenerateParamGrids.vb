' Implements an ArcMap command that fills a curve-number field on a soil and land-use polygon
' layer and then turns that field into a raster grid. OnClick checks that the document is saved,
' sets the layer and field tags, and calls GenerateparamGridsWp. That method collects the
' HydroDEM, polygon, lookup and output-grid layers through the framework's layer dialog, then
' hands them to GenerateparamGridsWk. GenerateparamGridsWk loads the lookup table into memory and
' writes a weighted value into each selected polygon inside edit sessions saved in batches. It
' then rasterizes the field of every polygon into a GRID and adds it to the map. The m_param* tags
' set in OnClick are shared by both methods and must match the tag strings in the layer and field
' specs.
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.esriSystem
Imports System.Runtime.InteropServices
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Display
Imports ESRI.ArcGIS.Catalog
Imports ESRI.ArcGIS.CatalogUI
Imports ESRI.ArcGIS.Utility
Imports ESRI.ArcGIS.Utility.CATIDs
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.GeoDatabaseUI
Imports ESRI.ArcGIS.GeoAnalyst
Imports ESRI.ArcGIS.SpatialAnalyst

<ComClass("35BE64BD-C085-48A6-BD40-F6ADC79EB348", "8C298100-FA1B-4D73-9A59-ACEEF6532CF0", "F392530D-3D40-4E39-9B88-C5D4BE449F76")> _
Public Class GenerateParamGrids
    Inherits ESRI.ArcGIS.Utility.BaseClasses.BaseCommand

    ''' <summary>
    ''' These three ids repeat the ComClass attribute values and must change together with them.
    ''' </summary>
    Public Const ClassId As String = "35BE64BD-C085-48A6-BD40-F6ADC79EB348"
    Public Const InterfaceId As String = "8C298100-FA1B-4D73-9A59-ACEEF6532CF0"
    Public Const EventsId As String = "F392530D-3D40-4E39-9B88-C5D4BE449F76"

    Private m_app As IApplication
    Private m_doc As IMxDocument
    Private m_map As IMap
    Private m_activeview As IActiveView
    Private m_hmsConfig As HMSConfig
    Private m_mousecursor As IMouseCursor
    Private m_hmsFunctions As New HMSFunctions
    Private m_helpTopic As String
    Private m_utilsGen As New ApFramework9.ApUtilsGen
    Private m_paramField As String
    Private m_paramPolygon As String
    Private m_paramLookup As String
    Private m_paramGrid As String
    Private m_lookupParam As String

#Region "COM Registration Function(s)"
    ''' <summary>
    ''' Registers the class in the ArcMap commands category so the command can be placed in the
    ''' ArcMap interface.
    ''' </summary>
    <ComRegisterFunction()> _
    Public Shared Sub Reg(ByVal regKey As String)
        ' Required for ArcGIS Component Category Registrar support
        MxCommands.Register(regKey)
    End Sub

    <ComUnregisterFunction()> _
    Public Shared Sub Unreg(ByVal regKey As String)
        ' Required for ArcGIS Component Category Registrar support
        MxCommands.Unregister(regKey)
    End Sub
#End Region

    ''' <summary>
    ''' Only sets the captions and the command name; all ArcMap objects are bound later in OnCreate
    ''' and OnClick.
    ''' </summary>
    Public Sub New()
        MyBase.New()
        Try
            m_caption = "Generate CN Grid" 'localizable text 
            m_category = "GeoHMS9" 'localizable text 
            m_message = "Generate CN Grid" 'localizable text 
            m_toolTip = "Generate CN Grid" 'localizable text
            m_name = "Generate CN Grid"   'unique id, non-localizable (e.g. "MyCategory_MyCommand")

        Catch ex As Exception
            MsgBox("ApCommand construction failure: " & ex.Message, MsgBoxStyle.Exclamation Or MsgBoxStyle.OkOnly, "Warning")
        End Try
    End Sub

    Public Overrides Sub OnCreate(ByVal hook As Object)
        ' Create member variables
        Try
            ' The hook is kept as the ArcMap application; OnClick reads the document and the
            ' status bar from it.
            m_app = hook
            m_hmsConfig = New HMSConfig(m_app, True, "hms")
            m_helpFile = ApConfig.helpFileName
            m_helpTopic = ApConfig.apProgMgr.GetFunctionParam(ApConfig.configNodeName, "GenerateCNLayer", ApConfig.apProgMgr.GetResString(ApFramework9.ApKeyConstants.cApKeyWordParam), "")
            m_helpTopic = IIf(m_helpTopic = "", m_caption, m_helpTopic)

            m_helpTopic = "Curve Number Grids"

        Catch ex As Exception
            ApConfigBasic.ShowMsg("ApCommand creation failure: " & ex.Message, MsgBoxStyle.Exclamation Or MsgBoxStyle.OkOnly, "Warning")
        End Try
    End Sub

    Public Overrides Sub OnClick()

        ' Save Check For ApUtils    
        Dim success As Boolean
        Try
            Try

                ' If the user does not save the document, the command stops here and touches no
                ' data.
                success = ApConfig.apProgMgr.pUtils.IsDocumentSaved(m_app, "Please save the ArcMap document before continuing.", m_toolTip, False)
                If Not success Then Exit Sub

                m_doc = m_app.Document
                m_map = m_doc.FocusMap
                ' The focus map object also serves as the active view, which GenerateparamGridsWk
                ' refreshes in its Finally block.
                m_activeview = m_map

                m_mousecursor = New MouseCursor
                m_mousecursor.SetCursor(2)

                ' These names act both as layer tags and as field tags. They must match the tags
                ' in the fieldSpecs entries and the lookups in GenerateparamGridsWk.
                m_paramField = "CN"
                m_paramPolygon = "SoilLUPoly"
                m_paramLookup = "CNLookup"
                m_paramGrid = "CNGrid"
                ' The field tag doubles as the name shown in the result messages, giving text such
                ' as "CN grid computation is successfully completed!".
                m_lookupParam = m_paramField
                GenerateparamGridsWp(0)

            Catch ex As Exception
                ' A user quit arrives as an exception whose message is the quit error number in
                ' text form, and it ends the command without a message box.
                If StrComp(ex.Message, CStr(ApConstant.User_Quit_Error_Number), CompareMethod.Text) <> 0 Then
                    MsgBox(ex.Message, MsgBoxStyle.Information Or MsgBoxStyle.OkOnly, m_caption)
                End If
            Finally

            End Try
        Catch ex As Exception
            ApConfigBasic.ShowMsg("ApCommand activation failure: " & ex.Message, MsgBoxStyle.Exclamation Or MsgBoxStyle.OkOnly, "Warning")
        End Try

    End Sub

    Public Overrides ReadOnly Property Enabled() As Boolean
        Get
            ' Always enabled, so the saved-document, framework and extension checks happen on
            ' click instead.
            Return True
        End Get
    End Property

    ''' <summary>
    ''' A silent value of 0 shows the result message; any other value suppresses it. Errors are
    ''' caught here and shown in a message box under this method's name, so they do not reach
    ''' OnClick.
    ''' </summary>
    Private Sub GenerateparamGridsWp(ByVal silent As Integer)

        Dim dcLayers As ApFramework9.dCollection
        Dim lResults As Long
        Dim apGLayer As ApFramework9.ApLayers
        Dim sMsg As String
        Dim eMsg As ApplicationException

        Try

            If ApConfig.apProgMgr Is Nothing Then
                MsgBox("ApFramework9 is not loaded, load the framework and try again!")
                Exit Sub
            End If

            'Get the unique Id manager extension
            Dim lobjUIDExtension As IUID = New UID
            lobjUIDExtension.Value = "ApUniqueIDMgrExt.UniqueIDMgr"

            ' The edit sessions in GenerateparamGridsWk also go through ApConfig.Editor; without
            ' the unique-id manager extension the run stops before any layer is chosen.
            Dim uidMgr As ApUniqueIDMgrExt.UniqueIDMgr = ApConfig.Editor.FindExtension(lobjUIDExtension)
            If uidMgr Is Nothing Then
                MsgBox("UniqueIDMgrExt is not found, load the extension and try again!")
                Exit Sub
            End If

            'some initialization
            Dim layerTags As String = "HydroDEM," + Me.m_paramPolygon + "," + Me.m_paramLookup + "," + Me.m_paramGrid
            ' Each of these lists has one comma-separated entry per tag in layerTags, in the same
            ' order. Adding or removing a layer means changing every list. The fourth entry, the
            ' output grid, is the only one that differs in inputFlags and creationTypes.
            Dim inputFlags As String = "1,1,1,0"
            Dim creationTypes As String = "0,0,0,1"
            Dim layerTypes As String = "1,0,10,1"
            Dim geometryTypes As String = "7,4,7,7"
            Dim featureTypes As String = "1,1,1,1"
            Dim layerFilter As String = ""

            Dim defaultNames As String = ""
            Dim layerCaptions As String = ""
            Dim layerNames As String = ""

            Dim layerSpec() As Object = New Object(9) {layerTags, inputFlags, creationTypes, _
                     layerTypes, geometryTypes, featureTypes, layerFilter, defaultNames, layerCaptions, layerNames}
            Dim taskName As String = m_caption
            Dim crntMapName As String = ApConfig.apProgMgr.GetElementName(ApConfig.apProgMgr.pMxDoc.FocusMap)
            Dim dialogMode As String = CStr(1)

            ' The help topic is fixed in OnCreate, so the help link ends in "#Curve_Number_Grids"
            ' once its spaces become underscores.
            Dim dialogSpec() As Object = {taskName, _
                                             (ApConfigBasic.getAppPath() & ApConfig.helpFileName & "::/BrinoDor4.2.htm#" & _
                                             Replace(Trim(m_helpTopic), " ", "_")), "", _
                                             dialogMode, crntMapName, ApConfig.configNodeName}

            'select the layers and their parameters
            Dim fieldSpecs As New Collection
            ' Each entry starts with the layer tag and the field tag, which GenerateparamGridsWk
            ' later looks up by name. The CN entry is the only polygon field with 0 in the third
            ' position.
            fieldSpecs.Add(Me.m_paramPolygon & ",LANDUSE, 1, 3, 12, 2, 1, " & _
                                     "LandUse, LandUse, LandUse")
            fieldSpecs.Add(Me.m_paramPolygon & ",PCTA, 1, 3, 12, 2, 1, " & _
                                     "PctA, PctA, PctA")
            fieldSpecs.Add(Me.m_paramPolygon & ",PCTB, 1, 3, 12, 2, 1, " & _
                                     "PctB, PctB, PctB")
            fieldSpecs.Add(Me.m_paramPolygon & ",PCTC, 1, 3, 12, 2, 1, " & _
                                        "PctC, PctC, PctC")
            fieldSpecs.Add(Me.m_paramPolygon & ",PCTD, 1, 3, 12, 2, 1, " & _
                        "PctD, PctD, PctD")
            fieldSpecs.Add(Me.m_paramPolygon & "," & Me.m_paramField & ", 0, 3, 12, 2, 1, " & _
             Me.m_paramField & "," & Me.m_paramField & ", " & Me.m_paramField)
            fieldSpecs.Add(Me.m_paramLookup & ",A, 1, 3, 12, 2, 1, " & _
                        "A, A, A")
            fieldSpecs.Add(Me.m_paramLookup & ",B, 1, 3, 12, 2, 1, " & _
           "B, B, B")
            fieldSpecs.Add(Me.m_paramLookup & ",C, 1, 3, 12, 2, 1, " & _
          "C, C, C")
            fieldSpecs.Add(Me.m_paramLookup & ",D, 1, 3, 12, 2, 1, " & _
             "D, D, D")

            fieldSpecs.Add(Me.m_paramLookup & ",LUVALUE, 1, 3, 12, 2, 1, " & _
         "Value, Value, Value")


            ' The result is keyed by text: "0" holds the chosen layers and "1" holds an error when
            ' no layers came back.
            dcLayers = Me.m_hmsFunctions.GetApLayersByWrapper(ApConfig.apProgMgr, layerSpec, dialogSpec, fieldSpecs)

            If dcLayers Is Nothing Then
                sMsg = "Problem with input themes.  Operation cancelled!"
                eMsg = New ApplicationException(sMsg)
                Throw eMsg
            End If


            ' If both "0" and "1" are empty, the method ends without a message.
            apGLayer = dcLayers.GetValue(CStr(0))
            If apGLayer Is Nothing Then
                Dim apError As ApFramework9.ApError
                apError = dcLayers.GetValue(CStr(1))
                If Not apError Is Nothing Then
                    sMsg = "Problem with input themes.  Operation cancelled!"
                    If apError.Number <> ApConstant.User_Quit_Error_Number Then
                        sMsg = apError.toString() & " " & sMsg
                        eMsg = New ApplicationException(sMsg)
                        Throw eMsg
                    Else
                        Exit Sub
                    End If
                End If
            Else
                ' check for layers
                If apGLayer.Count = 0 Then
                    sMsg = "Problem with input layers,Operation cancelled!"
                    eMsg = New ApplicationException(sMsg)
                    Throw eMsg
                End If

                ' GenerateparamGridsWk rethrows its own errors, so a failure skips the messages
                ' below and reaches the Catch at the end of this method.
                lResults = Me.GenerateparamGridsWk(apGLayer, taskName)

                If lResults <> ApConstant.User_Quit_Error_Number And silent = 0 Then
                    If lResults = 0 Then
                        MsgBox(Me.m_lookupParam & " grid computation is successfully completed!", _
                               MsgBoxStyle.OkOnly + MsgBoxStyle.Information, taskName)

                    Else
                        MsgBox("Error occurred while " & Me.m_lookupParam & " grid computation!", _
                        MsgBoxStyle.OkOnly + MsgBoxStyle.Information, taskName)

                    End If
                End If


            End If

        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Information Or MsgBoxStyle.OkOnly, "GenerateparamGridsWp")
        End Try

    End Sub

    ''' <summary>
    ''' Returns 0 once the CN edits are saved. Any failure rolls back the open batch and rethrows.
    ''' Steps must stay in this order: field indexes, lookup load, edits, final save, then
    ''' rasterization.
    ''' </summary>
    Function GenerateparamGridsWk(ByVal apLayers As ApFramework9.ApLayers, ByVal title As String) _
    As Long

        Dim iCnt As Long
        Dim paramGridCN As ApFramework9.ApLayer

        Dim paramField As Long
        Dim pctAField As Long
        Dim pctBField As Long
        Dim pctCField As Long
        Dim pctDField As Long
        Dim luField As Long
        Dim paramValue As Double
        Dim lookupA As Long
        Dim lookupB As Long
        Dim lookupC As Long
        Dim lookupD As Long
        Dim lookupParamValue As Long

        Dim lResults As Long
        Dim pStepProgressor As IStepProgressor
        Dim eMsg As ApplicationException
        Dim apPolyLayer As ApFramework9.ApLayer
        Dim paramPolyTable As IFeatureClass
        Dim apLayrLookup As ApFramework9.ApLayer
        Dim paraLookupTable As ITable
        Dim pTabCur As ICursor
        Dim demLayer As ApFramework9.ApLayer
        Dim demRasLayer As IRasterLayer
        Dim demGeoData As IGeoDataset
        Dim pFeatCur As IFeatureCursor
        Dim pFeat As IFeature
        Dim paramValues As Hashtable
        Dim pFeatCount As Long
        Dim lyrsSelSet As ISelectionSet
        Dim envelope As IEnvelope
        Dim sMessage As String
        Dim rasWorkspace As IWorkspace
        Dim rasFeatureClassDes As IFeatureClassDescriptor
        Dim convOp As IConversionOp
        Dim sBar As IStatusBar
        Dim row As IRow
        Dim count As Long
        Dim parameterValue As Object
        Dim paramValue2 As Hashtable
        Dim paraA As Double
        Dim paraB As Double
        Dim paraC As Double
        Dim paraD As Double

        Dim outRasterDataset As IRasterDataset
        Dim trkCan As ITrackCancel
        Dim workspace As IWorkspace
        Dim pDataset As IDataset
        Dim rasAnalysisEnv As IRasterAnalysisEnvironment
        Dim pFeatureLayer As IFeatureLayer
        Dim value1 As Double
        Dim value2 As Double
        Dim value3 As Double
        Dim value4 As Double
        Dim totalValue As Double
        Dim ra As IRaster
        Dim editStarted As Boolean

        Try

            'set the polygon layer
            apPolyLayer = apLayers.GetApLayerByTagName(m_paramPolygon)
            pFeatureLayer = apPolyLayer.pLayer
            paramPolyTable = pFeatureLayer.FeatureClass
            ' Field indexes are refreshed against the actual feature class before the .index reads
            ' below, so they point at the current column positions.
            apPolyLayer.Fields.UpdateFieldsIndex(paramPolyTable)

            'set the lookup table
            apLayrLookup = apLayers.GetApLayerByTagName(m_paramLookup)
            paraLookupTable = apLayrLookup.pTable
            apLayrLookup.Fields.UpdateFieldsIndex2(paraLookupTable)


            ' set the HydroDEM theme
            demLayer = apLayers.GetApLayerByTagName("HydroDEM")
            ' The tagged layers are assigned to typed interfaces, so a layer of the wrong kind
            ' fails here.
            demRasLayer = demLayer.pLayer
            demGeoData = demRasLayer.Raster

            ' Only the output grid's name and target location are used, when the raster is
            ' written.
            paramGridCN = apLayers.GetApLayerByTagName(m_paramGrid)

            pctAField = apPolyLayer.Fields.GetApFieldByTagName("PCTA").index
            pctBField = apPolyLayer.Fields.GetApFieldByTagName("PCTB").index
            pctCField = apPolyLayer.Fields.GetApFieldByTagName("PCTC").index
            pctDField = apPolyLayer.Fields.GetApFieldByTagName("PCTD").index
            luField = apPolyLayer.Fields.GetApFieldByTagName("LANDUSE").index
            paramField = apPolyLayer.Fields.GetApFieldByTagName(Me.m_paramField).index


            lookupParamValue = apLayrLookup.Fields.GetApFieldByTagName("LUVALUE").index

            'get the lookup values from the table
            lookupA = apLayrLookup.Fields.GetApFieldByTagName("A").index
            lookupB = apLayrLookup.Fields.GetApFieldByTagName("B").index
            lookupC = apLayrLookup.Fields.GetApFieldByTagName("C").index
            lookupD = apLayrLookup.Fields.GetApFieldByTagName("D").index


            paramValues = New Hashtable
            ' Reads every lookup row into memory so each polygon needs no table query. Recycling
            ' is off, so each row is a separate object.
            pTabCur = paraLookupTable.Search(Nothing, False)
            row = pTabCur.NextRow
            m_mousecursor.SetCursor(2)

            While Not row Is Nothing

                ' A fresh table per row holds the four soil-group values, keyed "A" to "D" for the
                ' loop below.
                Dim paramValue1 As New Hashtable
                paramValue1.Add("A", row.Value(lookupA))
                paramValue1.Add("B", row.Value(lookupB))
                paramValue1.Add("C", row.Value(lookupC))
                paramValue1.Add("D", row.Value(lookupD))

                parameterValue = row.Value(lookupParamValue)
                ' Rows with a null LUVALUE are skipped. A repeated LUVALUE makes Hashtable.Add
                ' throw, which ends the run before any edit starts.
                If Not IsDBNull(parameterValue) Then
                    ' The key is the text form of LUVALUE. Polygons match on the text form of
                    ' LANDUSE, so both must render the same way; the match is case-sensitive.
                    Dim value As String = CType(parameterValue, String)
                    paramValues.Add(value, paramValue1)
                End If

                row = pTabCur.NextRow
            End While

            ReleaseComObject(pTabCur)
            pTabCur = Nothing

            pDataset = paramPolyTable
            ' This workspace hosts the edit sessions and is also passed to the Select call before
            ' rasterizing.
            workspace = pDataset.Workspace
            Me.m_utilsGen.Try2RegisterAsVersioned(pDataset, True)

            ' All CN writes happen inside an edit session, so the catch block can discard the
            ' unsaved part. The feature cursor is opened inside it, so the stores belong to it.
            ApConfig.Editor.StartEditing(workspace)
            editStarted = True
            ApConfig.Editor.StartOperation()

            ' Supplies the feature cursor and count used below; any non-zero result is treated as
            ' failure and aborts the open edit session.
            lResults = Me.m_hmsFunctions.GetSelectionFeatureLayer(pFeatureLayer, _
                                                                  pFeatCur, _
                                                                  pFeatCount, _
                                                                  Nothing, _
                                                                  False)

            If lResults <> 0 Then
                sMessage = "Could not get the selection set for " & apPolyLayer.Name & _
                            ",Operation cancelled!"
                eMsg = New ApplicationException(sMessage)
                Throw eMsg
            End If


            sBar = m_app.StatusBar
            pStepProgressor = sBar.ProgressBar
            pStepProgressor.Show()

            ' With one feature or none, the progress bar is shown but never ranged or stepped.
            If pFeatCount > 1 Then
                pStepProgressor.MaxRange = pFeatCount
                pStepProgressor.MinRange = 0
                pStepProgressor.Message = "Computing Curve Number.."
                pStepProgressor.StepValue = 1
                pStepProgressor.Position = 0
            End If


            m_mousecursor.SetCursor(2)
            m_app.StatusBar.Message(0) = "Computing Curve Number.."

            pFeat = pFeatCur.NextFeature()

            iCnt = 0
            trkCan = New CancelTracker

            m_mousecursor.SetCursor(2)
            While Not (pFeat Is Nothing)


                ' iCnt feeds the progress message and never resets. count tracks the current edit
                ' batch and goes back to 0 after each save.
                iCnt = iCnt + 1
                count = count + 1

                ' Checked once per feature, before that feature is read, so a cancel discards only
                ' the unsaved batch.
                If Not trkCan.Continue Then
                    sMessage = "Operation cancelled by the user!"
                    eMsg = New ApplicationException(sMessage)
                    Throw eMsg
                End If

                ' Polygons with a null land use, or a land use missing from the lookup, are left
                ' unchanged.
                parameterValue = pFeat.Value(luField)
                If Not IsDBNull(parameterValue) Then

                    Dim luis As String = CType(parameterValue, String)
                    If paramValues.ContainsKey(luis) = True Then

                        paramValue2 = paramValues.Item(luis)
                        ' A null soil-group value in a matched lookup row cannot be converted to
                        ' Double. The exception aborts the run and discards the current batch.
                        paraA = CType(paramValue2.Item("A"), Double)
                        paraB = CType(paramValue2.Item("B"), Double)
                        paraC = CType(paramValue2.Item("C"), Double)
                        paraD = CType(paramValue2.Item("D"), Double)


                        'get the paramValue
                        value1 = CType(pFeat.Value(pctAField), Double)
                        value2 = CType(pFeat.Value(pctBField), Double)
                        value3 = CType(pFeat.Value(pctCField), Double)
                        value4 = CType(pFeat.Value(pctDField), Double)
                        totalValue = value1 + value2 + value3 + value4
                        ' Weighted mean of the lookup values by soil-group share. The shares need
                        ' not add up to 100 because the sum is divided out. For example, PctA 50,
                        ' PctB 50, A 60, B 70 gives (50*60 + 50*70)/100 = 65. A feature whose four
                        ' shares are all 0 has no weighted value and keeps its current CN value.
                        If totalValue <> 0 Then
                            paramValue = ((value1 * paraA + value2 * paraB + value3 * paraC + value4 * paraD) / totalValue)

                            'set the CN field with its CN value
                            pFeat.Value(paramField) = paramValue
                            pFeat.Store()
                        End If

                    End If

                End If

                pFeat = pFeatCur.NextFeature()

                ' The step runs after every feature, including skipped ones, so the bar tracks
                ' features read, not values written.
                If pFeatCount > 1 Then
                    pStepProgressor.Step()
                    pStepProgressor.Message = "Computing paramater: " & Me.m_lookupParam & " " & _
                    iCnt & ".. Hit Esc to Cancel"
                End If

                ' Saves and reopens the edit session every 4999 features so no single session
                ' grows too large. For example, 12000 features are saved after 4999, after 9998,
                ' and at the end.
                If count = 4999 Then
                    ApConfig.Editor.StopOperation("")
                    ApConfig.Editor.StopEditing(True)
                    ApConfig.Editor.StartEditing(workspace)
                    ApConfig.Editor.StartOperation()
                    count = 0
                End If

            End While

            'find the selection and generate the raster
            ApConfig.Editor.StopOperation("")
            ApConfig.Editor.StopEditing(True)
            ' The return value is set once the last batch is saved. A failure during rasterization
            ' still rethrows, but the CN values stay written.
            GenerateparamGridsWk = 0

            ReleaseComObject(pFeatCur)
            pFeatCur = Nothing

            ' With no query filter, this selects every feature in the class, not just the user's
            ' selection. The grid therefore covers all polygons and their current CN values.
            lyrsSelSet = paramPolyTable.Select(Nothing, _
                                               esriSelectionType.esriSelectionTypeIDSet, _
                                               esriSelectionOption.esriSelectionOptionNormal, _
                                               workspace)

            ' The analysis environment comes from the HydroDEM raster; the grid is rasterized
            ' within it.
            rasAnalysisEnv = Me.m_utilsGen.SetAnalysisEnvironment(demGeoData, envelope)


            'open a raster workspace
            rasWorkspace = Me.m_utilsGen.OpenRasterWorkspace(paramGridCN.TargetLocation & "\" & _
                                                           paramGridCN.TargetDatasets)

            m_mousecursor.SetCursor(2)

            'create a raster from the feature layer
            convOp = New RasterConversionOp
            rasFeatureClassDes = New FeatureClassDescriptor
            ' Cell values come from the CN field, looked up by the same tag that was written in
            ' the loop.
            rasFeatureClassDes.CreateFromSelectionSet(lyrsSelSet, Nothing, _
                                                      apPolyLayer.Fields.GetApFieldByTagName(Me.m_paramField).name)

            ' Writes an Esri GRID named after the output layer. If this returns Nothing, no layer
            ' is added and no error is raised.
            outRasterDataset = convOp.ToRasterDataset(rasFeatureClassDes, "GRID", rasWorkspace, paramGridCN.Name)
            If Not outRasterDataset Is Nothing Then
                'get the raster band
                ra = outRasterDataset.CreateDefaultRaster()

                Me.m_utilsGen.AddRasterLayer(m_app, ra, paramGridCN.Name, -1, -1)

            End If


        Catch ex As Exception
            ' Only the edits since the last save are discarded. Batches saved earlier stay in the
            ' data. A session the user had open before this one could start is left as it is.
            If editStarted AndAlso ApConfig.Editor.EditState = ESRI.ArcGIS.Editor.esriEditState.esriStateEditing Then
                ApConfig.Editor.StopOperation("")
                ApConfig.Editor.StopEditing(False)
            End If

            ' This value is never seen, because the rethrow below replaces the return; callers
            ' receive the exception.
            GenerateparamGridsWk = ApConstant.Forced_BY_EXCEPTION_Error_Number
            Throw ex

        Finally
            If Not pStepProgressor Is Nothing Then
                pStepProgressor.Hide()
            End If
            ' A cursor still set here was left by a duplicate lookup value, a cancel or a failure.
            If Not pTabCur Is Nothing Then
                ReleaseComObject(pTabCur)
            End If
            If Not pFeatCur Is Nothing Then
                ReleaseComObject(pFeatCur)
            End If

            ' Runs on success and failure alike, so the map redraws with whatever CN values and
            ' grid now exist.
            Me.m_activeview.Refresh()
        End Try

    End Function


End Class
