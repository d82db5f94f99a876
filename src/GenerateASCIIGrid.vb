' An ArcMap command writes one chosen parameter from a polygon layer of grid cells to an Esri
' ASCII raster text file. OnClick reads the selectable parameters from configuration and lets the
' user pick one. It stores that parameter's field, polygon layer tag and grid-name suffix in
' fields that the later steps read, so it must run before them. The wrapper resolves the polygon
' layer and its cell fields through the framework's layer dialog and turns failures into messages.
' The worker gathers the distinct cell X and Y indices, then writes the header and one row per Y
' index. Each value is the area-weighted average of the features that share that cell's indices.
Imports ESRI.ArcGIS.Catalog
Imports ESRI.ArcGIS.CatalogUI
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.SystemUI
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.SpatialAnalyst
Imports ESRI.ArcGIS.DataSourcesRaster
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.DataSourcesGDB
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Display
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Utility.CATIDs
Imports System.IO
Imports System.Windows.Forms
Imports System.Runtime.InteropServices
Imports System.Collections
Imports ESRI.ArcGIS.Utility.BaseClasses
Imports Microsoft.VisualBasic
Imports ApHydro

<ComClass(GenerateASCIIGrid.ClassId, GenerateASCIIGrid.InterfaceId, GenerateASCIIGrid.EventsId)> _
 Public NotInheritable Class GenerateASCIIGrid
    Inherits BaseCommand

#Region "COM Registration Function(s)"
    ''' <summary>
    ''' Runs when the assembly is registered for COM and adds the class to the ArcMap command
    ''' category, so the command can be placed on a toolbar.
    ''' </summary>
    <ComRegisterFunction()> _
    Public Shared Sub Reg(ByVal regKey As String)
        MxCommands.Register(regKey)
    End Sub

    ''' <summary>
    ''' Reverses the registration done in Reg when the assembly is unregistered.
    ''' </summary>
    <ComUnregisterFunction()> _
    Public Shared Sub Unreg(ByVal regKey As String)
        MxCommands.Unregister(regKey)
    End Sub
#End Region

    Public Const ClassId As String = "F3086C84-EA8D-4B92-9B83-2B1076FA52C8"
    Public Const InterfaceId As String = "FA4AA807-1446-4B5F-875B-6971CFA6A9A7"
    Public Const EventsId As String = "79DE8841-88D6-4C35-859D-86C7D4912A06"

    ''' <summary>
    ''' Set in OnCreate from the hook. Later used for the document, the status bar and the progress
    ''' bar.
    ''' </summary>
    Private m_app As IApplication
    Private m_doc As IMxDocument
    Private m_map As IMap
    Private m_activeview As IActiveView
    ''' <summary>
    ''' Built once in OnCreate with the "hms" key.
    ''' </summary>
    Private m_hmsConfig As HMSConfig
    Private m_mousecursor As IMouseCursor
    Private m_hmsFunctions As New HMSFunctions
    Private m_helpTopic As String  'topic ID in help file
    Dim m_utilsGen As ApFramework9.ApUtilsGen = New ApFramework9.ApUtilsGenClass()
    ''' <summary>
    ''' The selection fields hold the three values OnClick takes from the chosen parameter's list.
    ''' The wrapper and the worker rely on them being set before they run.
    ''' </summary>
    Dim m_paramField As String
    Dim m_paramPolygon As String
    Dim m_paramGrid As String
    Dim m_lookupParam As String    'user selected lookup param

    ''' <summary>
    ''' Sets the strings that BaseCommand shows as the command's caption, category, status message,
    ''' tooltip and name. The caption is reused later for dialog titles and the help topic.
    ''' </summary>
    Public Sub New()
        MyBase.New()

        Try
            m_caption = "Generate ASCII Grids"
            m_category = "GeoHMS9"
            m_message = "Generate ASCII Grids"
            m_toolTip = "Generate ASCII Grids"
            m_name = "Generate ASCII Grids"
        Catch ex As Exception
            MsgBox("ApCommand construction failure: " & ex.Message, MsgBoxStyle.Exclamation, "Warning")
        End Try
    End Sub

    ''' <summary>
    ''' The hook passed in by ArcMap is the application object, kept for document, status bar and
    ''' progress access.
    ''' </summary>
    Public Overrides Sub OnCreate(ByVal hook As Object)
        Try
            m_app = hook
            m_hmsConfig = New HMSConfig(m_app, True, "hms")
            m_helpFile = ApConfig.helpFileName
            m_helpTopic = ApConfig.apProgMgr.GetFunctionParam(ApConfig.configNodeName, Me.GetType().Name, ApConfig.apProgMgr.GetResString(ApFramework9.ApKeyConstants.TOOL_NAME))
            ' Falls back to the caption when the configuration returns an empty topic for this
            ' tool.
            m_helpTopic = IIf(m_helpTopic = "", m_caption, m_helpTopic)
        Catch ex As Exception
            ApConfigBasic.ShowMsg("ApCommand creation failure: " & ex.Message, MsgBoxStyle.Exclamation)
        End Try
    End Sub

    ''' <summary>
    ''' Nothing runs until the document has been saved. The check returns False when it has not, and
    ''' the command then exits quietly.
    ''' </summary>
    Public Overrides Sub OnClick()
        Try
            Try
                '--Check that current application config settings ok
                If Not ApConfig.apProgMgr.pUtils.IsDocumentSaved(m_app, "Please save the ArcMap document before continuing.", m_toolTip) Then Exit Sub

                m_doc = m_app.Document
                m_map = m_doc.FocusMap
                ' Assigning the map to an IActiveView works because the focus map object also
                ' implements that interface. The view is refreshed in the worker's Finally block.
                m_activeview = m_map
                m_mousecursor = New MouseCursor
                m_mousecursor.SetCursor(2)

                ' Each child of the configured Parameters node is keyed by its first attribute.
                ' The next three attributes are kept in order as field name, polygon layer tag and
                ' grid-file suffix. A repeated key makes Hashtable.Add throw, and the inner Catch
                ' shows that message.
                Dim paramList As New Hashtable
                Dim paramArrList As ArrayList
                Dim paramItem As MSXML2.IXMLDOMNode
                Dim parameters As MSXML2.IXMLDOMNode
                parameters = ApConfig.apProgMgr.GetFunctionParamNode(ApConfig.configNodeName, "ASCIIGridParameters", "Parameters")
                For i As Integer = 0 To parameters.childNodes.length - 1
                    paramItem = parameters.childNodes.item(i)
                    paramArrList = New ArrayList
                    paramArrList.Add(paramItem.attributes.item(1).text)
                    paramArrList.Add(paramItem.attributes.item(2).text)
                    paramArrList.Add(paramItem.attributes.item(3).text)
                    paramList.Add(paramItem.attributes.item(0).text, paramArrList)
                Next
                ' A selection form left open from an earlier run is closed first, so only one form
                ' is held in the shared holder.
                If Not HMSParamSelectionForms.SelectLookupForm Is Nothing Then HMSParamSelectionForms.SelectLookupForm.Close()
                Dim selectLookupForm As New SelectLookupParam(paramList)
                selectLookupForm.Text = m_caption
                selectLookupForm.Label1.Text = "Select parameter to create ASCII grid"
                ' The topic anchor is the trimmed caption with spaces replaced by underscores,
                ' giving "Generate_ASCII_Grids".
                selectLookupForm.sHelpTopic = "::/GARNEMEX-GeoHMS4.2.htm#" & Replace(Trim(m_caption), " ", "_")
                HMSParamSelectionForms.SelectLookupForm = selectLookupForm
                HMSParamSelectionForms.SelectLookupForm.ShowDialog()
                ' The run ends without a message if the shared form was cleared during the dialog
                ' or the user did not confirm.
                If HMSParamSelectionForms.SelectLookupForm Is Nothing Then Exit Sub
                If HMSParamSelectionForms.SelectLookupForm.bOK = False Then Exit Sub
                m_lookupParam = HMSParamSelectionForms.SelectLookupForm.cboParam.Text
                ' The combo text must match a key built above, because the list is looked up by
                ' that text.
                paramArrList = paramList(m_lookupParam)
                m_paramField = paramArrList(0)
                m_paramPolygon = paramArrList(1)
                m_paramGrid = paramArrList(2)
                GenerateASCIIGridsWp()

            Catch ex As Exception
                ' Exceptions whose message equals the user-quit number, as text, are dropped.
                ' Every other message is shown with the caption as title.
                If StrComp(ex.Message, CStr(ApConstant.User_Quit_Error_Number), CompareMethod.Text) <> 0 Then
                    MsgBox(ex.Message, MsgBoxStyle.Information, m_caption)
                End If
            Finally
            End Try
        Catch ex As Exception
            ApConfigBasic.ShowMsg("ApCommand activation failure: " & ex.Message, MsgBoxStyle.Exclamation)
        End Try


    End Sub
    Public Overrides ReadOnly Property Enabled() As Boolean
        Get
            Return True
        End Get
    End Property
    ''' <summary>
    ''' The silent argument only suppresses the final error box. Messages from exceptions are still
    ''' shown by the Catch at the end.
    ''' </summary>
    Private Sub GenerateASCIIGridsWp(Optional ByVal silent As Integer = 0)
        'Wrapper for GenerateASCIIGridsWk
        Try
            Dim apLayers As ApFramework9.ApLayers
            Dim apColl As ApFramework9.dCollection

            ' Both the framework's program manager and the unique ID extension must be loaded. The
            ' run stops with a message if either is missing.
            If ApConfig.apProgMgr Is Nothing Then 'ApXTension not loaded
                MsgBox("ApFramework9 is not loaded, load the framework and try again!")
                Exit Sub
            End If

            Dim uid As New UID
            uid.Value = "ApUniqueIDMgrExt.UniqueIDMgr"
            Dim uniqueIDMgrExt As ApUniqueIDMgrExt.UniqueIDMgr
            uniqueIDMgrExt = ApConfig.Editor.FindExtension(uid)
            If uniqueIDMgrExt Is Nothing Then 'UniqueIDMgrExt not loaded
                MsgBox("UniqueIDMgrExt is not found, load the extension and try again!")
                Exit Sub
            End If

            'Param Polygon
            Dim layerTags As String = m_paramPolygon
            Dim inputFlags As String = "1"
            Dim creationTypes As String = "0"
            Dim layerTypes As String = "0"
            Dim geometryTypes As String = "4"
            Dim featureTypes As String = "1"
            Dim layerFilter As String = ""
            Dim defaultNames As String = ""
            Dim layerCaptions As String = ""
            Dim layerNames As String = ""
            ' The ten layer settings are passed as strings in the order the framework's layer
            ' dialog reads them. They describe one input polygon layer tagged with the selected
            ' parameter's polygon tag.
            Dim layerSpec(9) As Object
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

            Dim title As String = m_caption
            ' The dialog settings are its title, the full help-file path, the help topic, the
            ' mode, the focus map's name and the configuration node name.
            Dim dialogSpec(5) As Object
            Dim mapName As String = ApConfig.apProgMgr.GetElementName(ApConfig.apProgMgr.pMxDoc.FocusMap)
            Dim dialogMode As String = 1
            dialogSpec(0) = title
            dialogSpec(1) = ApConfigBasic.getAppPath & ApConfig.helpFileName
            dialogSpec(2) = m_helpTopic
            dialogSpec(3) = dialogMode
            dialogSpec(4) = mapName
            dialogSpec(5) = ApConfig.configNodeName

            'Construct Feature Statements here
            Dim fieldSpecs As New Collection
            ' Each field spec names the polygon layer tag and then a field tag. The worker looks
            ' up CELL_Area, CELL_X, CELL_Y and the selected parameter field by these tags.
            fieldSpecs.Add(m_paramPolygon & ",CELL_Area, 1, 3, 12, 2, 1,CELL_Area, CELL_Area, CELL_Area")
            fieldSpecs.Add(m_paramPolygon & ",CELL_X, 1, 3, 12, 2, 1,CELL_X, CELL_X, CELL_X")
            fieldSpecs.Add(m_paramPolygon & ",CELL_Y, 1, 3, 12, 2, 1,CELL_Y, CELL_Y, CELL_Y")
            fieldSpecs.Add(m_paramPolygon & "," & m_paramField & ", 1, 3, 12, 2, 1, " & m_paramField & "," & m_paramField & ", " & m_paramField)

            ' The result is a collection whose item 0 holds the resolved layers and whose item 1
            ' holds an error when no layers came back.
            apColl = m_hmsFunctions.GetApLayersByWrapper(ApConfig.apProgMgr, layerSpec, dialogSpec, fieldSpecs)

            If apColl Is Nothing Then
                Dim errstr As String = "Problem with input themes.  Operation cancelled!"
                Dim err As New ApplicationException(errstr)
                Throw (err)
            End If

            'Check If input layers exists. OK if exists.  If doesn't exists display error msg.
            apLayers = apColl.GetValue(0)
            If apLayers Is Nothing Then
                Dim apError As ApFramework9.ApError
                apError = apColl.GetValue(1)
                ' A user quit reported by the dialog ends the run silently. Any other error is
                ' rethrown with its text and shown by the Catch below. If neither layers nor an
                ' error came back, nothing more happens.
                If Not apError Is Nothing Then
                    Dim errstr As String = "Problem with input themes.  Operation cancelled!"
                    If Not apError.Number = ApConstant.User_Quit_Error_Number Then
                        errstr = apError.toString & " " & errstr
                        Dim err As New ApplicationException(errstr)
                        Throw (err)
                    Else 'Exit Silently  
                        Exit Sub
                    End If
                End If
            Else  '-- layers may either exist or NOT exist but need create
                If apLayers.Count = 0 Then
                    Dim errstr As String = "Problem with input layers,Operation cancelled!"
                    Dim err As New ApplicationException(errstr)
                    Throw (err)
                End If

                Dim lRes As Long
                ' The worker returns 0 on success and the user-quit number when overwriting is
                ' declined. If it throws, the exception reaches this method's Catch instead of
                ' this check.
                lRes = GenerateASCIIGridsWk(apLayers, title)
                If lRes <> ApConstant.User_Quit_Error_Number Then
                    If silent = 0 Then
                        If lRes <> 0 Then MsgBox("Error occurred while " & m_lookupParam & " ascii grid computation!", MsgBoxStyle.Information, title)
                    End If
                End If

            End If

        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Information, "GenerateASCIIGridsWp")
        End Try
    End Sub
    ''' <summary>
    ''' The worker reads the polygon layer twice. A first pass finds the index range, and then one
    ''' attribute query per grid position computes that cell's value. It returns 0 when the cell
    ''' size is missing, because the function value is never set on that path.
    ''' </summary>
    Function GenerateASCIIGridsWk(ByVal apLayers As ApFramework9.ApLayers, ByVal title As String) As Long
        'Process param grid cells
        Dim sCellSize As String
        Dim dCellSize As Double = Nothing
        Dim outStr As String
        Dim currValue As Double
        Dim fs As FileStream = Nothing
        Dim stepProgressor As IStepProgressor = Nothing
        Dim w As StreamWriter = Nothing
        Dim area As IArea 'Declare verbose variable to display in watch window
        Dim totArea As Double
        Dim totWeightArea As Double
        Try
            '-- Make geodata variables easy to identify in watch window
            Dim paramPolyAltLayer As ApFramework9.ApLayer = apLayers.GetApLayerByTagName(m_paramPolygon) 'Input Polygon Layer
            Dim paramPolyLayer As IFeatureLayer = paramPolyAltLayer.pLayer
            Dim paramPolyFC As IFeatureClass = paramPolyLayer.FeatureClass
            ' Field indexes are refreshed from the live feature class before the index lookups
            ' below, so they match the current table.
            paramPolyAltLayer.Fields.UpdateFieldsIndex(paramPolyFC)
            Dim cellXIndex As Long = paramPolyAltLayer.Fields.GetApFieldByTagName("CELL_X").index
            Dim cellYIndex As Long = paramPolyAltLayer.Fields.GetApFieldByTagName("CELL_Y").index
            Dim cellAreaIndex As Double = paramPolyAltLayer.Fields.GetApFieldByTagName("CELL_Area").index
            Dim paramValueIndex As Double = paramPolyAltLayer.Fields.GetApFieldByTagName(m_paramField).index
            Dim rasterPath As String = ApConfig.apProgMgr.GetRasterLocation(ApConfig.configNodeName, m_map.Name)
            ' A trailing backslash is added when missing. The grid file name is then the raster
            ' folder, the map name and the parameter's suffix joined without separators.
            rasterPath = IIf(Right(rasterPath, 1) = "\", rasterPath, rasterPath & "\")
            Dim mapName As String = ApConfig.apProgMgr.pMap.Name
            Dim gridFile As String = rasterPath & mapName & m_paramGrid

            Dim fi As New IO.FileInfo(gridFile)
            If fi.Exists() Then
                If MsgBox(gridFile & " already exists. Do you want to overwrite?", MsgBoxStyle.YesNo, "Overwrite") = MsgBoxResult.No Then
                    GenerateASCIIGridsWk = ApConstant.User_Quit_Error_Number
                    Exit Function
                End If
                ' The old file is deleted because opening with OpenOrCreate does not truncate it.
                ' A shorter new grid would otherwise leave old text at the end of the file.
                fi.Delete()
            End If

            fs = New FileStream(gridFile, FileMode.OpenOrCreate, FileAccess.Write)
            w = New StreamWriter(fs)

            '===================================================
            Dim sortedCellX As ArrayList = New ArrayList
            Dim sortedCellY As ArrayList = New ArrayList

            m_mousecursor.SetCursor(2)

            '-- Get all the cell numbers and sort them
            Dim paramPolyFeatCursor As IFeatureCursor = paramPolyFC.Search(Nothing, False)
            Dim featCount As Long = paramPolyFC.FeatureCount(Nothing)

            m_mousecursor.SetCursor(2)
            m_app.StatusBar.Message(0) = "Sorting cells.."
            Dim paramPolyfeat As IFeature = paramPolyFeatCursor.NextFeature
            Dim cellX As Object
            Dim cellY As Object
            Dim cellArea As Object
            Dim paramValue As Object
            ' The hashtables make each index appear once in the lists, keyed by its rounded Long
            ' value. Null or non-numeric indices are skipped. After sorting, the first and last
            ' entries give the smallest and largest X and Y.
            Dim cellXList As New Hashtable
            Dim cellYList As New Hashtable
            Dim i As Long = 0
            Do Until paramPolyfeat Is Nothing
                i = i + 1
                cellX = paramPolyfeat.Value(cellXIndex)
                cellY = paramPolyfeat.Value(cellYIndex)
                If IsNumeric(cellX) Then
                    If Not cellXList.ContainsKey(CLng(cellX)) Then
                        sortedCellX.Add(CLng(cellX))
                        cellXList.Add(CLng(cellX), cellX)
                    End If
                End If
                If IsNumeric(cellY) Then
                    If Not cellYList.ContainsKey(CLng(cellY)) Then
                        sortedCellY.Add(CLng(cellY))
                        cellYList.Add(CLng(cellY), cellY)
                    End If
                End If
                If i = 1 Then
                    cellArea = paramPolyfeat.Value(CInt(cellAreaIndex))
                End If
                paramPolyfeat = paramPolyFeatCursor.NextFeature
            Loop
            sortedCellX.Sort()
            sortedCellY.Sort()
            ' The search cursor is released at once, so it is not held during the long second
            ' pass.
            ReleaseComObject(paramPolyFeatCursor)
            paramPolyFeatCursor = Nothing

            '-- Get cell size
            sCellSize = ApConfig.apProgMgr.GetFunctionParam(ApConfig.configNodeName, "GridCellProcess", "CellSize")
            If IsNumeric(sCellSize) Then dCellSize = CDbl(sCellSize)
            ' A Double initialised to Nothing is 0, so both a non-numeric setting and a configured
            ' 0 stop here.
            If dCellSize = Nothing Then
                MsgBox("Please specify the cell size of the Modclark grid in the XML and try again", MsgBoxStyle.OkOnly, m_caption)
                Exit Function
            End If
            '-- Write meta data to a grid file 
            Dim minX As Double = sortedCellX(0) * dCellSize
            Dim minY As Double = sortedCellY(0) * dCellSize

            ' Columns and rows span the index range, so with X indices 5, 6 and 8 the grid has 4
            ' columns, index 8 is written in the fourth and the missing index 7 is NODATA.
            w.WriteLine("ncols         " & (sortedCellX(sortedCellX.Count - 1) - sortedCellX(0) + 1)) 'n column
            w.WriteLine("nrows         " & (sortedCellY(sortedCellY.Count - 1) - sortedCellY(0) + 1)) 'n row
            w.WriteLine("xllcorner     " & minX) 'lower left x 
            w.WriteLine("yllcorner     " & minY) 'lower left y
            w.WriteLine("cellsize      " & dCellSize) 'cell size
            w.WriteLine("NODATA_value  " & "-9999") 'Default Null value 

            Dim pStatusBar As IStatusBar = m_app.StatusBar
            stepProgressor = pStatusBar.ProgressBar
            stepProgressor.Show()
            ' The progress range is set only when there are at least two features. Step is called
            ' once per written grid position, not once per feature.
            If featCount > 1 Then
                stepProgressor.MaxRange = featCount
                stepProgressor.MinRange = 0
                stepProgressor.Message = "Creating ASCII grid.."
                stepProgressor.StepValue = 1
                stepProgressor.Position = 0
            End If

            Dim cellNumber As Long = 0
            ' The cancel tracker reports False from Continue once the user presses Esc. The
            ' exception raised then passes through this function's Catch to the wrapper's message
            ' box.
            Dim trackCancel As ITrackCancel = New ESRI.ArcGIS.Display.CancelTracker
            m_mousecursor.SetCursor(2)
            ' Rows run from the largest Y index down to the smallest, because the ASCII grid
            ' format lists the northern row first. Columns run from the smallest X index up to the
            ' largest.
            For cntY As Long = sortedCellY(sortedCellY.Count - 1) To sortedCellY(0) Step -1
                outStr = ""
                For cntX As Long = sortedCellX(0) To sortedCellX(sortedCellX.Count - 1)
                    cellNumber = cellNumber + 1
                    If Not trackCancel.Continue Then
                        Dim errstr As String = "Operation cancelled by the user!"
                        Dim err As New ApplicationException(errstr)
                        Throw (err)
                    End If
                    cellX = cntX
                    cellY = cntY

                    Dim qf As IQueryFilter = New QueryFilter
                    ' The where clause uses the real field names behind the CELL_X and CELL_Y
                    ' tags. More than one feature can match a single cell.
                    qf.WhereClause = paramPolyAltLayer.Fields.GetApFieldByTagName("CELL_X").Name & " = " & cellX & " AND " & paramPolyAltLayer.Fields.GetApFieldByTagName("CELL_Y").Name & " = " & cellY
                    paramPolyFeatCursor = paramPolyFC.Search(qf, False)
                    paramPolyfeat = paramPolyFeatCursor.NextFeature
                    totArea = 0
                    totWeightArea = 0
                    Do Until paramPolyfeat Is Nothing
                        paramValue = paramPolyfeat.Value(paramValueIndex)
                        ' Features with a non-numeric parameter value are left out of both sums.
                        ' For pieces with value 10 and area 3 and value 20 and area 1, the result
                        ' is (30 + 20) / 4 = 12.5.
                        If IsNumeric(paramValue) Then
                            area = paramPolyfeat.ShapeCopy
                            totArea = totArea + CDbl(area.Area)
                            totWeightArea = totWeightArea + (paramValue * area.Area)
                        End If
                        paramPolyfeat = paramPolyFeatCursor.NextFeature
                    Loop
                    ' A position with no features, or only non-numeric values, gets -9999, the
                    ' NODATA value written in the header.
                    If totArea = 0 Then
                        currValue = -9999
                    Else
                        currValue = totWeightArea / totArea
                    End If
                    ' Each value is preceded by a space, so every row starts with a space. The
                    ' decimal separator is a point whatever the culture.
                    outStr = outStr & " " & currValue.ToString(Globalization.CultureInfo.InvariantCulture)

                    If featCount > 1 Then
                        stepProgressor.Step()
                        stepProgressor.Message = "Creating parameter grid cell: " & m_lookupParam & " " & cntX & "," & cntY & ".. Hit Esc to Cancel"
                    End If

                    ' Each per-cell cursor is released before the next query, so only one is open
                    ' at a time.
                    ReleaseComObject(paramPolyFeatCursor)
                    paramPolyFeatCursor = Nothing
                Next
                w.WriteLine(outStr)
            Next
            GenerateASCIIGridsWk = 0
            If Not paramPolyFeatCursor Is Nothing Then ReleaseComObject(paramPolyFeatCursor)
            MsgBox("ASCII grid file " & gridFile & " is successfully created!", MsgBoxStyle.OkOnly, title)
        Catch ex As Exception
            ' The error code is set and the exception is rethrown, so the wrapper reports it.
            GenerateASCIIGridsWk = ApConstant.Forced_BY_EXCEPTION_Error_Number
            Throw (ex)
        Finally
            ' The Finally block runs on success, on cancel and on error. It hides the progress
            ' bar, refreshes the map and closes the file. After a cancel or an error, the rows
            ' already written stay in the file.
            If Not stepProgressor Is Nothing Then
                stepProgressor.Hide()
            End If
            m_activeview.Refresh()
            If Not w Is Nothing Then
                ' Closing the writer also closes the underlying stream, so the later fs.Close acts
                ' on an already closed stream.
                w.Flush()
                w.Close()
                w = Nothing
            End If

            If Not fs Is Nothing Then
                fs.Close()
                fs = Nothing
            End If
        End Try

    End Function
End Class
