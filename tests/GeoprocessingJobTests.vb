Imports System.Windows.Forms
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports Example

''' <summary>
''' The jobs that run geoprocessing tools: Intersect Polygon Layers, Subbasin Parameters from
''' Features, Gage Thiessen Polygon and Gage Subbasin Intersect, clicked as ArcMap does.
''' </summary>
Public Class GeoprocessingJobTests

    ''' <summary>The feature layer of the map with this name.</summary>
    Private Shared Function MapLayer(ByVal host As Host, ByVal name As String) As IFeatureLayer
        ' Returns the first layer whose name matches, or Nothing when none does. A matching layer
        ' that is not a feature layer makes the CType throw.
        For i As Integer = 0 To host.Map.LayerCount - 1
            If host.Map.Layer(i).Name = name Then Return CType(host.Map.Layer(i), IFeatureLayer)
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' Each shape goes through NTS and its area is rounded to six places, so small floating errors
    ''' in the tools' output do not upset the exact comparisons. Every row must have a shape.
    ''' </summary>
    Private Shared Function Areas(ByVal layer As IFeatureLayer) As Double()
        Return Values(layer, "Shape").Select(Function(s) Math.Round(NtsGeometry.ToNts(CType(s, IGeometry)).Area, 6)).ToArray()
    End Function

    ''' <summary>Chooses the layers and field of the Subbasin Parameters from Features dialog and clicks OK.</summary>
    Private Shared Function ChooseVectorLayers(ByVal param As String, ByVal field As String, ByVal subbasin As String, ByVal intersect As String) As Action(Of Form)
        ' Each combo box is found by Name anywhere in the form and set by its item text. If no box
        ' has that Name, Find returns Nothing and the assignment throws.
        Return Sub(f)
                   Dialogs.Find(Of ComboBox)(f, Function(c) c.Name = "cboParamLayer").SelectedItem = param
                   Dialogs.Find(Of ComboBox)(f, Function(c) c.Name = "cboParamField").SelectedItem = field
                   Dialogs.Find(Of ComboBox)(f, Function(c) c.Name = "cboSubbasin").SelectedItem = subbasin
                   Dialogs.Find(Of ComboBox)(f, Function(c) c.Name = "cboIntersectLayer").SelectedItem = intersect
                   Dialogs.Click("OK")(f)
               End Sub
    End Function

    <Fact>
    Public Sub SubbasinParametersFromRasterWritesEachChosenGridsMeanAndSkipsTheUnsetOnes()
        Dim host As New Host
        Dim folder = NewFolder()
        ' Worked: with cell size 1, the first square covers the grid's two left columns (1, 3, 1,
        ' 3, mean 2) and the second the two right ones (5, 5, 5, 9, mean 6).
        Dim subbasins = AddLayer(host, folder, "Subbasin", "HydroID:Integer", {Square(0, 0, 2), 1}, {Square(2, 0, 2), 2})
        AddGrid(host, folder, "Slope", 1, {"1 3 5 5", "1 3 5 9"})
        Using dialogs As New Dialogs(Dialogs.Click("OK"))
            Run(host, "QuareVik.ComputeHMSParams")
            Assert.Equal("Subbasin Parameters from Raster: Subbasin parameters from raster successfully completed!", dialogs.Messages.Last())
        End Using
        Assert.Equal({2.0, 6.0}, Values(subbasins, "BasinSlope"))
        ' Only a Slope grid is added, so a parameter whose grid is missing, such as BasinCN, is
        ' left null rather than written.
        Assert.Equal({DBNull.Value, DBNull.Value}, Values(subbasins, "BasinCN"))
    End Sub

    <Fact>
    Public Sub SubbasinParametersFromRasterSavesEvery5000RowsAndTheRest()
        Dim host As New Host
        Dim folder = NewFolder()
        ' There are 5001 unit squares side by side, and the i-th has HydroID i and lies over the
        ' one cell holding i, so its BasinSlope must come out as i. 5001 is one full batch of 5000
        ' plus a remainder of one.
        Dim rows = Enumerable.Range(1, 5001).Select(Function(i) New Object() {Square(i - 1, 0, 1), i}).ToArray()
        Dim subbasins = AddLayer(host, folder, "Subbasin", "HydroID:Integer", rows)
        AddGrid(host, folder, "Slope", 1, {String.Join(" ", Enumerable.Range(1, 5001))})
        Using New Dialogs(Dialogs.Click("OK"))
            Run(host, "QuareVik.ComputeHMSParams")
        End Using
        Assert.Equal(Enumerable.Range(1, 5001).Select(Function(i) CObj(CDbl(i))), Values(subbasins, "BasinSlope"))
        ' No edit session may be left open on the workspace once the last, partial batch is saved.
        Assert.False(Workspace.Open(folder).IsBeingEdited())
    End Sub

    <Fact>
    Public Sub IntersectPolygonLayersCutsTheSubbasinsByTheParameterPolygons()
        Dim host As New Host
        Dim folder = NewFolder()
        ' Worked: the squares are 10 wide, so the subbasin from x 5 to 15 is cut at x 10 into two
        ' 5 × 10 pieces of area 50, each 50 percent of its 100. KEYFROM holds the parameter
        ' polygon's HydroID and KEYTO the subbasin's.
        AddLayer(host, folder, "ParamLayer", "HydroID:Integer", {Square(0, 0), 1}, {Square(10, 0), 2})
        AddLayer(host, folder, "Subbasin", "HydroID:Integer", {Square(5, 0), 7})
        Using dialogs As New Dialogs(Dialogs.Click("OK"))
            Run(host, "QuareVik.IntersectPolygons")
            Assert.Equal("Intersect Polygon Layers: Intersect processing successfully completed!", dialogs.Messages.Last())
        End Using
        Dim pieces = MapLayer(host, "IntersectPoly")
        Assert.Equal({1, 2}, Values(pieces, "KEYFROM"))
        Assert.Equal({7, 7}, Values(pieces, "KEYTO"))
        Assert.Equal({50.0, 50.0}, Values(pieces, "PCTTO"))
        Assert.Equal({50.0, 50.0}, Areas(pieces))
    End Sub

    <Fact>
    Public Sub PolygonsThatOnlyTouchGiveNoPieceAndTheWarningStillCountsAsSuccess()
        Dim host As New Host
        Dim folder = NewFolder()
        ' The subbasin spans x 0 to 10, so it meets the first square only along the edge x = 10
        ' and misses the second. The tool finds no overlap and warns, and the job still reports
        ' success.
        AddLayer(host, folder, "ParamLayer", "HydroID:Integer", {Square(10, 0), 1}, {Square(30, 0), 2})
        AddLayer(host, folder, "Subbasin", "HydroID:Integer", {Square(0, 0), 7})
        Using dialogs As New Dialogs(Dialogs.Click("OK"))
            Run(host, "QuareVik.IntersectPolygons")
            Assert.Equal("Intersect Polygon Layers: Intersect processing successfully completed!", dialogs.Messages.Last())
        End Using
        Assert.Empty(Values(MapLayer(host, "IntersectPoly"), "KEYFROM"))
    End Sub

    <Fact>
    Public Sub SubbasinParametersFromFeaturesWritesTheAreaWeightedValue()
        Dim host As New Host
        Dim folder = NewFolder()
        AddLayer(host, folder, "Soils", "HydroID:Integer,CN:Double", {Square(0, 0), 1, 60.0}, {Square(10, 0), 2, 80.0})
        Dim subbasins = AddLayer(host, folder, "Subbasin", "HydroID:Integer", {Square(0, 0), 7}, {Square(50, 0), 8})
        ' Worked: subbasin 7 is 25 percent soil 1 (CN 60) and 75 percent soil 2 (CN 80), so 0.25 ×
        ' 60 + 0.75 × 80 = 75. Subbasin 8 has no piece and gets no value.
        AddLayer(host, folder, "Pieces", "KEYFROM:Integer,KEYTO:Integer,PCTTO:Double", {Square(0, 0, 5), 1, 7, 25.0}, {Square(5, 0, 5), 2, 7, 75.0})
        ' The form holder is shared by every test, so it is emptied first and no form left by
        ' another test is found in it.
        HMSParamsVectorForms.ParamsVectorForm = Nothing
        Using dialogs As New Dialogs(ChooseVectorLayers("Soils", "CN", "Subbasin", "Pieces"))
            Run(host, "QuareVik.ComputeHMSParamsVector")
            Assert.Equal("QuareVik: CN value transfer successfully completed!", dialogs.Messages.Last())
        End Using
        Assert.Equal({75.0, DBNull.Value}, Values(subbasins, "CN"))
    End Sub

    <Fact>
    Public Sub AToolErrorShowsTheToolsMessagesAndWritesNothing()
        Dim host As New Host
        Dim folder = NewFolder()
        AddLayer(host, folder, "Soils", "HydroID:Integer,CN:Double", {Square(0, 0), 1, 60.0})
        Dim subbasins = AddLayer(host, folder, "Subbasin", "HydroID:Integer,CN:Double", {Square(0, 0), 7, 50.0})
        HMSParamsVectorForms.ParamsVectorForm = Nothing
        ' The Subbasin layer is chosen as the intersect layer. It lacks the KEYFROM field the tool
        ' reads, so the tool fails, its messages are shown, and the existing CN of 50 must stay.
        Using dialogs As New Dialogs(ChooseVectorLayers("Soils", "CN", "Subbasin", "Subbasin"))
            Run(host, "QuareVik.ComputeHMSParamsVector")
            Assert.Contains("ERROR 000728: Field KEYFROM does not exist within table Subbasin" & vbCrLf & "Failed to execute (WeightedAverage_archydro).", dialogs.Messages.Last())
        End Using
        Assert.Equal({50.0}, Values(subbasins, "CN"))
    End Sub

    <Fact>
    Public Sub GageThiessenPolygonStopsAtTheLicenceCheck()
        Dim host As New Host
        AddLayer(host, NewFolder(), "GagePoint", "HydroID:Integer,Name:String", {"POINT(0 0)", 1, "A"})
        ' No answers are queued, so the licence message box gets its first button, and it must be
        ' the only dialog shown.
        Using dialogs As New Dialogs()
            Run(host, "QuareVik.GageThiessenPolygon")
            Assert.Equal({"QuareVik: Arc Editor or Arc Info license is needed to run this function. Please update your license and try again!"}, dialogs.Messages)
        End Using
        Assert.Null(MapLayer(host, "GagePoly"))
    End Sub

    <Fact>
    Public Sub GageThiessenWkMakesOnePolygonPerGage()
        Dim host As New Host
        Dim folder = NewFolder()
        Dim gages = AddLayer(host, folder, "GagePoint", "HydroID:Integer,Name:String", {"POINT(0 0)", 1, "A"}, {"POINT(10 0)", 2, "B"})
        ' The command is taken from the host and its worker is called directly below, which skips
        ' the licence check in OnClick.
        Dim command = CType(host.GetObject("QuareVik.GageThiessenPolygon"), QuareVik.GageThiessenPolygon)
        ' What OnClick sets up once the licence check has passed.
        For Each name In {"m_map", "m_activeview"}
            command.GetType().GetField(name, Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).SetValue(command, host.Map)
        Next
        command.GetType().GetField("m_mousecursor", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).SetValue(command, New ESRI.ArcGIS.Framework.MouseCursorClass)
        ' The worker reads its layers from this collection. The gage layer points at the existing
        ' GagePoint layer, and GagePoly is given only its name and target folder.
        Dim layers As New ApFramework9.ApLayers
        Dim gageLayer = layers.Create("GagePoint")
        gageLayer.pLayer = gages
        gageLayer.Name = "GagePoint"
        gageLayer.TargetLocation = folder
        gageLayer.TargetDatasets = ""
        layers.Add(gageLayer, gageLayer.TagName)
        Dim polyLayer = layers.Create("GagePoly", False)
        polyLayer.Name = "GagePoly"
        polyLayer.TargetLocation = folder
        polyLayer.TargetDatasets = ""
        layers.Add(polyLayer, polyLayer.TagName)

        Assert.Equal("Gage polygon processing successfully completed!", command.GageThiessenWk(layers, "Gage Thiessen Polygon"))
        ' The gages' extent (0 0, 10 0) grown by 1 on every side, cut halfway between the gages.
        Dim polygons = MapLayer(host, "GagePoly")
        Assert.Equal({"A", "B"}, Values(polygons, "Name"))
        Assert.Equal({1, 2}, Values(polygons, "HydroID"))
        ' Worked: the extent x 0 to 10, y 0 to 0 grown by 1 is 12 × 2 = 24, and the cut at x = 5
        ' leaves 6 × 2 = 12 for each gage.
        Assert.Equal({12.0, 12.0}, Areas(polygons))
    End Sub

    <Fact>
    Public Sub GageSubbasinIntersectGivesEachSubbasinItsGageShares()
        Dim host As New Host
        Dim folder = NewFolder()
        ' Worked: gage A covers x −10 to 2.5 and gage B x 2.5 to 22.5, and both are tall enough to
        ' cover the subbasin from x 0 to 10. So A holds 2.5 of its 10 in width (25 percent) and B
        ' holds 7.5 (75 percent).
        AddLayer(host, folder, "GagePoly", "HydroID:Integer,Name:String", {Square(-10, 0, 12.5), 1, "A"}, {Square(2.5, 0, 20), 2, "B"})
        AddLayer(host, folder, "Subbasin", "HydroID:Integer", {Square(0, 0), 7})
        Using dialogs As New Dialogs(Dialogs.Click("OK"))
            Run(host, "QuareVik.GageSubbasinIntersect")
            Assert.Equal("Gage Subbasin Intersect: Gage Subbasin Intersect processing successfully completed!", dialogs.Messages.Last())
        End Using
        Dim pieces = MapLayer(host, "IntersectPoly")
        Assert.Equal({7, 7}, Values(pieces, "KeyTo"))
        Assert.Equal({1, 2}, Values(pieces, "KeyFrom"))
        Assert.Equal({25.0, 75.0}, Values(pieces, "PctTo"))
    End Sub

End Class
