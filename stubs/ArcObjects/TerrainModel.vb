' Stand-in for the terrain-preprocessing geoprocessing model that the config names (TerrainPrepro/
' PreproMethods) and GeoProcessor.Execute runs: from a DEM it makes the filled DEM, the D8 flow
' direction, the flow accumulation, the stream grid, the stream links and the catchment grid, as
' the hydrology tools of Spatial Analyst do.
Imports System.Globalization
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.DataSourcesRaster
Imports ESRI.ArcGIS.SpatialAnalyst

Namespace ESRI.ArcGIS.Geoprocessing

    ''' <summary>
    ''' The terrain-preprocessing model on grids of values by row (top first) and column; NaN is
    ''' NoData.
    ''' </summary>
    Friend NotInheritable Class TerrainModel

        ''' <summary>The D8 codes and the row and column each points to: E, SE, S, SW, W, NW, N, NE.</summary>
        Private Shared ReadOnly s_codes As Integer() = CellMath.D8Codes
        Private Shared ReadOnly s_dr As Integer() = CellMath.D8RowSteps
        Private Shared ReadOnly s_dc As Integer() = CellMath.D8ColumnSteps
        ''' <summary>The order an edge cell looks for a way out: straight out first.</summary>
        Private Shared ReadOnly s_outward As Integer() = {0, 2, 4, 6, 1, 3, 5, 7}

        ''' <summary>
        ''' Runs the model: args 0 the DEM path (folder and name of a grid), args 1 the stream
        ''' threshold in cells. The grids Fil, Fdr, Fac, Str, StrLnk and Cat are stored beside the
        ''' DEM, in place of grids of those names, and added to the map.
        ''' </summary>
        Friend Shared Sub Run(ByVal args As List(Of Object), ByVal result As GeoProcessorResult)
            Dim path As String = CStr(args(0))
            Dim ws As Workspace = Workspace.Open(IO.Path.GetDirectoryName(path))
            Dim dem As RasterDataset = TryCast(ws.OpenDataset(IO.Path.GetFileName(path)), RasterDataset)
            If dem Is Nothing Then Throw New ArgumentException("ERROR 000865: Input raster: " & path & " does not exist.")
            Dim threshold As Double
            If Not Double.TryParse(CStr(args(1)), NumberStyles.Float, CultureInfo.InvariantCulture, threshold) OrElse threshold <= 0 Then
                Throw New ArgumentException("ERROR 000622: Stream threshold: " & CStr(args(1)) & " is not a number greater than zero.")
            End If
            Dim grid As Raster = CType(dem.CreateDefaultRaster(), Raster)
            Dim z(grid.Rows - 1, grid.Columns - 1) As Double
            For r As Integer = 0 To grid.Rows - 1
                For c As Integer = 0 To grid.Columns - 1
                    z(r, c) = grid.Value(c, r)
                Next
            Next
            Dim fil As Double(,) = Fill(z)
            Dim fdr As Double(,) = FlowDirection(fil, grid.CellSize, grid.CellSize)
            Dim fac As Double(,) = FlowAccumulation(fdr)
            Dim str As Double(,) = StreamDefinition(fac, threshold)
            Dim lnk As Double(,) = StreamLinks(str, fdr)
            Save(ws, "Fil", grid, fil, False, result)
            Save(ws, "Fdr", grid, fdr, True, result)
            Save(ws, "Fac", grid, fac, True, result)
            Save(ws, "Str", grid, str, True, result)
            Save(ws, "StrLnk", grid, lnk, True, result)
            Save(ws, "Cat", grid, Catchments(lnk, fdr), True, result)
        End Sub

        ''' <summary>Stores the values as a grid over the cells of template, in place of one of that name, and adds it to the map.</summary>
        Private Shared Sub Save(ByVal ws As Workspace, ByVal name As String, ByVal template As Raster, ByVal values As Double(,), ByVal isInteger As Boolean, ByVal result As GeoProcessorResult)
            If ws.OpenDataset(name) IsNot Nothing Then ws.DeleteDataset(name)
            Dim grid As New Raster(template.Columns, template.Rows, template.XMin, template.YMin, template.CellSize)
            grid.SpatialReference = template.SpatialReference
            grid.IsInteger = isInteger
            For r As Integer = 0 To grid.Rows - 1
                For c As Integer = 0 To grid.Columns - 1
                    grid.Value(c, r) = values(r, c)
                Next
            Next
            RasterDataset.Create(ws, name, grid)
            Dim layer As New RasterLayerClass
            layer.CreateFromRaster(grid)
            Dim app As ESRI.ArcGIS.Framework.Application = ESRI.ArcGIS.Framework.Application.Current
            If app IsNot Nothing Then CType(app.Document, ESRI.ArcGIS.ArcMapUI.IMxDocument).FocusMap.AddLayer(layer)
            result.AddMessage(0, name & " created in " & ws.PathName & ".")
        End Sub

        Private Shared Function Inside(ByVal z As Double(,), ByVal r As Integer, ByVal c As Integer) As Boolean
            Return r >= 0 AndAlso c >= 0 AndAlso r < z.GetLength(0) AndAlso c < z.GetLength(1) AndAlso Not Double.IsNaN(z(r, c))
        End Function

        ''' <summary>
        ''' Fill: every sink raised to the level where it spills (priority flood from the cells on
        ''' the edge of the data).
        ''' </summary>
        Friend Shared Function Fill(ByVal z As Double(,)) As Double(,)
            Dim rows As Integer = z.GetLength(0), cols As Integer = z.GetLength(1)
            Dim filled As Double(,) = CType(z.Clone(), Double(,))
            Dim done(rows - 1, cols - 1) As Boolean
            Dim open As New SortedSet(Of Tuple(Of Double, Integer))
            For r As Integer = 0 To rows - 1
                For c As Integer = 0 To cols - 1
                    If Not Inside(z, r, c) Then Continue For
                    For k As Integer = 0 To 7
                        If Not Inside(z, r + s_dr(k), c + s_dc(k)) Then
                            done(r, c) = True
                            open.Add(Tuple.Create(z(r, c), r * cols + c))
                            Exit For
                        End If
                    Next
                Next
            Next
            While open.Count > 0
                Dim lowest As Tuple(Of Double, Integer) = open.Min
                open.Remove(lowest)
                Dim r0 As Integer = lowest.Item2 \ cols, c0 As Integer = lowest.Item2 Mod cols
                For k As Integer = 0 To 7
                    Dim r As Integer = r0 + s_dr(k), c As Integer = c0 + s_dc(k)
                    If Not Inside(z, r, c) OrElse done(r, c) Then Continue For
                    done(r, c) = True
                    filled(r, c) = Math.Max(z(r, c), filled(r0, c0))
                    open.Add(Tuple.Create(filled(r, c), r * cols + c))
                Next
            End While
            Return filled
        End Function

        ''' <summary>
        ''' Flow direction (D8): the code of the neighbour with the steepest drop (the first of equal
        ''' drops). A cell on the edge of the data with no drop flows out of it; a cell of a flat
        ''' flows to the neighbour of the same height nearest to where the flat drains.
        ''' </summary>
        Friend Shared Function FlowDirection(ByVal z As Double(,), ByVal cellWidth As Double, ByVal cellHeight As Double) As Double(,)
            Dim rows As Integer = z.GetLength(0), cols As Integer = z.GetLength(1)
            Dim dir(rows - 1, cols - 1) As Double
            Dim drained As New Queue(Of Integer)
            For r As Integer = 0 To rows - 1
                For c As Integer = 0 To cols - 1
                    dir(r, c) = If(Inside(z, r, c), 0, Double.NaN)
                    If Double.IsNaN(dir(r, c)) Then Continue For
                    Dim steepest As Double = 0
                    For k As Integer = 0 To 7
                        If Not Inside(z, r + s_dr(k), c + s_dc(k)) Then Continue For
                        Dim drop As Double = (z(r, c) - z(r + s_dr(k), c + s_dc(k))) / Math.Sqrt((s_dr(k) * cellHeight) ^ 2 + (s_dc(k) * cellWidth) ^ 2)
                        If drop > steepest Then
                            steepest = drop
                            dir(r, c) = s_codes(k)
                        End If
                    Next
                    If dir(r, c) = 0 Then
                        For Each k As Integer In s_outward
                            If Not Inside(z, r + s_dr(k), c + s_dc(k)) Then
                                dir(r, c) = s_codes(k)
                                Exit For
                            End If
                        Next
                    End If
                    If dir(r, c) <> 0 Then drained.Enqueue(r * cols + c)
                Next
            Next
            ' Flats: outward from the cells that drain, one ring at a time.
            While drained.Count > 0
                Dim cell As Integer = drained.Dequeue()
                Dim r0 As Integer = cell \ cols, c0 As Integer = cell Mod cols
                For k As Integer = 0 To 7
                    Dim r As Integer = r0 + s_dr(k), c As Integer = c0 + s_dc(k)
                    If Not Inside(z, r, c) OrElse dir(r, c) <> 0 OrElse z(r, c) <> z(r0, c0) Then Continue For
                    dir(r, c) = s_codes((k + 4) Mod 8)
                    drained.Enqueue(r * cols + c)
                Next
            End While
            Return dir
        End Function

        ''' <summary>The cell a cell flows into (row * columns + column), or -1 when it flows out of the data.</summary>
        Private Shared Function Downstream(ByVal dir As Double(,), ByVal r As Integer, ByVal c As Integer) As Integer
            Dim k As Integer = Array.IndexOf(s_codes, CInt(dir(r, c)))
            If k < 0 OrElse Not Inside(dir, r + s_dr(k), c + s_dc(k)) Then Return -1
            Return (r + s_dr(k)) * dir.GetLength(1) + c + s_dc(k)
        End Function

        ''' <summary>The cells with data, each after every cell that flows into it.</summary>
        Private Shared Function UpstreamFirst(ByVal dir As Double(,)) As List(Of Integer)
            Dim rows As Integer = dir.GetLength(0), cols As Integer = dir.GetLength(1)
            Dim inflows(rows * cols - 1) As Integer
            For r As Integer = 0 To rows - 1
                For c As Integer = 0 To cols - 1
                    If Inside(dir, r, c) AndAlso Downstream(dir, r, c) >= 0 Then inflows(Downstream(dir, r, c)) += 1
                Next
            Next
            Dim order As New List(Of Integer)
            For cell As Integer = 0 To rows * cols - 1
                If Inside(dir, cell \ cols, cell Mod cols) AndAlso inflows(cell) = 0 Then order.Add(cell)
            Next
            Dim i As Integer = 0
            While i < order.Count
                Dim down As Integer = Downstream(dir, order(i) \ cols, order(i) Mod cols)
                i += 1
                If down < 0 Then Continue While
                inflows(down) -= 1
                If inflows(down) = 0 Then order.Add(down)
            End While
            Return order
        End Function

        ''' <summary>Flow accumulation: the number of cells that flow into each cell.</summary>
        Friend Shared Function FlowAccumulation(ByVal dir As Double(,)) As Double(,)
            Dim cols As Integer = dir.GetLength(1)
            Dim acc(dir.GetLength(0) - 1, cols - 1) As Double
            For r As Integer = 0 To dir.GetLength(0) - 1
                For c As Integer = 0 To cols - 1
                    If Not Inside(dir, r, c) Then acc(r, c) = Double.NaN
                Next
            Next
            For Each cell As Integer In UpstreamFirst(dir)
                Dim down As Integer = Downstream(dir, cell \ cols, cell Mod cols)
                If down >= 0 Then acc(down \ cols, down Mod cols) += acc(cell \ cols, cell Mod cols) + 1
            Next
            Return acc
        End Function

        ''' <summary>Stream definition: 1 where the accumulation reaches the threshold, else NoData.</summary>
        Friend Shared Function StreamDefinition(ByVal acc As Double(,), ByVal threshold As Double) As Double(,)
            Dim str(acc.GetLength(0) - 1, acc.GetLength(1) - 1) As Double
            For r As Integer = 0 To acc.GetLength(0) - 1
                For c As Integer = 0 To acc.GetLength(1) - 1
                    str(r, c) = If(acc(r, c) >= threshold, 1, Double.NaN)
                Next
            Next
            Return str
        End Function

        ''' <summary>
        ''' Stream links: a link starts at a stream cell that does not have exactly one stream cell
        ''' flowing into it (a head or a junction); links are numbered from 1 in the order their
        ''' first cells come row by row, and go on downstream to the next link.
        ''' </summary>
        Friend Shared Function StreamLinks(ByVal str As Double(,), ByVal dir As Double(,)) As Double(,)
            Dim rows As Integer = str.GetLength(0), cols As Integer = str.GetLength(1)
            Dim inflows(rows * cols - 1) As Integer
            For r As Integer = 0 To rows - 1
                For c As Integer = 0 To cols - 1
                    Dim down As Integer = Downstream(dir, r, c)
                    If Inside(str, r, c) AndAlso down >= 0 Then inflows(down) += 1
                Next
            Next
            Dim lnk(rows - 1, cols - 1) As Double
            For r As Integer = 0 To rows - 1
                For c As Integer = 0 To cols - 1
                    lnk(r, c) = Double.NaN
                Next
            Next
            Dim id As Integer = 0
            For cell As Integer = 0 To rows * cols - 1
                If Not Inside(str, cell \ cols, cell Mod cols) OrElse inflows(cell) = 1 Then Continue For
                id += 1
                Dim at As Integer = cell
                Do
                    lnk(at \ cols, at Mod cols) = id
                    at = Downstream(dir, at \ cols, at Mod cols)
                Loop While at >= 0 AndAlso Inside(str, at \ cols, at Mod cols) AndAlso inflows(at) = 1
            Next
            Return lnk
        End Function

        ''' <summary>Catchments: each cell takes the link of the first stream cell its flow reaches.</summary>
        Friend Shared Function Catchments(ByVal lnk As Double(,), ByVal dir As Double(,)) As Double(,)
            Dim cols As Integer = dir.GetLength(1)
            Dim cat As Double(,) = CType(lnk.Clone(), Double(,))
            Dim order As List(Of Integer) = UpstreamFirst(dir)
            order.Reverse()
            For Each cell As Integer In order
                Dim down As Integer = Downstream(dir, cell \ cols, cell Mod cols)
                If Double.IsNaN(cat(cell \ cols, cell Mod cols)) AndAlso down >= 0 Then cat(cell \ cols, cell Mod cols) = cat(down \ cols, down Mod cols)
            Next
            Return cat
        End Function

    End Class

End Namespace
