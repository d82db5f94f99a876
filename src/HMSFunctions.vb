Option Strict Off
Option Explicit On

Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ApFramework9

''' <summary>
''' GIS helpers shared by the commands.
''' </summary>
Public Class HMSFunctions

    Public Sub New()
    End Sub

    ''' <summary>
    ''' Turns the ten comma lists of layerSpec (tags, input flags, creation, layer type, geometry
    ''' type, feature type, filter, default names, captions, names), the six dialog values of
    ''' dialogSpec (title, help file, help topic, mode, map name, config) and the field specs
    ''' ("LayerTag,FIELDTAG, mustExist, type, length, precision, visible, FieldName, ...") into
    ''' ApLayers and the dialog collection, and shows the layer dialog. Short lists and rows of
    ''' 2-D arrays are accepted.
    ''' </summary>
    Public Function GetApLayersByWrapper(ByVal progMgr As ApProgWorkMgr, ByVal layerSpec As Object, ByVal dialogSpec As Object, _
                                         ByVal fieldSpecs As Microsoft.VisualBasic.Collection) As dCollection
        Try
            Dim layerLists() As String = SpecRow(layerSpec, 10)
            Dim dialogValues() As String = SpecRow(dialogSpec, 6)

            Dim pApLayers As New ApLayers
            Dim tags() As String = Split(layerLists(0), ",")
            For i As Integer = 0 To tags.Length - 1
                Dim tag As String = Trim(tags(i))
                If tag = "" Then Continue For
                Dim creation As String = SpecItem(layerLists(2), i, "0")
                Dim layerType As ApLayerType = CType(Val(SpecItem(layerLists(3), i, "0")), ApLayerType)
                If creation = "1" Then layerType = ApLayerType.apLtRaster
                If creation = "3" Then layerType = CType(10, ApLayerType)
                Dim layerName As String = SpecItem(layerLists(7), i, tag)
                Dim pFields As New ApFields
                For Each fieldSpec As String In fieldSpecs
                    Dim tokens() As String = Split(fieldSpec, ",")
                    If tokens.Length < 2 OrElse StrComp(Trim(tokens(0)), tag, CompareMethod.Text) <> 0 Then Continue For
                    Dim mustExist As ApFieldMustExist = IIf(SpecItem(fieldSpec, 2, "1") = "0", ApFieldMustExist.CreateIfNotExist, ApFieldMustExist.MustExist)
                    Dim pField As ApField = pFields.Create(Trim(tokens(1)), mustExist, CType(Val(SpecItem(fieldSpec, 3, "3")), esriFieldType), _
                                                           SpecItem(fieldSpec, 7, Trim(tokens(1))), Nothing, Val(SpecItem(fieldSpec, 5, "0")), 0, Nothing, Val(SpecItem(fieldSpec, 4, "0")))
                    pFields.Add(pField, pField.TagName)
                Next
                Dim pApLayer As ApLayer = pApLayers.Create(tag, SpecItem(layerLists(1), i, "1") <> "0", layerType, _
                                                           IIf(creation = "0", ApLayerCreation.ExistingLayer, ApLayerCreation.NewLayer), pFields, _
                                                           CType(Val(SpecItem(layerLists(4), i, "7")), esriGeometryType), esriFeatureType.esriFTSimple, False, layerName)
                pApLayers.Add(pApLayer, tag)
            Next

            Return progMgr.GetApLayersByCollection(pApLayers, DialogCollection(progMgr, dialogValues))
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' The layer dialog's collection: title, help file, help topic, mode, map name and config,
    ''' under the work manager's keys 101, 136, 102, 105, 103 and 132.
    ''' </summary>
    Friend Shared Function DialogCollection(ByVal progMgr As ApProgWorkMgr, ByVal values() As String) As dCollection
        Dim dCol As New dCollection
        Dim keys() As Integer = {101, 136, 102, 105, 103, 132}
        For i As Integer = 0 To 5
            dCol.Add(values(i), progMgr.GetResString(keys(i)))
        Next
        Return dCol
    End Function

    ''' <summary>
    ''' The values of a 1-D array, or of row 0 of a 2-D array, padded with "" to n values.
    ''' </summary>
    Private Function SpecRow(ByVal spec As Object, ByVal n As Integer) As String()
        Dim values(n - 1) As String
        Dim arr As System.Array = spec
        For i As Integer = 0 To n - 1
            values(i) = ""
            If arr.Rank = 2 Then
                If i <= arr.GetUpperBound(1) Then values(i) = CStr(IIf(arr.GetValue(0, i) Is Nothing, "", arr.GetValue(0, i)))
            ElseIf i <= arr.GetUpperBound(0) Then
                values(i) = CStr(IIf(arr.GetValue(i) Is Nothing, "", arr.GetValue(i)))
            End If
        Next
        Return values
    End Function

    ''' <summary>
    ''' Entry i of a comma list, trimmed; the default when the list is shorter or the entry empty.
    ''' </summary>
    Private Function SpecItem(ByVal list As String, ByVal i As Integer, ByVal dflt As String) As String
        Dim items() As String = Split(list, ",")
        If i < items.Length AndAlso Trim(items(i)) <> "" Then Return Trim(items(i))
        Return dflt
    End Function

    ''' <summary>
    ''' A non-recycling cursor over the layer's selection, or over all its features when nothing
    ''' is selected (then noUserSelection is True and selSet is a new set of all features).
    ''' Returns 0 on success.
    ''' </summary>
    Public Function GetSelectionFeatureLayer(ByVal layer As IFeatureLayer, ByRef cursor As IFeatureCursor, ByRef count As Long, _
                                             ByRef selSet As ISelectionSet, ByRef noUserSelection As Boolean) As Long
        Try
            Dim pFeatureSelection As IFeatureSelection = layer
            selSet = pFeatureSelection.SelectionSet
            noUserSelection = selSet Is Nothing OrElse selSet.Count = 0
            If noUserSelection Then
                Dim pDataset As IDataset = layer.FeatureClass
                selSet = layer.FeatureClass.Select(Nothing, esriSelectionType.esriSelectionTypeIDSet, esriSelectionOption.esriSelectionOptionNormal, pDataset.Workspace)
            End If
            Dim pCursor As ICursor = Nothing
            selSet.Search(Nothing, False, pCursor)
            cursor = pCursor
            count = selSet.Count
            Return 0
        Catch ex As Exception
            Return 1
        End Try
    End Function

    ''' <summary>
    ''' Gives the layer back the user's selection and redraws it.
    ''' </summary>
    Public Sub ReAssignSelectionSet(ByVal map As IMap, ByVal layer As IFeatureLayer, ByVal selSet As ISelectionSet)
        Dim pFeatureSelection As IFeatureSelection = layer
        pFeatureSelection.SelectionSet = selSet
        Dim pActiveView As IActiveView = map
        pActiveView.Refresh()
    End Sub

    ''' <summary>
    ''' A non-recycling cursor over the features that stand in the relation to geom; count is
    ''' their number.
    ''' </summary>
    Public Shared Function SpatialQuery(ByVal fc As IFeatureClass, ByVal geom As IGeometry, ByVal rel As esriSpatialRelEnum, _
                                        Optional ByRef count As Long = 0) As IFeatureCursor
        Dim pSpatialFilter As ISpatialFilter = New SpatialFilter
        pSpatialFilter.Geometry = geom
        pSpatialFilter.GeometryField = fc.ShapeFieldName
        pSpatialFilter.SpatialRel = rel
        count = fc.FeatureCount(pSpatialFilter)
        Return fc.Search(pSpatialFilter, False)
    End Function

    ''' <summary>
    ''' The code, as text, of the coded value with this name; "" when there is none.
    ''' </summary>
    Public Shared Function ReturnCodedValueDomainCode2(ByVal domain As ICodedValueDomain, ByVal name As String) As String
        If domain Is Nothing Then Return ""
        For i As Integer = 0 To domain.CodeCount - 1
            If domain.Name(i) = name Then Return CStr(domain.Value(i))
        Next
        Return ""
    End Function

    ''' <summary>
    ''' Lists the names of the domain's coded values.
    ''' </summary>
    Public Sub PopulateComboBoxFromDomain(ByVal domain As ICodedValueDomain, ByVal cbo As System.Windows.Forms.ComboBox)
        If domain Is Nothing Then Exit Sub
        For i As Integer = 0 To domain.CodeCount - 1
            cbo.Items.Add(domain.Name(i))
        Next
    End Sub

    ''' <summary>
    ''' The unit system of the HMS project: the field of the first row of the table, "" when the
    ''' table has no row or the value is null.
    ''' </summary>
    Public Function ReturnHMSUnit(ByVal ws As IWorkspace, ByVal tableName As String, ByVal fieldName As String) As String
        Dim pTable As ITable = CType(ws, IFeatureWorkspace).OpenTable(tableName)
        Dim pRow As IRow = pTable.Search(Nothing, False).NextRow
        If pRow Is Nothing Then Return ""
        Dim unit As Object = pRow.Value(pTable.FindField(fieldName))
        If IsDBNull(unit) Then Return ""
        Return CStr(unit)
    End Function

    ''' <summary>
    ''' A folder chosen by the user, without a trailing separator; "" when cancelled.
    ''' </summary>
    Public Function ReturnPath(ByVal initialPath As String, ByVal title As String) As String
        Using dlg As New System.Windows.Forms.FolderBrowserDialog
            dlg.Description = title
            If initialPath <> "" Then dlg.SelectedPath = initialPath
            If dlg.ShowDialog() <> System.Windows.Forms.DialogResult.OK Then Return ""
            Return dlg.SelectedPath.TrimEnd("\"c, "/"c)
        End Using
    End Function

    ''' <summary>
    ''' Writes an HMS text file from the map's layers. The dump file xmlForXmlDump lists Layer
    ''' elements (Tag, and Name: the layer in the map, "[ProjectID]" standing for the active HMS
    ''' project) with their Field elements. Their rows go to xmlFileName in storePath as XML: GDB
    ''' (Name = the map's element name) / Layer (Tag) / Row / one element per field with a value, a
    ''' coded value as its name, Shape_Area from the shape when the layer has no such field. The
    ''' XSL xslForXmlSmart turns that into xmlPathName, the XSL xslForAscii that into the text file
    ''' outFile. A file name without a folder is one of the extension's folder. Returns the status.
    ''' </summary>
    Public Function ExportFromGDB(ByVal xmlFileName As String, ByVal xmlPathName As String, ByVal outFile As String, _
                                  ByVal xmlForXmlDump As String, ByVal xslForXmlSmart As String, ByVal xslForAscii As String, _
                                  ByVal storePath As String, ByVal title As String) As String
        Try
            Dim progMgr As ApProgWorkMgr = ApConfig.apProgMgr
            Dim pMap As IMap = progMgr.pMap
            Dim projectID As String = CStr(New HMSConfig(Nothing).ProjectID)
            Dim dumpDoc As New System.Xml.XmlDocument
            dumpDoc.Load(ExtensionFile(xmlForXmlDump))

            Dim rawDoc As New System.Xml.XmlDocument
            Dim gdbNode As System.Xml.XmlElement = rawDoc.AppendChild(rawDoc.CreateElement("GDB"))
            gdbNode.SetAttribute("Name", progMgr.pUtils.GetMapElementName(progMgr.pMxDoc, pMap.Name, Nothing))
            For Each dumpLayer As System.Xml.XmlElement In dumpDoc.DocumentElement.SelectNodes("Layer")
                Dim layerName As String = Replace(dumpLayer.GetAttribute("Name"), "[ProjectID]", projectID)
                Dim pFeatureLayer As IFeatureLayer = HMSConfig.ReturnFeatureLayerByDatabaseName(pMap, layerName)
                If pFeatureLayer Is Nothing Then Throw New ApplicationException("The layer " & layerName & " is not in the map.")
                Dim pTable As ITable = pFeatureLayer.FeatureClass
                Dim layerNode As System.Xml.XmlElement = gdbNode.AppendChild(rawDoc.CreateElement("Layer"))
                layerNode.SetAttribute("Tag", dumpLayer.GetAttribute("Tag"))
                Dim pCursor As ICursor = pTable.Search(Nothing, False)
                Dim pRow As IRow = pCursor.NextRow
                While Not pRow Is Nothing
                    Dim rowNode As System.Xml.XmlElement = layerNode.AppendChild(rawDoc.CreateElement("Row"))
                    For Each dumpField As System.Xml.XmlElement In dumpLayer.SelectNodes("Field")
                        Dim value As Object = DumpValue(pTable, pRow, dumpField.GetAttribute("Name"))
                        If Not value Is Nothing AndAlso Not IsDBNull(value) Then
                            rowNode.AppendChild(rawDoc.CreateElement(System.Xml.XmlConvert.EncodeLocalName(dumpField.GetAttribute("Name")))).InnerText = _
                                Convert.ToString(value, System.Globalization.CultureInfo.InvariantCulture)
                        End If
                    Next
                    pRow = pCursor.NextRow
                End While
            Next
            rawDoc.Save(storePath & xmlFileName)

            Dim smartXsl As New System.Xml.Xsl.XslCompiledTransform
            smartXsl.Load(ExtensionFile(xslForXmlSmart))
            Dim smartDoc As New System.Xml.XmlDocument
            Using pWriter As System.Xml.XmlWriter = smartDoc.CreateNavigator.AppendChild
                smartXsl.Transform(rawDoc, pWriter)
            End Using
            smartDoc.Save(xmlPathName)

            Dim asciiXsl As New System.Xml.Xsl.XslCompiledTransform
            asciiXsl.Load(ExtensionFile(xslForAscii))
            Using pText As New System.IO.StreamWriter(outFile)
                asciiXsl.Transform(smartDoc, Nothing, pText)
            End Using
            Return "Export completed."
        Catch ex As Exception
            Return "Export failed: " & ex.Message
        End Try
    End Function

    ''' <summary>
    ''' A file of the extension's folder; a path with a folder stays as it is.
    ''' </summary>
    Private Function ExtensionFile(ByVal fileName As String) As String
        If System.IO.Path.IsPathRooted(fileName) Then Return fileName
        Return ApConfig.appPath & fileName
    End Function

    ''' <summary>
    ''' A field's value for the XML dump: a coded value as its name; for Shape_Area of a layer
    ''' without such a field, the area of the shape; Nothing for any other field the layer lacks.
    ''' </summary>
    Private Function DumpValue(ByVal pTable As ITable, ByVal pRow As IRow, ByVal fieldName As String) As Object
        Dim i As Integer = pTable.FindField(fieldName)
        If i < 0 Then
            If StrComp(fieldName, "Shape_Area", CompareMethod.Text) = 0 AndAlso TypeOf pRow Is IFeature Then
                Dim pArea As IArea = CType(pRow, IFeature).Shape
                Return pArea.Area
            End If
            Return Nothing
        End If
        Dim pDomain As ICodedValueDomain = TryCast(pTable.Fields.Field(i).Domain, ICodedValueDomain)
        If Not pDomain Is Nothing AndAlso Not IsDBNull(pRow.Value(i)) Then
            For j As Integer = 0 To pDomain.CodeCount - 1
                If CStr(pDomain.Value(j)) = CStr(pRow.Value(i)) Then Return pDomain.Name(j)
            Next
        End If
        Return pRow.Value(i)
    End Function

    ''' <summary>
    ''' A raster analysis environment with the cell size and extent of the grid, writing to the
    ''' grid's own folder, set as the default of the Spatial Analyst operations.
    ''' </summary>
    Public Shared Function SetNewDefaultEnvironment(ByVal pGeoDataset As IGeoDataset) As ESRI.ArcGIS.GeoAnalyst.IRasterAnalysisEnvironment
        Dim pEnv As ESRI.ArcGIS.GeoAnalyst.IRasterAnalysisEnvironment = New ESRI.ArcGIS.GeoAnalyst.RasterAnalysis
        pEnv.SetCellSize(ESRI.ArcGIS.GeoAnalyst.esriRasterEnvSettingEnum.esriRasterEnvValue, pGeoDataset)
        pEnv.SetExtent(ESRI.ArcGIS.GeoAnalyst.esriRasterEnvSettingEnum.esriRasterEnvValue, pGeoDataset)
        Dim pRaster2 As ESRI.ArcGIS.DataSourcesRaster.IRaster2 = pGeoDataset
        Dim pDataset As IDataset = pRaster2.RasterDataset
        If Not pDataset Is Nothing Then pEnv.OutWorkspace = pDataset.Workspace
        pEnv.SetAsNewDefaultEnvironment()
        Return pEnv
    End Function

    ''' <summary>
    ''' The zonal statistics table (VALUE = the zone, MEAN, ...) of the value grid over the zones,
    ''' from the cells whose centres fall in a zone (iCoverage 0, the only coverage made); Nothing
    ''' when it could not be made.
    ''' </summary>
    Public Function GetZonalTable(ByVal pZonalOp As ESRI.ArcGIS.SpatialAnalyst.IZonalOp, ByVal pZones As IGeoDataset, ByVal pValues As IGeoDataset, _
                                  ByVal bIgnoreNoData As Boolean, Optional ByVal iCoverage As Integer = 0) As ITable
        Try
            Return pZonalOp.ZonalStatisticsAsTable(pZones, pValues, bIgnoreNoData)
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' The meters per unit of the map (dMapUnit) and of the DEM (dDemUnit), whose values are in
    ''' its linear unit: the callers scale DEM values by dDemUnit / dMapUnit into map units. A map
    ''' without a projected coordinate system takes the DEM's. A DEM without one is an error when
    ''' bRequired, else counts as meters. Returns "" or the error text.
    ''' </summary>
    Public Function ReturnMetersPerUnit(ByVal pGeoDataset As IGeoDataset, ByVal pMap As IMap, ByRef dMapUnit As Double, ByRef dDemUnit As Double, _
                                        ByVal bRequired As Boolean) As String
        Try
            dDemUnit = MetersPerUnit(pGeoDataset.SpatialReference)
            dMapUnit = MetersPerUnit(pMap.SpatialReference)
            If dDemUnit = 0 AndAlso bRequired Then Return "The DEM has no projected coordinate system, its units are unknown!"
            If dDemUnit = 0 Then dDemUnit = 1
            If dMapUnit = 0 Then dMapUnit = dDemUnit
            Return ""
        Catch ex As Exception
            Return ex.Message
        End Try
    End Function

    ''' <summary>
    ''' The meters per unit of a projected coordinate system; 0 for any other.
    ''' </summary>
    Private Function MetersPerUnit(ByVal pSpatialReference As ISpatialReference) As Double
        If TypeOf pSpatialReference Is IProjectedCoordinateSystem Then
            Dim pProjected As IProjectedCoordinateSystem = pSpatialReference
            Return pProjected.CoordinateUnit.MetersPerUnit
        End If
        Return 0
    End Function

    ''' <summary>
    ''' Gives a new output layer its symbology. The example draws no map, so the layer keeps its
    ''' default drawing and there is nothing to set.
    ''' </summary>
    Public Sub setApLayerRenderer(ByVal pApLayer As ApLayer, ByVal pRenderer As Object, ByVal sLayerFile As String)
    End Sub

End Class
