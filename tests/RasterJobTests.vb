Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports Example

''' <summary>
''' The jobs on grids, clicked as ArcMap does with the grids added as .asc files: the zonal means
''' per subbasin (Basin Slope, Basin Curve Number, Rainfall 2 Year, Design Rainfall), the DEM under
''' river ends and centroids (River Slope, Centroid Elevation), and ModClark Grid CN.
''' </summary>
Public Class RasterJobTests

    ''' <summary>4 × 2 cells of 10 over x 0–40, y 0–20; column 2 of the lower row has no data.</summary>
    Private Shared ReadOnly Cells As String() = {"1 2 3 4", "5 6 -9999 8"}

    ''' <summary>Two subbasins on the grid (cells 1 2 5 6, cells 3 4 8) and one off it that holds 9.</summary>
    Private Shared Function Subbasins(ByVal host As Host, ByVal folder As String, ByVal field As String) As IFeatureLayer
        ' Subbasin 1 averages 1, 2, 5 and 6 to 3.5. Subbasin 2 averages 3, 4 and 8 to 15 / 3 = 5,
        ' with the NoData cell left out of the count. The third subbasin is off the grid and must
        ' keep its 9.
        Return AddLayer(host, folder, "Subbasin", field & ":Double", {Square(0, 0, 20), Nothing}, {Square(20, 0, 20), Nothing}, {Square(100, 0, 20), 9.0})
    End Function

    <Fact>
    Public Sub BasinSlopeWritesTheMeanOfTheCellsWithDataInEachSubbasin()
        Dim host As New Host
        Dim folder = NewFolder()
        Dim layer = Subbasins(host, folder, "BasinSlope")
        AddGrid(host, folder, "Slope", 10, Cells)
        Using dialogs As New Dialogs(Dialogs.Click("OK"))
            Run(host, "QuareVik.BasinSlope")
            Assert.Equal("Basin Slope: Slope computation is completed!", dialogs.Messages.Last())
        End Using
        ' Values follow feature order: 3.5 and 5 are computed, and 9 is left as it was.
        Assert.Equal({3.5, 5.0, 9.0}, Values(layer, "BasinSlope").Cast(Of Double))
    End Sub

    <Fact>
    Public Sub BasinCurveNumberWritesTheSelectedSubbasinsOnly()
        Dim host As New Host
        Dim folder = NewFolder()
        Dim layer = Subbasins(host, folder, "BasinCN")
        ' Under subbasin 2, the cells 90, 90 and 60 average to 80; the -9999 cell is not counted.
        AddGrid(host, folder, "CNGrid", 10, {"70 80 90 90", "70 80 -9999 60"})
        ' Only object ID 2 is selected, so subbasin 1 must stay Null even though it lies on the
        ' grid.
        CType(layer, IFeatureSelection).SelectionSet = New SelectionSet(layer.FeatureClass, {2})
        Using New Dialogs(Dialogs.Click("OK"))
            Run(host, "QuareVik.SubbasinCN")
        End Using
        Assert.Equal({DBNull.Value, CObj(80.0), CObj(9.0)}, Values(layer, "BasinCN"))
        ' The selection itself is left just as the user set it.
        Assert.Equal({2}, CType(CType(layer, IFeatureSelection).SelectionSet, SelectionSet).IDs)
    End Sub

    <Fact>
    Public Sub Rainfall2YearWritesTheMeanRainfallOfEachSubbasin()
        Dim host As New Host
        Dim folder = NewFolder()
        Dim layer = Subbasins(host, folder, "Rain2Yr")
        AddGrid(host, folder, "Rainfall2Yr", 10, Cells)
        Using dialogs As New Dialogs(Dialogs.Click("OK"))
            Run(host, "QuareVik.Rainfall2Year")
            Assert.EndsWith("2 Year rainfall computation is completed!", dialogs.Messages.Last())
        End Using
        ' These are the same numbers as for the slope, since both jobs read the shared Cells grid.
        Assert.Equal({3.5, 5.0, 9.0}, Values(layer, "Rain2Yr").Cast(Of Double))
    End Sub

    <Fact>
    Public Sub DesignRainfallWritesTheMeanDepthOfEachSubbasin()
        Dim host As New Host
        Dim folder = NewFolder()
        Dim layer = Subbasins(host, folder, "RainDesign")
        AddGrid(host, folder, "RainfallDesign", 10, Cells)
        Using dialogs As New Dialogs(Dialogs.Click("OK"))
            Run(host, "QuareVik.HypotheticalRainfall")
            Assert.EndsWith("Design rainfall computation is completed!", dialogs.Messages.Last())
        End Using
        Assert.Equal({3.5, 5.0, 9.0}, Values(layer, "RainDesign").Cast(Of Double))
    End Sub

    <Fact>
    Public Sub AnEditSessionTheUserHasOpenStaysOpenWithItsEdits()
        Dim host As New Host
        Dim folder = NewFolder()
        Dim layer = AddLayer(host, folder, "Subbasin", "Name:String", {Square(0, 0, 20), "A"})
        AddLayer(host, folder, "River", "", {"LINESTRING(5 5, 25 5)"})
        AddLayer(host, folder, "Centroid", "", {"POINT(5 15)"})
        ' Every grid that the six jobs read, all built from the same Cells values.
        For Each grid In {"RainfallDesign", "Rainfall2Yr", "Slope", "CNGrid", "RawDEM"}
            AddGrid(host, folder, grid, 10, Cells)
        Next
        ' The user renames the subbasin in an edit session of their own and has not saved it.
        EditAsTheUser(layer, "Name", "B")
        ' Each job runs while the user's session is open. After each one, the session must still
        ' be editing and the unsaved name B must still be visible.
        For Each job In {"HypotheticalRainfall", "Rainfall2Year", "BasinSlope", "SubbasinCN", "RiverSlope", "CentroidElevationUpdate"}
            Using New Dialogs(Dialogs.Click("OK"))
                Run(host, "QuareVik." & job)
            End Using
            Assert.True(ApConfig.Editor.EditState = ESRI.ArcGIS.Editor.esriEditState.esriStateEditing AndAlso CStr(Values(layer, "Name")(0)) = "B", job)
        Next
        ' Ends the user's session without saving, so it does not outlive the test.
        ApConfig.Editor.StopEditing(False)
    End Sub

    <Fact>
    Public Sub RiverSlopeWritesTheEndElevationsAndTheDropOverTheLength()
        Dim host As New Host
        Dim folder = NewFolder()
        ' One row of four cells of width 10: x 0–10 holds 120, 10–20 holds 110, 20–30 holds 100,
        ' and 30–40 is NoData.
        AddGrid(host, folder, "RawDEM", 10, {"120 110 100 -9999"})
        ' The second river starts on NoData: it keeps its values.
        Dim rivers = AddLayer(host, folder, "River", "Slp:Double", {"LINESTRING(5 5, 25 5)", Nothing}, {"LINESTRING(35 5, 25 5)", 0.5})
        Using dialogs As New Dialogs(Dialogs.Click("OK"))
            Run(host, "QuareVik.RiverSlope")
            Assert.Equal("River Slope Computation: River slope computation is completed!", dialogs.Messages.Last())
        End Using
        ' The layer is built with Slp alone; ElevUP and ElevDS are read back after the run, Null
        ' for the river that starts on NoData.
        Assert.Equal({CObj(120.0), DBNull.Value}, Values(rivers, "ElevUP"))
        Assert.Equal({CObj(100.0), DBNull.Value}, Values(rivers, "ElevDS"))
        Assert.Equal({1.0, 0.5}, Values(rivers, "Slp").Cast(Of Double))
    End Sub

    <Fact>
    Public Sub CentroidElevationWritesTheDemValueUnderEachCentroid()
        Dim host As New Host
        Dim folder = NewFolder()
        ' The top row, y 10–20, holds 100 and 110; the bottom row, y 0–10, holds 120 and NoData.
        AddGrid(host, folder, "RawDEM", 10, {"100 110", "120 -9999"})
        ' The second centroid is on NoData: it keeps its elevation.
        Dim centroids = AddLayer(host, folder, "Centroid", "Elevation:Double", {"POINT(5 15)", Nothing}, {"POINT(15 5)", 7.0}, {"POINT(15 15)", Nothing})
        Using dialogs As New Dialogs(Dialogs.Click("OK"))
            Run(host, "QuareVik.CentroidElevationUpdate")
            Assert.Equal("Centroid Elevation Computation: Centroid elevation computation is completed!", dialogs.Messages.Last())
        End Using
        Assert.Equal({100.0, 7.0, 110.0}, Values(centroids, "Elevation").Cast(Of Double))
    End Sub

    <Fact>
    Public Sub DemValuesAreConvertedIntoTheUnitsOfTheMap()
        Dim host As New Host
        Dim folder = NewFolder()
        AddGrid(host, folder, "RawDEM", 10, {"100"})
        Dim centroids = AddLayer(host, folder, "Centroid", "Elevation:Double", {"POINT(5 5)", Nothing})
        ' The map uses the Utm system with its metre unit swapped for US survey feet. A DEM value
        ' of 100 must therefore be written as 100 / 0.3048006096012192, about 328.08.
        host.Map.SpatialReference = SpatialReference.FromWkt(Utm.Replace("UNIT[""Meter"",1.0]", "UNIT[""Foot_US"",0.3048006096012192]"))
        Using New Dialogs(Dialogs.Click("OK"))
            Run(host, "QuareVik.CentroidElevationUpdate")
        End Using
        ' Compared to nine decimal places.
        Assert.Equal(100 / 0.3048006096012192, CDbl(Values(centroids, "Elevation")(0)), 9)
    End Sub

    <Fact>
    Public Sub ADemWithoutCoordinateSystemStopsTheJob()
        Dim host As New Host
        Dim folder = NewFolder()
        ' The trailing Nothing gives the grid no coordinate system.
        AddGrid(host, folder, "RawDEM", 10, {"120 110 100"}, Nothing)
        Dim rivers = AddLayer(host, folder, "River", "Slp:Double", {"LINESTRING(5 5, 25 5)", 0.5})
        Using dialogs As New Dialogs(Dialogs.Click("OK"))
            Run(host, "QuareVik.RiverSlope")
            Assert.Contains("River Slope Computation: The DEM has no projected coordinate system, its units are unknown!", dialogs.Messages)
        End Using
        ' The river's slope stays at 0.5, because the job stops before writing anything.
        Assert.Equal({0.5}, Values(rivers, "Slp").Cast(Of Double))
    End Sub

    <Fact>
    Public Sub ModClarkGridCNIsToBeImplemented()
        Dim host As New Host
        ' No handlers are given; the single message must be the not-implemented notice.
        Using dialogs As New Dialogs()
            Run(host, "QuareVik.ModclarkGridCN")
            Assert.EndsWith("function: ModClark Grid CN is to be implemented.", Assert.Single(dialogs.Messages))
        End Using
    End Sub

End Class
