Imports System.Windows.Forms
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Geodatabase
Imports Example

''' <summary>
''' The curve number jobs, clicked as ArcMap does.
''' </summary>
Public Class CurveNumberJobTests

    ''' <summary>
    ''' Each CNLookup row is the land use Value, then the curve numbers for soil groups A, B, C and
    ''' D, in the order of the CNLookup fields below.
    ''' </summary>
    Private Shared ReadOnly Lookup As Object()() = {New Object() {11, 60.0, 70.0, 80.0, 90.0}, New Object() {21, 30.0, 50.0, 70.0, 80.0},
                                                    New Object() {31, 40.0, 60.0, 75.0, 85.0}, New Object() {41, 50.0, 60.0, 70.0, 80.0}}

    ''' <summary>
    ''' This adds the soil and land use polygons: each row is a geometry, the land use code, the
    ''' percentage of each soil group A to D, and the soil code.
    ''' </summary>
    Private Shared Function SoilLandUse(ByVal host As Host, ByVal folder As String, ParamArray rows As Object()()) As IFeatureLayer
        Return AddLayer(host, folder, "SoilLUPoly", "LandUse:Integer,PctA:Double,PctB:Double,PctC:Double,PctD:Double,SoilCode:String", rows)
    End Function

    <Fact>
    Public Sub GenerateCNLayerWeightsTheLookupCNsByTheSoilPercentagesOfTheSelection()
        Dim host As New Host
        Dim folder = NewFolder()
        Dim soil = SoilLandUse(host, folder, {Square(0, 0), 11, 50.0, 50.0, 0.0, 0.0, "AB"},
                               {Square(10, 0), 21, 0.0, 0.0, 25.0, 75.0, "CD"},
                               {Square(20, 0), 31, 100.0, 0.0, 0.0, 0.0, "A"})
        AddTable(host, folder, "CNLookup", "Value:Integer,A:Double,B:Double,C:Double,D:Double", Lookup)
        ' Features 1 and 2 are selected, so the third is left out although its row is complete.
        CType(soil, IFeatureSelection).SelectionSet = New SelectionSet(soil.FeatureClass, {1, 2})
        Using New Dialogs(Dialogs.Click("OK"))
            Run(host, "QuareVik.GenerateCNLayer")
        End Using
        ' CN is each percentage times its lookup value, summed and divided by 100. Land use 11 at
        ' 50% A and 50% B gives 0.5×60 + 0.5×70 = 65. Land use 21 at 25% C and 75% D gives 0.25×70
        ' + 0.75×80 = 77.5. The unselected third feature stays null.
        Assert.Equal({CObj(65.0), CObj(77.5), DBNull.Value}, Values(soil, "CN"))
    End Sub

    <Fact>
    Public Sub GenerateCNLayerStopsOnADuplicateLookupValueOrANullPercentage()
        Dim host As New Host
        Dim folder = NewFolder()
        Dim soil = SoilLandUse(host, folder, {Square(0, 0), 11, 50.0, 50.0, 0.0, 0.0, "AB"},
                               {Square(10, 0), 21, 0.0, Nothing, 25.0, 75.0, "CD"})
        Dim lookupTable = AddTable(host, folder, "CNLookup", "Value:Integer,A:Double,B:Double,C:Double,D:Double", Lookup)
        Using dialogs As New Dialogs(Dialogs.Click("OK"), Dialogs.Click("OK"), Dialogs.Click("OK"))
            Run(host, "QuareVik.GenerateCNLayer")
            ' The first run's error names DBNull, which comes from the null PctB.
            Assert.Contains("DBNull", dialogs.Messages(1))
            Dim duplicate = lookupTable.CreateRow()
            ' Field 1 is set to 11, so land use 11 now appears twice in the lookup. The null PctB
            ' is still there, yet the second run's error is about the duplicate.
            duplicate.Value(1) = 11
            duplicate.Store()
            Run(host, "QuareVik.GenerateCNLayer")
            Assert.Contains("already", dialogs.Messages(3))
        End Using
        ' Neither failed run wrote any CN, not even the 65 that the first feature would get.
        Assert.Equal({DBNull.Value, DBNull.Value}, Values(soil, "CN"))
    End Sub

    ''' <summary>The grid layer of the map with this name.</summary>
    Private Shared Function Grid(ByVal host As Host, ByVal name As String) As ESRI.ArcGIS.DataSourcesRaster.Raster
        For i = 0 To host.Map.LayerCount - 1
            ' The first layer with that name is the one returned. The cast throws if that layer is
            ' not a raster layer.
            If host.Map.Layer(i).Name = name Then Return CType(CType(host.Map.Layer(i), IRasterLayer).Raster, ESRI.ArcGIS.DataSourcesRaster.Raster)
        Next
        Return Nothing
    End Function

    ''' <summary>The rows of a grid's value attribute table: VALUE, COUNT and the attributes.</summary>
    Private Shared Function AttributeRows(ByVal grid As IRaster) As List(Of Object())
        ' The attribute table is taken from the grid's first band.
        Dim table = CType(CType(grid, IRasterBandCollection).Item(0), ITable)
        Dim rows As New List(Of Object())
        Dim cursor = table.Search(Nothing, False)
        Dim row = cursor.NextRow()
        While row IsNot Nothing
            ' Field 0 is left out, so each array begins with VALUE.
            rows.Add(Enumerable.Range(1, table.Fields.FieldCount - 1).Select(Function(i) row.Value(i)).ToArray())
            row = cursor.NextRow()
        End While
        Return rows
    End Function

    <Fact>
    Public Sub GenerateCNGridComputesTheCNsAndRasterisesThemOnTheDEMCells()
        Dim host As New Host
        Dim folder = NewFolder()
        ' The DEM is one row of three cells, 10 units wide each. The three soil squares below lie
        ' one on each cell.
        AddGrid(host, folder, "HydroDEM", 10, {"5 4 3"})
        Dim soil = SoilLandUse(host, folder, {Square(0, 0), 11, 50.0, 50.0, 0.0, 0.0, "AB"},
                               {Square(10, 0), 21, 0.0, 0.0, 25.0, 75.0, "CD"},
                               {Square(20, 0), 31, 100.0, 0.0, 0.0, 0.0, "A"})
        AddTable(host, folder, "CNLookup", "Value:Integer,A:Double,B:Double,C:Double,D:Double", Lookup)
        Using dialogs As New Dialogs(Dialogs.Click("OK"))
            Run(host, "QuareVik.GenerateParamGrids")
            Assert.Equal("Generate CN Grid: CN grid computation is successfully completed!", dialogs.Messages.Last())
        End Using
        ' With no selection every feature is computed, so the third feature (land use 31 at 100%
        ' A) gets 40.
        Assert.Equal({CObj(65.0), CObj(77.5), CObj(40.0)}, Values(soil, "CN"))
        Dim cn = Grid(host, "CNGrid")
        ' Cell column c of row 0 holds the CN of the square over it.
        Assert.Equal({65.0, 77.5, 40.0}, Enumerable.Range(0, 3).Select(Function(c) cn.Value(c, 0)))
    End Sub

    <Fact>
    Public Sub GenerateLUSTGridNamesEachPolygonsLandUseSoilAndRoundedCNAndGridsThem()
        Dim host As New Host
        Dim folder = NewFolder()
        AddGrid(host, folder, "HydroDEM", 10, {"5 4 3"})
        ' CN is given here, not computed, and the second feature has no soil code.
        Dim soil = AddLayer(host, folder, "SoilLUPoly", "LandUse:Integer,PctA:Double,PctB:Double,PctC:Double,PctD:Double,SoilCode:String,CN:Double",
                            {Square(0, 0), 11, 0.0, 0.0, 0.0, 0.0, "AB", 64.5}, {Square(10, 0), 21, 0.0, 0.0, 0.0, 0.0, Nothing, 77.6},
                            {Square(20, 0), 11, 0.0, 0.0, 0.0, 0.0, "AB", 64.5})
        Using New Dialogs(Dialogs.Click("OK"))
            Run(host, "QuareVik.GenerateLUSTGrid")
        End Using
        ' LUSoil joins the land use, the soil code and the CN rounded to a whole number with
        ' underscores. 64.5 gives 64, so a half is not rounded up, and 77.6 gives 78. A null soil
        ' code becomes None.
        Assert.Equal({"11_AB_64", "21_None_78", "11_AB_64"}, Values(soil, "LUSoil"))
        ' Grid values number the LUSoil strings in order of first appearance. 11_AB_64 covers two
        ' cells, so its COUNT is 2, and 21_None_78 covers one.
        Assert.Equal({New Object() {1, 2, "11_AB_64"}, New Object() {2, 1, "21_None_78"}}, AttributeRows(Grid(host, "LUSoilType")))
    End Sub

    <Fact>
    Public Sub CNBasinStatisticsWritesTheShareOfEachLandUseSoilOfEverySubbasin()
        Dim host As New Host
        Dim folder = NewFolder()
        AddGrid(host, folder, "HydroDEM", 10, {"5 4 3"})
        AddLayer(host, folder, "SoilLUPoly", "LandUse:Integer,PctA:Double,PctB:Double,PctC:Double,PctD:Double,SoilCode:String,CN:Double",
                 {Square(0, 0), 11, 0.0, 0.0, 0.0, 0.0, "AB", 65.0}, {Square(10, 0), 21, 0.0, 0.0, 0.0, 0.0, "CD", 78.0},
                 {Square(20, 0), 11, 0.0, 0.0, 0.0, 0.0, "AB", 65.0})
        ' One subbasin, HydroID 7, covers all three DEM cells from x 0 to 30.
        AddLayer(host, folder, "Subbasin", "HydroID:Integer", {"POLYGON((0 0, 0 10, 30 10, 30 0, 0 0))", 7})
        ' The third form, with the SoilLUCNGrid combo, is where the LUSoilType grid made by the
        ' first job is picked.
        Using New Dialogs(Dialogs.Click("OK"), Dialogs.Click("OK"), Sub(f)
                                                                        Dim grids = Dialogs.Find(Of ComboBox)(f, Function(c) c.Name = "SoilLUCNGrid")
                                                                        grids.SelectedIndex = grids.FindStringExact("LUSoilType")
                                                                        Dialogs.Click("OK")(f)
                                                                    End Sub)
            Run(host, "QuareVik.GenerateLUSTGrid")
            Run(host, "QuareVik.CNBasinStatistics")
        End Using
        ' The statistics are written to the first standalone table of the map.
        Dim stat = CType(host.Map, Map).StandaloneTable(0).Table
        Dim rows As New List(Of String)
        Dim cursor = stat.Search(Nothing, False)
        Dim row = cursor.NextRow()
        While row IsNot Nothing
            ' Each row is turned into the text of its six fields, joined by spaces, so the check
            ' below compares text.
            rows.Add(String.Join(" ", {"DrainID", "LandUse", "SoilCode", "BasinCN", "CumArea", "PctArea"}.Select(Function(f) CStr(row.Value(stat.FindField(f))))))
            row = cursor.NextRow()
        End While
        ' Two of the three 10 by 10 cells are 11 AB, giving CumArea 200 and PctArea 200 / 300 ×
        ' 100. The one 21 CD cell gives 100 and 100 / 3. BasinCN is the CN of that land use and
        ' soil.
        Assert.Equal({"7 11 AB 65 200 " & CStr(200 / 3), "7 21 CD 78 100 " & CStr(100 / 3)}, rows)
    End Sub

    <Fact>
    Public Sub AnEditSessionTheUserHasOpenStaysOpenWithItsEdits()
        Dim host As New Host
        Dim folder = NewFolder()
        AddGrid(host, folder, "HydroDEM", 10, {"5 4 3"})
        Dim soil = AddLayer(host, folder, "SoilLUPoly", "LandUse:Integer,PctA:Double,PctB:Double,PctC:Double,PctD:Double,SoilCode:String,CN:Double",
                            {Square(0, 0), 11, 50.0, 50.0, 0.0, 0.0, "AB", 65.0})
        AddTable(host, folder, "CNLookup", "Value:Integer,A:Double,B:Double,C:Double,D:Double", Lookup)
        AddLayer(host, folder, "Subbasin", "HydroID:Integer", {Square(0, 0), 7})
        ' SoilCode is set to mine inside an edit session that the test, not a job, opens.
        EditAsTheUser(soil, "SoilCode", "mine")
        Dim chooseDEM As Action(Of Form) = Sub(f)
                                               Dim grids = Dialogs.Find(Of ComboBox)(f, Function(c) c.Name = "SoilLUCNGrid")
                                               grids.SelectedIndex = grids.FindStringExact("HydroDEM")
                                               Dialogs.Click("OK")(f)
                                           End Sub
        ' There are six OKs, then the grid choice for the seventh form, which appears in the last
        ' job.
        Using dialogs As New Dialogs(Enumerable.Repeat(Dialogs.Click("OK"), 6).Concat({chooseDEM}).ToArray())
            For Each job In {"GenerateCNLayer", "GenerateParamGrids", "GenerateLUSTGrid", "CNBasinStatistics"}
                Run(host, "QuareVik." & job)
                Assert.Contains("The editor is already editing", dialogs.Messages.Last())
                ' This is checked after every job: none of them stored or dropped the user's
                ' pending edit.
                Assert.Equal({"mine"}, Values(soil, "SoilCode"))
            Next
        End Using
        ' The user's session is still open once all four jobs have run.
        Assert.True(Workspace.Open(folder).IsBeingEdited())
    End Sub

    <Fact>
    Public Sub CNBasinStatisticsChecksTheGridsTableItsLUSoilFieldAndTheSubbasinID()
        Dim host As New Host
        Dim folder = NewFolder()
        ' FloatGrid has fractional values and, as the first check shows, no attribute table.
        AddGrid(host, folder, "FloatGrid", 10, {"1.5 2.5"})
        ' IntGrid has whole values and a table, but no LUSOIL field, which trips the second check.
        AddGrid(host, folder, "IntGrid", 10, {"1 2"})
        ' The null HydroID is kept for the third check.
        AddLayer(host, folder, "Subbasin", "HydroID:Integer", {"POLYGON((0 0, 0 10, 20 10, 20 0, 0 0))", Nothing})
        ' This builds a handler that picks the named grid in the SoilLUCNGrid combo and presses
        ' OK.
        Dim chooseGrid = Function(name As String) As Action(Of Form)
                             Return Sub(f)
                                        Dim grids = Dialogs.Find(Of ComboBox)(f, Function(c) c.Name = "SoilLUCNGrid")
                                        grids.SelectedIndex = grids.FindStringExact(name)
                                        Dialogs.Click("OK")(f)
                                    End Sub
                         End Function
        ' Each run takes the grid choice and then the OK of its error box, so the two errors are
        ' messages 1 and 3.
        Using dialogs As New Dialogs(chooseGrid("FloatGrid"), Dialogs.Click("OK"), chooseGrid("IntGrid"), Dialogs.Click("OK"))
            Run(host, "QuareVik.CNBasinStatistics")
            Run(host, "QuareVik.CNBasinStatistics")
            Assert.Equal({"GenerateLUSTWp: Landuse Soil grid does not have table!", "GenerateLUSTWp: Landuse Soil grid does not have LUSOIL field!"},
                         {dialogs.Messages(1), dialogs.Messages(3)})
        End Using
        ' A soil polygon over both IntGrid cells lets Generate LUST Grid build LUSoilType with its
        ' LUSOIL field.
        AddLayer(host, folder, "SoilLUPoly", "LandUse:Integer,PctA:Double,PctB:Double,PctC:Double,PctD:Double,SoilCode:String,CN:Double",
                 {"POLYGON((0 0, 0 10, 20 10, 20 0, 0 0))", 11, 0.0, 0.0, 0.0, 0.0, "AB", 65.0})
        Using dialogs As New Dialogs(Sub(f)
                                         ' No layer is named HydroDEM here, so IntGrid is chosen
                                         ' in the HydroDEM combo.
                                         Dim dem = Dialogs.Find(Of ComboBox)(f, Function(c) c.Name = "HydroDEM")
                                         dem.SelectedIndex = dem.FindStringExact("IntGrid")
                                         Dialogs.Click("OK")(f)
                                     End Sub, Dialogs.Click("OK"), chooseGrid("LUSoilType"))
            Run(host, "QuareVik.GenerateLUSTGrid")
            Run(host, "QuareVik.CNBasinStatistics")
            ' With the table and the field in place, the subbasin's null HydroID is what stops the
            ' job.
            Assert.Equal("GenerateLUSTWp: Subbbasin DrainID is null!", dialogs.Messages.Last())
        End Using
    End Sub

End Class
