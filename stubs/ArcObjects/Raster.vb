' Stand-in for ArcObjects: rasters as grids in memory (ESRI.ArcGIS.DataSourcesRaster; read from ESRI
' ASCII .asc files, with the .prj beside them), raster layers and their identify (ESRI.ArcGIS.Carto),
' the raster analysis environment and the conversions between features and grids
' (ESRI.ArcGIS.GeoAnalyst), the Spatial Analyst operations (ESRI.ArcGIS.SpatialAnalyst) and the
' scratch workspace (ESRI.ArcGIS.DataSourcesGDB).
Imports System.Globalization
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.DataSourcesGDB
Imports ESRI.ArcGIS.DataSourcesRaster
Imports ESRI.ArcGIS.SpatialAnalyst
Imports ESRI.ArcGIS.GeoAnalyst
Imports NG = NetTopologySuite.Geometries

Namespace ESRI.ArcGIS.DataSourcesRaster

    ''' <summary>
    ''' A grid in memory: Columns × Rows square cells of CellSize, the lower left corner at (XMin,
    ''' YMin), row 0 at the top; one value per cell, NaN for NoData. An integer grid has a value
    ''' attribute table: VALUE, COUNT and the attribute fields (band 0 read as a table).
    ''' </summary>
    Public Class Raster
        Implements IRaster, IRaster2, IGeoDataset, IRasterProps, IRasterBandCollection

        Private ReadOnly m_values As Double(,)
        Private ReadOnly m_fields As New List(Of IField)
        Private ReadOnly m_attributes As New Dictionary(Of Integer, Object())

        ''' <summary>Stand-in only: a grid of NoData cells.</summary>
        Public Sub New(ByVal columns As Integer, ByVal rows As Integer, ByVal xMin As Double, ByVal yMin As Double, ByVal cellSize As Double)
            Me.Columns = columns
            Me.Rows = rows
            Me.XMin = xMin
            Me.YMin = yMin
            Me.CellSize = cellSize
            ReDim m_values(columns - 1, rows - 1)
            For c As Integer = 0 To columns - 1
                For r As Integer = 0 To rows - 1
                    m_values(c, r) = Double.NaN
                Next
            Next
        End Sub

        Public ReadOnly Property Columns As Integer
        Public ReadOnly Property Rows As Integer
        Public ReadOnly Property XMin As Double
        Public ReadOnly Property YMin As Double
        Public ReadOnly Property CellSize As Double

        ''' <summary>Stand-in only: whether the values are whole numbers (the grid has a value attribute table).</summary>
        Public Property IsInteger As Boolean

        Public Property SpatialReference As ISpatialReference Implements IGeoDataset.SpatialReference

        ''' <summary>Stand-in only: the dataset the grid is stored as, or Nothing.</summary>
        Public Property Dataset As RasterDataset

        ''' <summary>Stand-in only: the value of a cell (row 0 at the top); NaN is NoData.</summary>
        Public Property Value(ByVal column As Integer, ByVal row As Integer) As Double
            Get
                Return m_values(column, row)
            End Get
            Set(ByVal value As Double)
                m_values(column, row) = value
            End Set
        End Property

        Public ReadOnly Property YMax As Double
            Get
                Return YMin + Rows * CellSize
            End Get
        End Property

        ''' <summary>Stand-in only: the x of the centre of a column.</summary>
        Public Function CentreX(ByVal column As Integer) As Double
            Return XMin + (column + 0.5) * CellSize
        End Function

        ''' <summary>Stand-in only: the y of the centre of a row.</summary>
        Public Function CentreY(ByVal row As Integer) As Double
            Return YMax - (row + 0.5) * CellSize
        End Function

        ''' <summary>Stand-in only: the cell that holds (x, y); False when the point is outside the grid.</summary>
        Public Function CellOf(ByVal x As Double, ByVal y As Double, ByRef column As Integer, ByRef row As Integer) As Boolean
            column = CInt(Math.Floor((x - XMin) / CellSize))
            row = CInt(Math.Floor((YMax - y) / CellSize))
            Return column >= 0 AndAlso column < Columns AndAlso row >= 0 AndAlso row < Rows
        End Function

        ''' <summary>Stand-in only: the value of the cell that holds (x, y); NaN for NoData or outside.</summary>
        Public Function ValueAt(ByVal x As Double, ByVal y As Double) As Double
            Dim c, r As Integer
            If Not CellOf(x, y, c, r) Then Return Double.NaN
            Return m_values(c, r)
        End Function

        ''' <summary>Stand-in only: the value under a point, taken into the grid's spatial reference.</summary>
        Public Function ValueAt(ByVal point As IPoint) As Double
            Dim p As IGeometry = point
            Dim sr As ISpatialReference = CType(point, GeometryBase).SpatialReference
            If sr IsNot Nothing AndAlso SpatialReference IsNot Nothing AndAlso sr IsNot SpatialReference Then
                p = NtsGeometry.Copy(point)
                p.Project(SpatialReference)
            End If
            Return ValueAt(CType(p, IPoint).X, CType(p, IPoint).Y)
        End Function

        ''' <summary>Stand-in only: a grid of NoData cells over the same cells, with the same spatial reference and attribute fields.</summary>
        Public Function Derive(ByVal isInteger As Boolean) As Raster
            Dim r As New Raster(Columns, Rows, XMin, YMin, CellSize)
            r.SpatialReference = SpatialReference
            r.IsInteger = isInteger
            If isInteger Then
                r.m_fields.AddRange(m_fields)
                For Each kv In m_attributes
                    r.m_attributes(kv.Key) = kv.Value
                Next
            End If
            Return r
        End Function

        ''' <summary>Stand-in only: adds a field to the value attribute table.</summary>
        Public Sub AddAttributeField(ByVal field As IField)
            m_fields.Add(field)
        End Sub

        ''' <summary>Stand-in only: the attribute of a grid value, by the attribute field's position.</summary>
        Public Property Attribute(ByVal gridValue As Integer, ByVal fieldIndex As Integer) As Object
            Get
                Dim values As Object() = Nothing
                If Not m_attributes.TryGetValue(gridValue, values) OrElse fieldIndex >= values.Length Then Return DBNull.Value
                Return values(fieldIndex)
            End Get
            Set(ByVal v As Object)
                Dim values As Object() = Nothing
                If Not m_attributes.TryGetValue(gridValue, values) Then values = New Object() {}
                If values.Length < m_fields.Count Then ReDim Preserve values(m_fields.Count - 1)
                values(fieldIndex) = v
                m_attributes(gridValue) = values
            End Set
        End Property

        ''' <summary>
        ''' The value attribute table as it is now: a row per grid value (integer grids) with VALUE,
        ''' COUNT and the attribute fields; no rows for a floating point grid.
        ''' </summary>
        Friend Function AttributeTable() As Table
            Dim ws As Workspace = If(Dataset Is Nothing, ScratchWorkspaceFactoryClass.Scratch, CType(Dataset.Workspace, Workspace))
            Dim t As New Table(ws, If(Dataset Is Nothing, "Raster", Dataset.Name) & ".vat")
            t.AddField(New Field("VALUE", esriFieldType.esriFieldTypeInteger))
            t.AddField(New Field("COUNT", esriFieldType.esriFieldTypeInteger))
            For Each f In m_fields
                t.AddField(New Field(f.Name, f.Type))
            Next
            If Not IsInteger Then Return t
            Dim counts As New SortedDictionary(Of Integer, Integer)
            For Each v As Double In m_values
                If Double.IsNaN(v) Then Continue For
                Dim key As Integer = CInt(v)
                counts(key) = If(counts.ContainsKey(key), counts(key), 0) + 1
            Next
            For Each kv In counts
                Dim row As IRow = t.CreateRow()
                row.Value(1) = kv.Key
                row.Value(2) = kv.Value
                For i As Integer = 0 To m_fields.Count - 1
                    row.Value(3 + i) = Attribute(kv.Key, i)
                Next
                row.Store()
            Next
            Return t
        End Function

        ''' <summary>Stand-in only: a grid read from an ESRI ASCII file, with the coordinate system of the .prj beside it.</summary>
        Public Shared Function ReadAscii(ByVal path As String) As Raster
            Dim tokens As String() = IO.File.ReadAllText(path).Split(New Char() {" "c, ControlChars.Tab, ControlChars.Cr, ControlChars.Lf}, StringSplitOptions.RemoveEmptyEntries)
            Dim header As New Dictionary(Of String, Double)(StringComparer.OrdinalIgnoreCase)
            Dim i As Integer = 0
            While i < tokens.Length AndAlso Char.IsLetter(tokens(i)(0))
                header(tokens(i)) = Double.Parse(tokens(i + 1), CultureInfo.InvariantCulture)
                i += 2
            End While
            Dim size As Double = header("cellsize")
            Dim x As Double = If(header.ContainsKey("xllcorner"), header("xllcorner"), header("xllcenter") - size / 2)
            Dim y As Double = If(header.ContainsKey("yllcorner"), header("yllcorner"), header("yllcenter") - size / 2)
            Dim noData As Double = If(header.ContainsKey("nodata_value"), header("nodata_value"), -9999)
            Dim grid As New Raster(CInt(header("ncols")), CInt(header("nrows")), x, y, size)
            grid.IsInteger = True
            For r As Integer = 0 To grid.Rows - 1
                For c As Integer = 0 To grid.Columns - 1
                    Dim text As String = tokens(i)
                    i += 1
                    If text.IndexOfAny(New Char() {"."c, "e"c, "E"c}) >= 0 Then grid.IsInteger = False
                    Dim v As Double = Double.Parse(text, CultureInfo.InvariantCulture)
                    grid.m_values(c, r) = If(v = noData, Double.NaN, v)
                Next
            Next
            Dim prj As String = IO.Path.ChangeExtension(path, ".prj")
            If IO.File.Exists(prj) Then grid.SpatialReference = ESRI.ArcGIS.Geometry.SpatialReference.FromWkt(IO.File.ReadAllText(prj))
            Return grid
        End Function

        ''' <summary>The grid behind a raster, raster dataset or raster layer (Nothing for Nothing).</summary>
        Friend Shared Function GridOf(ByVal data As Object) As Raster
            If data Is Nothing OrElse TypeOf data Is Raster Then Return CType(data, Raster)
            If TypeOf data Is RasterDataset Then Return CType(CType(data, RasterDataset).CreateDefaultRaster(), Raster)
            If TypeOf data Is IRasterLayer Then Return CType(CType(data, IRasterLayer).Raster, Raster)
            Throw New ArgumentException("The input is not a raster.")
        End Function

        Public ReadOnly Property Extent As IEnvelope Implements IGeoDataset.Extent
            Get
                Dim e As New Envelope(New NG.Envelope(XMin, XMin + Columns * CellSize, YMin, YMax))
                e.SpatialReference = SpatialReference
                Return e
            End Get
        End Property

        Public ReadOnly Property MeanCellSize As IPnt Implements IRasterProps.MeanCellSize
            Get
                Return New Pnt(CellSize)
            End Get
        End Property

        Public ReadOnly Property RasterDataset As IRasterDataset Implements IRaster2.RasterDataset
            Get
                Return Dataset
            End Get
        End Property

        ''' <summary>Band 0, whose table is the value attribute table.</summary>
        Public ReadOnly Property Item(ByVal Index As Integer) As IRasterBand Implements IRasterBandCollection.Item
            Get
                If Index <> 0 Then Throw New ArgumentOutOfRangeException("Index", "The raster has one band.")
                ' A floating point grid has no value attribute table, so no band is handed out as one.
                If Not IsInteger Then Return Nothing
                Return New RasterBand(Me)
            End Get
        End Property

    End Class

    ''' <summary>The band of a grid; as a table it is the grid's value attribute table.</summary>
    Public Class RasterBand
        Implements IRasterBand, ITable

        Private ReadOnly m_raster As Raster

        Friend Sub New(ByVal raster As Raster)
            m_raster = raster
        End Sub

        Public Function CreateRow() As IRow Implements ITable.CreateRow
            Throw New NotSupportedException("The value attribute table is read only.")
        End Function

        Public Function Search(ByVal QueryFilter As IQueryFilter, ByVal Recycling As Boolean) As ICursor Implements ITable.Search
            Return m_raster.AttributeTable().Search(QueryFilter, Recycling)
        End Function

        Public Sub AddField(ByVal Field As IField) Implements IClass.AddField
            Throw New NotSupportedException("The value attribute table is read only.")
        End Sub

        Public Function FindField(ByVal Name As String) As Integer Implements IClass.FindField
            Return m_raster.AttributeTable().FindField(Name)
        End Function

        Public ReadOnly Property Fields As IFields Implements IClass.Fields
            Get
                Return m_raster.AttributeTable().Fields
            End Get
        End Property

    End Class

    ''' <summary>A grid stored under a name in the workspace of a folder.</summary>
    Public Class RasterDataset
        Inherits DatasetBase
        Implements IRasterDataset, IGeoDataset

        Private ReadOnly m_raster As Raster

        Private Sub New(ByVal ws As Workspace, ByVal name As String, ByVal raster As Raster)
            MyBase.New(ws, name)
            m_raster = raster
            raster.Dataset = Me
        End Sub

        ''' <summary>Stand-in only: stores the grid under the name in the workspace.</summary>
        Public Shared Function Create(ByVal ws As IWorkspace, ByVal name As String, ByVal raster As Raster) As RasterDataset
            Dim ds As New RasterDataset(CType(ws, Workspace), name, raster)
            ds.m_workspace.AddDataset(ds)
            Return ds
        End Function

        ''' <summary>
        ''' Stand-in only: the grid of an ESRI ASCII file, named like the file, in the workspace of
        ''' the file's folder; read once, later calls give the same dataset.
        ''' </summary>
        Public Shared Function LoadAscii(ByVal path As String) As RasterDataset
            Dim ws As Workspace = ESRI.ArcGIS.Geodatabase.Workspace.Open(IO.Path.GetDirectoryName(IO.Path.GetFullPath(path)))
            Dim name As String = IO.Path.GetFileNameWithoutExtension(path)
            Dim existing As RasterDataset = TryCast(ws.OpenDataset(name), RasterDataset)
            If existing IsNot Nothing Then Return existing
            Return Create(ws, name, Raster.ReadAscii(path))
        End Function

        ''' <summary>The stored grid (the same object each time).</summary>
        Public Function CreateDefaultRaster() As IRaster Implements IRasterDataset.CreateDefaultRaster
            Return m_raster
        End Function


        Public ReadOnly Property SpatialReference As ISpatialReference Implements IGeoDataset.SpatialReference
            Get
                Return m_raster.SpatialReference
            End Get
        End Property

        Public ReadOnly Property Extent As IEnvelope Implements IGeoDataset.Extent
            Get
                Return m_raster.Extent
            End Get
        End Property

    End Class

    Public Class Pnt
        Implements IPnt

        Private ReadOnly m_x As Double

        Public Sub New(ByVal x As Double)
            m_x = x
        End Sub

        Public ReadOnly Property X As Double Implements IPnt.X
            Get
                Return m_x
            End Get
        End Property

    End Class

End Namespace

Namespace ESRI.ArcGIS.Carto

    ''' <summary>A layer that draws a grid; identify gives the value of the cell under a point.</summary>
    Public Class RasterLayerClass
        Implements RasterLayer, IIdentify, IDataset

        Private m_raster As Raster
        Private m_name As String

        ''' <summary>The layer's name; the dataset's name until one is given.</summary>
        Public Property Name As String Implements ILayer.Name
            Get
                If m_name Is Nothing AndAlso m_raster IsNot Nothing AndAlso m_raster.Dataset IsNot Nothing Then Return m_raster.Dataset.Name
                Return m_name
            End Get
            Set(ByVal value As String)
                m_name = value
            End Set
        End Property

        Public Sub CreateFromRaster(ByVal raster As IRaster) Implements IRasterLayer.CreateFromRaster
            m_raster = CType(raster, Raster)
        End Sub

        Public ReadOnly Property Raster As IRaster Implements IRasterLayer.Raster
            Get
                Return m_raster
            End Get
        End Property

        ''' <summary>
        ''' One identify object for a point on the grid: its map tip is the cell value, or "NoData";
        ''' Nothing when the point is off the grid.
        ''' </summary>
        Public Function Identify(ByVal pGeom As IGeometry) As IArray Implements IIdentify.Identify
            Dim point As IPoint = TryCast(pGeom, IPoint)
            If point Is Nothing Then point = CType(NtsGeometry.FromNts(NtsGeometry.ToNts(pGeom).InteriorPoint), IPoint)
            Dim c, r As Integer
            Dim v As Double = m_raster.ValueAt(point)
            If Double.IsNaN(v) AndAlso Not m_raster.CellOf(point.X, point.Y, c, r) Then Return Nothing
            Dim result As New ArrayClass
            result.Add(New RasterIdentifyObj(If(Double.IsNaN(v), "NoData", CStr(v))))
            Return result
        End Function

        Public Property BrowseName As String Implements IDataset.BrowseName
            Get
                Return DatasetName
            End Get
            Set(ByVal value As String)
                m_raster.Dataset.BrowseName = value
            End Set
        End Property

        Public Function CanDelete() As Boolean Implements IDataset.CanDelete
            Return m_raster.Dataset IsNot Nothing
        End Function

        Public Sub Delete() Implements IDataset.Delete
            m_raster.Dataset.Delete()
        End Sub

        ''' <summary>The name of the layer's dataset (the layer's name when the grid is not stored).</summary>
        Public ReadOnly Property DatasetName As String Implements IDataset.Name
            Get
                If m_raster.Dataset Is Nothing Then Return Name
                Return m_raster.Dataset.Name
            End Get
        End Property

        Public ReadOnly Property Workspace As IWorkspace Implements IDataset.Workspace
            Get
                If m_raster.Dataset Is Nothing Then Return Nothing
                Return m_raster.Dataset.Workspace
            End Get
        End Property

    End Class

    Public Class RasterIdentifyObj
        Implements IRasterIdentifyObj

        Private ReadOnly m_mapTip As String

        Public Sub New(ByVal mapTip As String)
            m_mapTip = mapTip
        End Sub

        Public ReadOnly Property MapTip As String Implements IRasterIdentifyObj.MapTip
            Get
                Return m_mapTip
            End Get
        End Property

    End Class

End Namespace

Namespace ESRI.ArcGIS.DataSourcesGDB

    Public Class ScratchWorkspaceFactoryClass
        Implements ScratchWorkspaceFactory

        ''' <summary>The workspace of the folder "scratch" in the temporary folder.</summary>
        Friend Shared Function Scratch() As Workspace
            Return Workspace.Open(IO.Path.Combine(IO.Path.GetTempPath(), "scratch"))
        End Function

        Public ReadOnly Property DefaultScratchWorkspace As IWorkspace Implements IScratchWorkspaceFactory.DefaultScratchWorkspace
            Get
                Return Scratch()
            End Get
        End Property

    End Class

End Namespace

Namespace ESRI.ArcGIS.GeoAnalyst

    ''' <summary>
    ''' The raster analysis environment: the cells results are made on (those of the raster that
    ''' gave the cell size), the extent and mask outside which results are NoData, and the workspace
    ''' outputs go to. The operations use the default environment, which SetAsNewDefaultEnvironment sets.
    ''' </summary>
    Public Class RasterAnalysisClass
        Implements RasterAnalysis

        Private Shared s_default As New RasterAnalysisClass

        ''' <summary>The cells results are made on (Nothing: those of the first input).</summary>
        Friend Grid As Raster
        ''' <summary>Cells whose centre is outside are NoData (Nothing: no limit).</summary>
        Friend Area As NG.Envelope

        Public Property Mask As IGeoDataset Implements IRasterAnalysisEnvironment.Mask
        Public Property OutWorkspace As IWorkspace = ScratchWorkspaceFactoryClass.Scratch() Implements IRasterAnalysisEnvironment.OutWorkspace

        ''' <summary>A copy of the default environment.</summary>
        Friend Shared ReadOnly Property DefaultEnvironment As RasterAnalysisClass
            Get
                Return CType(s_default.MemberwiseClone(), RasterAnalysisClass)
            End Get
        End Property

        Public Sub SetAsNewDefaultEnvironment() Implements IRasterAnalysisEnvironment.SetAsNewDefaultEnvironment
            s_default = CType(MemberwiseClone(), RasterAnalysisClass)
        End Sub

        ''' <summary>Back to no cell size, extent or mask, and the scratch workspace.</summary>
        Public Sub Reset() Implements IRasterAnalysisEnvironment.Reset
            Grid = Nothing
            Area = Nothing
            Mask = Nothing
            OutWorkspace = ScratchWorkspaceFactoryClass.Scratch()
        End Sub

        ''' <summary>The cells of the raster given become those results are made on.</summary>
        Public Sub SetCellSize(ByVal envType As esriRasterEnvSettingEnum, Optional ByRef cellSizeProvider As Object = Nothing) Implements IRasterAnalysisEnvironment.SetCellSize
            Grid = Raster.GridOf(cellSizeProvider)
        End Sub

        ''' <summary>The extent: an envelope or a dataset's extent; a snap raster gives the cells.</summary>
        Public Sub SetExtent(ByVal envType As esriRasterEnvSettingEnum, Optional ByRef extentProvider As Object = Nothing, Optional ByRef snapRasterData As Object = Nothing) Implements IRasterAnalysisEnvironment.SetExtent
            Dim env As IEnvelope = If(TypeOf extentProvider Is IGeoDataset, CType(extentProvider, IGeoDataset).Extent, CType(extentProvider, IEnvelope))
            Area = If(env Is Nothing, Nothing, NtsGeometry.ToNts(env).EnvelopeInternal)
            If snapRasterData IsNot Nothing Then Grid = Raster.GridOf(snapRasterData)
        End Sub

        ''' <summary>Whether a cell centre lies in the extent and on a cell of the mask that has data.</summary>
        Friend Function Allows(ByVal x As Double, ByVal y As Double) As Boolean
            If Area IsNot Nothing AndAlso Not Area.Covers(x, y) Then Return False
            Return Mask Is Nothing OrElse Not Double.IsNaN(Raster.GridOf(Mask).ValueAt(x, y))
        End Function

        ''' <summary>
        ''' A grid of the features' field values on the environment's cells (or, with none, on
        ''' cells of a 250th of the features' extent), NoData outside the extent.
        ''' </summary>
        Friend Function Rasterize(ByVal features As IGeoDataset) As Raster
            Dim desc As FeatureClassDescriptorClass = CType(features, FeatureClassDescriptorClass)
            Dim grid As Raster
            If Me.Grid IsNot Nothing Then
                grid = New Raster(Me.Grid.Columns, Me.Grid.Rows, Me.Grid.XMin, Me.Grid.YMin, Me.Grid.CellSize)
                grid.SpatialReference = Me.Grid.SpatialReference
            Else
                Dim e As NG.Envelope = NtsGeometry.ToNts(desc.DescribedClass.Extent).EnvelopeInternal
                Dim size As Double = Math.Min(e.Width, e.Height) / 250
                grid = New Raster(CInt(Math.Ceiling(e.Width / size)), CInt(Math.Ceiling(e.Height / size)), e.MinX, e.MinY, size)
                grid.SpatialReference = desc.SpatialReference
            End If
            RasterConversionOpClass.Burn(desc, grid)
            For c As Integer = 0 To grid.Columns - 1
                For r As Integer = 0 To grid.Rows - 1
                    If Area IsNot Nothing AndAlso Not Area.Covers(grid.CentreX(c), grid.CentreY(r)) Then grid.Value(c, r) = Double.NaN
                Next
            Next
            Return grid
        End Function

    End Class

    ''' <summary>Features to grids and grids to point features.</summary>
    Public Class RasterConversionOpClass
        Implements RasterConversionOp

        ''' <summary>
        ''' Writes each feature's field value into the cells of the grid whose centre lies in it (a
        ''' later feature over an earlier one). A text field gives the values 1, 2, … in the order of
        ''' the texts, which the grid's attribute field of the same name holds.
        ''' </summary>
        Friend Shared Sub Burn(ByVal desc As FeatureClassDescriptorClass, ByVal grid As Raster)
            Dim fc As FeatureClass = desc.DescribedClass
            Dim index As Integer = fc.FindField(desc.FieldName)
            Dim type As esriFieldType = fc.Fields.Field(index).Type
            Dim features As List(Of IFeature) = desc.Features()
            Dim codes As New SortedDictionary(Of String, Integer)(StringComparer.Ordinal)
            grid.IsInteger = type = esriFieldType.esriFieldTypeInteger OrElse type = esriFieldType.esriFieldTypeSmallInteger OrElse
                             type = esriFieldType.esriFieldTypeOID OrElse type = esriFieldType.esriFieldTypeString
            If type = esriFieldType.esriFieldTypeString Then
                For Each f In features
                    If Not IsDBNull(f.Value(index)) Then codes(CStr(f.Value(index))) = 0
                Next
                grid.AddAttributeField(New Field(desc.FieldName, esriFieldType.esriFieldTypeString))
                Dim code As Integer = 0
                For Each key As String In codes.Keys.ToList()
                    code += 1
                    codes(key) = code
                    grid.Attribute(code, 0) = key
                Next
            End If
            For Each f In features
                If IsDBNull(f.Value(index)) OrElse f.Shape Is Nothing Then Continue For
                Dim v As Double = If(type = esriFieldType.esriFieldTypeString, codes(CStr(f.Value(index))), CDbl(f.Value(index)))
                Dim shape As IGeometry = f.Shape
                If grid.SpatialReference IsNot Nothing AndAlso CType(shape, GeometryBase).SpatialReference IsNot Nothing Then shape.Project(grid.SpatialReference)
                Dim g As NG.Geometry = NtsGeometry.ToNts(shape)
                Dim locator As New NetTopologySuite.Algorithm.Locate.IndexedPointInAreaLocator(g)
                Dim e As NG.Envelope = g.EnvelopeInternal
                Dim c0, r0, c1, r1 As Integer
                grid.CellOf(e.MinX, e.MaxY, c0, r0)
                grid.CellOf(e.MaxX, e.MinY, c1, r1)
                For c As Integer = Math.Max(0, c0) To Math.Min(grid.Columns - 1, c1)
                    For r As Integer = Math.Max(0, r0) To Math.Min(grid.Rows - 1, r1)
                        If locator.Locate(New NG.Coordinate(grid.CentreX(c), grid.CentreY(r))) <> NG.Location.Exterior Then grid.Value(c, r) = v
                    Next
                Next
            Next
        End Sub

        ''' <summary>A point feature class in the workspace: a point (POINTID, GRID_CODE) at each cell with data.</summary>
        Friend Shared Function ToPoints(ByVal grid As Raster, ByVal ws As IWorkspace, ByVal name As String) As FeatureClass
            Dim fc As FeatureClass = CType(ws, Workspace).CreateFeatureClass(name, esriGeometryType.esriGeometryPoint)
            fc.SpatialReference = grid.SpatialReference
            fc.AddField(New Field("POINTID", esriFieldType.esriFieldTypeInteger))
            fc.AddField(New Field("GRID_CODE", esriFieldType.esriFieldTypeDouble))
            For r As Integer = 0 To grid.Rows - 1
                For c As Integer = 0 To grid.Columns - 1
                    If Double.IsNaN(grid.Value(c, r)) Then Continue For
                    Dim f As IFeature = fc.CreateFeature()
                    Dim p As New PointClass(grid.CentreX(c), grid.CentreY(r))
                    p.SpatialReference = grid.SpatialReference
                    f.Shape = p
                    f.Value(fc.FindField("POINTID")) = f.OID
                    f.Value(fc.FindField("GRID_CODE")) = grid.Value(c, r)
                    f.Store()
                Next
            Next
            Return fc
        End Function

        Public Function RasterDataToPointFeatureData(ByVal inDataset As IGeoDataset, ByVal outWorkspace As IWorkspace, ByVal outName As String) As IGeoDataset Implements IConversionOp.RasterDataToPointFeatureData
            Return ToPoints(Raster.GridOf(inDataset), outWorkspace, outName)
        End Function

        ''' <summary>The features (a feature class descriptor) as a grid on the default environment's cells, stored as outName.</summary>
        Public Function ToRasterDataset(ByVal inDataset As IGeoDataset, ByVal format As String, ByVal outWorkspace As IWorkspace, ByVal outName As String) As IRasterDataset Implements IConversionOp.ToRasterDataset
            Return RasterDataset.Create(outWorkspace, outName, RasterAnalysisClass.DefaultEnvironment.Rasterize(inDataset))
        End Function

    End Class

    Public Class RasterConvertHelperClass
        Implements RasterConvertHelper

        ''' <summary>The features (a feature class descriptor) as a grid on the environment's cells.</summary>
        Public Function ToRaster1(ByVal pIn1 As IGeoDataset, ByVal rasterFormat As String, ByVal rasterEnv As IRasterAnalysisEnvironment) As IRaster Implements IRasterConvertHelper.ToRaster1
            Return CType(rasterEnv, RasterAnalysisClass).Rasterize(pIn1)
        End Function

        ''' <summary>A point at each cell with data, as a new feature class in the environment's workspace.</summary>
        Public Function ToShapefile(ByVal inputRaster As IGeoDataset, ByVal geomType As esriGeometryType, ByVal environment As IRasterAnalysisEnvironment) As IFeatureClass Implements IRasterConvertHelper.ToShapefile
            If geomType <> esriGeometryType.esriGeometryPoint Then Throw New NotSupportedException("Only points are made from grids.")
            Dim ws As Workspace = CType(environment.OutWorkspace, Workspace)
            Dim n As Integer = 0
            Do
                n += 1
            Loop While ws.OpenDataset("RasterT_" & n) IsNot Nothing
            Return RasterConversionOpClass.ToPoints(Raster.GridOf(inputRaster), ws, "RasterT_" & n)
        End Function

    End Class

End Namespace

Namespace ESRI.ArcGIS.SpatialAnalyst

    ''' <summary>What the operations share: results cell by cell, NoData outside the default environment.</summary>
    Friend Module CellMath

        ''' <summary>
        ''' A grid over the cells of template: at each cell centre the environment allows, the value
        ''' of f at the centre; NoData elsewhere.
        ''' </summary>
        Friend Function Compute(ByVal template As Raster, ByVal isInteger As Boolean, ByVal f As Func(Of Double, Double, Double)) As Raster
            Dim env As RasterAnalysisClass = RasterAnalysisClass.DefaultEnvironment
            Dim result As New Raster(template.Columns, template.Rows, template.XMin, template.YMin, template.CellSize)
            result.SpatialReference = template.SpatialReference
            result.IsInteger = isInteger
            For c As Integer = 0 To template.Columns - 1
                For r As Integer = 0 To template.Rows - 1
                    Dim x As Double = template.CentreX(c), y As Double = template.CentreY(r)
                    If env.Allows(x, y) Then result.Value(c, r) = f(x, y)
                Next
            Next
            Return result
        End Function

        ''' <summary>A grid as the environment lets the operations see it.</summary>
        Friend Function Masked(ByVal data As IGeoDataset) As Raster
            Dim g As Raster = Raster.GridOf(data)
            Return Compute(g, g.IsInteger, Function(x, y) g.ValueAt(x, y))
        End Function

        ''' <summary>The D8 flow direction codes and the column and row each points to: E, SE, S, SW, W, NW, N, NE.</summary>
        Friend ReadOnly D8Codes As Integer() = {1, 2, 4, 8, 16, 32, 64, 128}
        Friend ReadOnly D8ColumnSteps As Integer() = {1, 1, 0, -1, -1, -1, 0, 1}
        Friend ReadOnly D8RowSteps As Integer() = {0, 1, 1, 1, 0, -1, -1, -1}

        ''' <summary>The column and row steps of a D8 flow direction; False for any other value.</summary>
        Friend Function D8Step(ByVal code As Double, ByRef dc As Integer, ByRef dr As Integer) As Boolean
            Dim i As Integer = Array.FindIndex(D8Codes, Function(k) k = code)
            If i < 0 Then Return False
            dc = D8ColumnSteps(i)
            dr = D8RowSteps(i)
            Return True
        End Function

        ''' <summary>
        ''' The cells from (c, r) down the D8 directions of grid, up to the last cell whose direction
        ''' leads off the grid, to NoData or back onto the path; as column + row × Columns.
        ''' </summary>
        Friend Function Downstream(ByVal grid As Raster, ByVal c As Integer, ByVal r As Integer, ByVal stopAt As Func(Of Integer, Boolean)) As List(Of Integer)
            Dim path As New List(Of Integer)
            Dim seen As New HashSet(Of Integer)
            Do
                path.Add(c + r * grid.Columns)
                seen.Add(c + r * grid.Columns)
                If stopAt(c + r * grid.Columns) Then Exit Do
                Dim dc, dr As Integer
                If Not D8Step(grid.Value(c, r), dc, dr) Then Exit Do
                Dim nc As Integer = c + dc, nr As Integer = r + dr
                If nc < 0 OrElse nr < 0 OrElse nc >= grid.Columns OrElse nr >= grid.Rows OrElse Double.IsNaN(grid.Value(nc, nr)) OrElse seen.Contains(nc + nr * grid.Columns) Then Exit Do
                c = nc
                r = nr
            Loop
            Return path
        End Function

        ''' <summary>The length of the step between two neighbouring cells (index column + row × Columns).</summary>
        Friend Function StepLength(ByVal grid As Raster, ByVal a As Integer, ByVal b As Integer) As Double
            Dim diagonal As Boolean = a Mod grid.Columns <> b Mod grid.Columns AndAlso a \ grid.Columns <> b \ grid.Columns
            Return If(diagonal, Math.Sqrt(2), 1) * grid.CellSize
        End Function

    End Module

    Public Class RasterConditionalOpClass
        Implements RasterConditionalOp

        ''' <summary>NoData where the condition is NoData or not 0; elsewhere the value of falseRaster.</summary>
        Public Function SetNull(ByVal conditionalRaster As IGeoDataset, ByVal falseRaster As IGeoDataset) As IGeoDataset Implements IConditionalOp.SetNull
            Dim condition As Raster = Raster.GridOf(conditionalRaster), other As Raster = Raster.GridOf(falseRaster)
            Return Compute(condition, other.IsInteger, Function(x, y) If(condition.ValueAt(x, y) = 0, other.ValueAt(x, y), Double.NaN))
        End Function

    End Class

    Public Class RasterDistanceOpClass
        Implements RasterDistanceOp

        ''' <summary>
        ''' For each source point, the line through the centres of the cells down the D8 directions
        ''' of backlink (a flow direction grid), from the point's cell to the last cell with data on
        ''' the way; distance is not read. A point whose cell leads nowhere gives no line.
        ''' </summary>
        Public Function CostPathAsPolyline(ByVal sourcePoints As IPointCollection, ByVal distance As IGeoDataset, ByVal backlink As IGeoDataset) As IGeometryCollection Implements IDistanceOp.CostPathAsPolyline
            Dim grid As Raster = Masked(backlink)
            Dim result As New GeometryBag
            For Each p As NG.Coordinate In NtsGeometry.ToNts(CType(sourcePoints, IGeometry)).Coordinates
                Dim c, r As Integer
                If Not grid.CellOf(p.X, p.Y, c, r) OrElse Double.IsNaN(grid.Value(c, r)) Then Continue For
                Dim path As List(Of Integer) = Downstream(grid, c, r, Function(i) False)
                If path.Count < 2 Then Continue For
                Dim line = NtsGeometry.Factory.CreateLineString(path.Select(Function(i) New NG.Coordinate(grid.CentreX(i Mod grid.Columns), grid.CentreY(i \ grid.Columns))).ToArray())
                Dim polyline As New Polyline(line)
                polyline.SpatialReference = grid.SpatialReference
                result.AddGeometry(polyline)
            Next
            Return result
        End Function

    End Class

    Public Class RasterExtractionOpClass
        Implements RasterExtractionOp

        ''' <summary>
        ''' The grid's cells whose centres fall inside the polygon (or outside it), on the same cells,
        ''' NoData elsewhere; an integer grid keeps its attributes, its counts are those of the cells kept.
        ''' </summary>
        Public Function Polygon(ByVal inRaster As IGeoDataset, ByVal inPolygon As IPolygon, ByVal selectInside As Boolean) As IGeoDataset Implements IExtractionOp.Polygon
            Dim grid As Raster = Raster.GridOf(inRaster)
            Dim area = NetTopologySuite.Geometries.Prepared.PreparedGeometryFactory.Prepare(NtsGeometry.ToNts(inPolygon))
            Dim result As Raster = grid.Derive(grid.IsInteger)
            For r As Integer = 0 To grid.Rows - 1
                For c As Integer = 0 To grid.Columns - 1
                    If area.Contains(NtsGeometry.Factory.CreatePoint(New NG.Coordinate(grid.CentreX(c), grid.CentreY(r)))) = selectInside Then
                        result.Value(c, r) = grid.Value(c, r)
                    End If
                Next
            Next
            Return result
        End Function
    End Class

    Public Class RasterHydrologyOpClass
        Implements RasterHydrologyOp

        ''' <summary>
        ''' Downstream: for each cell, the length of the way down its D8 directions (a diagonal step
        ''' √2 cell sizes) to the last cell with data; that cell has 0. No weights.
        ''' </summary>
        Public Function FlowLength(ByVal directionRaster As IGeoDataset, ByVal downstream As Boolean, Optional ByRef weightRaster As Object = Nothing) As IGeoDataset Implements IHydrologyOp.FlowLength
            If Not downstream OrElse weightRaster IsNot Nothing Then Throw New NotSupportedException("Only the unweighted downstream flow length is made.")
            Dim grid As Raster = Masked(directionRaster)
            Dim result As Raster = grid.Derive(False)
            Dim done As Func(Of Integer, Boolean) = Function(i) Not Double.IsNaN(result.Value(i Mod grid.Columns, i \ grid.Columns))
            For c As Integer = 0 To grid.Columns - 1
                For r As Integer = 0 To grid.Rows - 1
                    If Double.IsNaN(grid.Value(c, r)) OrElse done(c + r * grid.Columns) Then Continue For
                    Dim path As List(Of Integer) = CellMath.Downstream(grid, c, r, done)
                    Dim last As Integer = path(path.Count - 1)
                    Dim length As Double = If(done(last), result.Value(last Mod grid.Columns, last \ grid.Columns), 0)
                    For i As Integer = path.Count - 1 To 0 Step -1
                        If i < path.Count - 1 Then length += StepLength(grid, path(i), path(i + 1))
                        result.Value(path(i) Mod grid.Columns, path(i) \ grid.Columns) = length
                    Next
                Next
            Next
            Return result
        End Function

    End Class

    Public Class RasterMakerOpClass
        Implements RasterMakerOp

        ''' <summary>The value on every cell of the environment (whole, when makeInteger).</summary>
        Public Function MakeConstant(ByVal constantValue As Double, ByVal makeInteger As Boolean) As IGeoDataset Implements IRasterMakerOp.MakeConstant
            Dim grid As Raster = RasterAnalysisClass.DefaultEnvironment.Grid
            If grid Is Nothing Then Throw New InvalidOperationException("The analysis environment has no cell size.")
            Dim v As Double = If(makeInteger, Math.Truncate(constantValue), constantValue)
            Return Compute(grid, makeInteger, Function(x, y) v)
        End Function

    End Class

    Public Class RasterMathOpsClass
        Implements RasterMathOps, ILogicalOp

        ''' <summary>1 where the first value is at most the second, else 0; NoData where either is.</summary>
        Public Function LessThanEqual(ByVal inRaster1 As IGeoDataset, ByVal inRaster2 As IGeoDataset) As IGeoDataset Implements ILogicalOp.LessThanEqual
            Return Compare(inRaster1, inRaster2, Function(a, b) a <= b)
        End Function

        ''' <summary>1 where the values differ, else 0; NoData where either is.</summary>
        Public Function NotEqual(ByVal inRaster1 As IGeoDataset, ByVal inRaster2 As IGeoDataset) As IGeoDataset Implements ILogicalOp.NotEqual
            Return Compare(inRaster1, inRaster2, Function(a, b) a <> b)
        End Function

        Private Shared Function Compare(ByVal inRaster1 As IGeoDataset, ByVal inRaster2 As IGeoDataset, ByVal test As Func(Of Double, Double, Boolean)) As Raster
            Dim a As Raster = Raster.GridOf(inRaster1), b As Raster = Raster.GridOf(inRaster2)
            Return Compute(a, True, Function(x, y)
                                        Dim va As Double = a.ValueAt(x, y), vb As Double = b.ValueAt(x, y)
                                        If Double.IsNaN(va) OrElse Double.IsNaN(vb) Then Return Double.NaN
                                        Return If(test(va, vb), 1, 0)
                                    End Function)
        End Function

    End Class

    Public Class RasterZonalOpClass
        Implements RasterZonalOp

        ''' <summary>The count, minimum, maximum, sum and sum of squares of the values of a zone.</summary>
        Private Class ZoneStats
            Public Count As Integer
            Public Min As Double = Double.MaxValue
            Public Max As Double = Double.MinValue
            Public Sum As Double
            Public SumSquares As Double
            Public HasNoData As Boolean
        End Class

        ''' <summary>The statistics of the values of each zone, over the cells of the zones grid that the environment allows.</summary>
        Private Shared Function Statistics(ByVal zones As Raster, ByVal values As Raster, ByVal env As RasterAnalysisClass) As SortedDictionary(Of Integer, ZoneStats)
            Dim stats As New SortedDictionary(Of Integer, ZoneStats)
            For c As Integer = 0 To zones.Columns - 1
                For r As Integer = 0 To zones.Rows - 1
                    Dim x As Double = zones.CentreX(c), y As Double = zones.CentreY(r)
                    If Double.IsNaN(zones.Value(c, r)) OrElse (env IsNot Nothing AndAlso Not env.Allows(x, y)) Then Continue For
                    Dim zone As Integer = CInt(zones.Value(c, r))
                    If Not stats.ContainsKey(zone) Then stats(zone) = New ZoneStats
                    Dim v As Double = values.ValueAt(x, y)
                    If Double.IsNaN(v) Then
                        stats(zone).HasNoData = True
                        Continue For
                    End If
                    stats(zone).Count += 1
                    stats(zone).Min = Math.Min(stats(zone).Min, v)
                    stats(zone).Max = Math.Max(stats(zone).Max, v)
                    stats(zone).Sum += v
                    stats(zone).SumSquares += v * v
                Next
            Next
            Return stats
        End Function

        ''' <summary>Each cell of a zone gets the zone's maximum or minimum value (NoData for a zone with NoData unless ignored).</summary>
        Public Function ZonalStatistics(ByVal zoneDataset As IGeoDataset, ByVal valueRaster As IGeoDataset, ByVal statisticsType As esriGeoAnalysisStatisticsEnum, ByVal ignoreNoData As Boolean) As IGeoDataset Implements IZonalOp.ZonalStatistics
            If statisticsType <> esriGeoAnalysisStatisticsEnum.esriGeoAnalysisStatsMaximum AndAlso statisticsType <> esriGeoAnalysisStatisticsEnum.esriGeoAnalysisStatsMinimum Then
                Throw New NotSupportedException("Only the zonal maximum and minimum are made.")
            End If
            Dim zones As Raster = Raster.GridOf(zoneDataset), values As Raster = Raster.GridOf(valueRaster)
            Dim stats = Statistics(zones, values, RasterAnalysisClass.DefaultEnvironment)
            Return Compute(zones, values.IsInteger, Function(x, y)
                                                         Dim z As Double = zones.ValueAt(x, y)
                                                         If Double.IsNaN(z) OrElse Not stats.ContainsKey(CInt(z)) Then Return Double.NaN
                                                         Dim s As ZoneStats = stats(CInt(z))
                                                         If s.Count = 0 OrElse (s.HasNoData AndAlso Not ignoreNoData) Then Return Double.NaN
                                                         Return If(statisticsType = esriGeoAnalysisStatisticsEnum.esriGeoAnalysisStatsMaximum, s.Max, s.Min)
                                                     End Function)
        End Function

        ''' <summary>The zonal statistics table, in the default environment's workspace.</summary>
        Public Function ZonalStatisticsAsTable(ByVal zoneDataset As IGeoDataset, ByVal valueRaster As IGeoDataset, ByVal ignoreNoData As Boolean) As ITable Implements IZonalOp.ZonalStatisticsAsTable
            Dim ws As Workspace = CType(RasterAnalysisClass.DefaultEnvironment.OutWorkspace, Workspace)
            Dim n As Integer = 0
            Do
                n += 1
            Loop While ws.OpenDataset("ZonalSt_" & n) IsNot Nothing
            Return ZonalStatisticsTable(zoneDataset, valueRaster, ignoreNoData, ws, "ZonalSt_" & n)
        End Function

        ''' <summary>
        ''' Stand-in only: the table outName in outWorkspace with a row per zone that has cells with
        ''' data: VALUE (the zone), COUNT, AREA, MIN, MAX, RANGE, MEAN, STD (population), SUM of the
        ''' values of the cells whose centres lie in the zone; a zone with NoData cells has no row
        ''' unless ignoreNoData. Zones are an integer grid, or features (a feature class descriptor:
        ''' the zone is the field's value) put on the value grid's cells.
        ''' </summary>
        Public Shared Function ZonalStatisticsTable(ByVal zones As IGeoDataset, ByVal values As IGeoDataset, ByVal ignoreNoData As Boolean, ByVal outWorkspace As IWorkspace, ByVal outName As String) As ITable
            Dim valueGrid As Raster = Raster.GridOf(values)
            Dim zoneGrid As Raster
            If TypeOf zones Is FeatureClassDescriptorClass Then
                zoneGrid = valueGrid.Derive(True)
                RasterConversionOpClass.Burn(CType(zones, FeatureClassDescriptorClass), zoneGrid)
            Else
                zoneGrid = Raster.GridOf(zones)
            End If
            Dim table As Table = CType(outWorkspace, Workspace).CreateTable(outName)
            Dim names As String() = {"VALUE", "COUNT", "AREA", "MIN", "MAX", "RANGE", "MEAN", "STD", "SUM"}
            For Each name In names
                table.AddField(New Field(name, If(name = "VALUE" OrElse name = "COUNT", esriFieldType.esriFieldTypeInteger, esriFieldType.esriFieldTypeDouble)))
            Next
            For Each kv In Statistics(zoneGrid, valueGrid, Nothing)
                Dim s As ZoneStats = kv.Value
                If s.Count = 0 OrElse (s.HasNoData AndAlso Not ignoreNoData) Then Continue For
                Dim mean As Double = s.Sum / s.Count
                Dim row As IRow = table.CreateRow()
                Dim cells As Object() = {kv.Key, s.Count, s.Count * valueGrid.CellSize ^ 2, s.Min, s.Max, s.Max - s.Min, mean,
                                         Math.Sqrt(Math.Max(0, s.SumSquares / s.Count - mean * mean)), s.Sum}
                For i As Integer = 0 To names.Length - 1
                    row.Value(table.FindField(names(i))) = cells(i)
                Next
                row.Store()
            Next
            Return table
        End Function

    End Class

End Namespace
