Imports System.Windows.Forms
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports Example

''' <summary>
''' Terrain Preprocessing and Add Latitude Longitude, each clicked as ArcMap does, with its
''' dialogs answered.
''' </summary>
Public Class TerrainJobTests

    ''' <summary>
    ''' A 5 × 5 DEM draining to the middle of its bottom row, with a pit above the outlet that the
    ''' fill raises to 4, making a flat with the cell below it.
    ''' </summary>
    Private Shared ReadOnly Dem As String() = {"9 8 7 8 9", "8 7 6 7 8", "7 6 3 6 7", "6 5 4 5 6", "5 4 3 4 5"}

    <Fact>
    Public Sub TerrainPreprocessingMakesTheGridsWithTheThresholdTyped()
        Dim host As New Host
        AddGrid(host, NewFolder(), "dem", 10, Dem)
        For Each threshold In {3, 10}
            Using dialogs As New Dialogs(Dialogs.Click("Yes"), Dialogs.Click("OK"),
                                         Sub(f)
                                             Dialogs.Find(Of TextBox)(f, Function(t) t.Name = "txtCells").Text = CStr(threshold)
                                             Dialogs.Click("OK")(f)
                                         End Sub)
                Run(host, "QuareVik.TerrainPreprocessing")
                Assert.Equal("Terrain Preprocessing: Terrain preprocessing successfully completed!", dialogs.Messages.Last())
            End Using
            Assert.Equal({"2 2 4 8 8", "2 2 4 8 8", "2 1 4 16 8", "2 2 4 8 8", "1 1 4 16 16"}, Grid(host, "Fdr"))
            Assert.Equal("0 2 24 2 0", Grid(host, "Fac")(4))
            Dim streams = Grid(host, "Str")
            Assert.Equal(If(threshold = 3, {"- - - - -", "- - 1 - -", "- - 1 - -", "- - 1 - -", "- - 1 - -"},
                                           {"- - - - -", "- - - - -", "- - 1 - -", "- - 1 - -", "- - 1 - -"}), streams)
        Next
        Assert.Equal(7, host.Map.LayerCount)
    End Sub

    ''' <summary>The rows of the grid of the layer of that name, "-" for NoData.</summary>
    Private Shared Function Grid(ByVal host As Host, ByVal name As String) As String()
        Dim layer = Enumerable.Range(0, host.Map.LayerCount).Select(Function(i) host.Map.Layer(i)).OfType(Of IRasterLayer)().Single(Function(l) l.Name = name)
        Dim values = CType(layer.Raster, ESRI.ArcGIS.DataSourcesRaster.Raster)
        Return Enumerable.Range(0, values.Rows).Select(Function(r) String.Join(" ", Enumerable.Range(0, values.Columns).Select(Function(c) If(Double.IsNaN(values.Value(c, r)), "-", CStr(values.Value(c, r)))))).ToArray()
    End Function

    <Fact>
    Public Sub AddLatitudeLongitudeWritesTheDegreesMinutesSecondsOfEveryPoint()
        Dim host As New Host
        ' 30°0'0.2"N 93°0'0.2"W, 30°15'20.2"N 93°40'10.2"W and 44°59'59.8"N 93°59'59.8"W in UTM zone 15N;
        ' seconds are rounded, and 60 of them carry into the minutes and on into the degrees.
        Dim points = AddLayer(host, NewFolder(), "Point", "LatDMS:String,LongDMS:String",
                              {"POINT(499994.642 3318791.508)", Nothing, Nothing}, {"POINT(435593.671 3347299.290)", Nothing, Nothing},
                              {"POINT(421189.000 4983430.543)", Nothing, Nothing})
        Dim fc = CType(points.FeatureClass, FeatureClass)
        fc.SpatialReference = SpatialReference.FromWkt(Utm)
        For Each oid In {1, 2, 3}
            fc.GetFeature(oid).Store()
        Next
        Using dialogs As New Dialogs(Dialogs.Click("OK"), Dialogs.Click("OK"))
            Run(host, "QuareVik.AddLatLong")
            Assert.Equal("Add Latitude Longitude: Latitude and Longitude added successfully!", dialogs.Messages.Last())
        End Using
        Assert.Equal({"30_0_0", "30_15_20", "45_0_0"}, Values(points, "LatDMS"))
        Assert.Equal({"-93_0_0", "-93_40_10", "-94_0_0"}, Values(points, "LongDMS"))
    End Sub

End Class
