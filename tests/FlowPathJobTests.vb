Imports System.Windows.Forms
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports Example

''' <summary>
''' Longest Flow Path, Basin Centroid (its three methods) and Centroidal Flow Path, clicked as
''' ArcMap does, on grids of 10 × 10 cells added as .asc files.
''' </summary>
Public Class FlowPathJobTests

    ''' <summary>The layer of the map with this name.</summary>
    Private Shared Function MapLayer(ByVal host As Host, ByVal name As String) As IFeatureLayer
        For i = 0 To host.Map.LayerCount - 1
            If host.Map.Layer(i).Name = name Then Return CType(host.Map.Layer(i), IFeatureLayer)
        Next
        Return Nothing
    End Function

    ''' <summary>The coordinates of the features' shapes, as WKT (Nothing for no shape), in OID order.</summary>
    Private Shared Function Shapes(ByVal layer As IFeatureLayer) As String()
        Return Values(layer, "Shape").Select(Function(s) If(TypeOf s Is IGeometry, NtsGeometry.ToNts(CType(s, IGeometry)).AsText(), Nothing)).ToArray()
    End Function

    ''' <summary>Answers the centroid method form with the option named.</summary>
    Private Shared Function Method(ByVal name As String) As Action(Of Form)
        Return Sub(f)
                   Dialogs.Find(Of RadioButton)(f, Function(r) r.Name = name).Checked = True
                   Dialogs.Click("OK")(f)
               End Sub
    End Function

    <Fact>
    Public Sub LongestFlowPathRunsFromTheFarthestCellOfEachSubbasinToItsOutlet()
        Dim host As New Host
        Dim folder = NewFolder()
        ' 3 × 4 cells over x 0–30, y 0–40; everything flows into the middle column and out at its foot.
        AddGrid(host, folder, "FlowDirGrid", 10, {"2 4 4", "1 4 16", "1 4 8", "1 4 16"})
        ' The outlet of the lower subbasin has no elevation: its path gets none.
        AddGrid(host, folder, "RawDEM", 10, {"50 45 40", "45 35 30", "30 25 20", "20 -9999 15"})
        Dim subbasins = AddLayer(host, folder, "Subbasin", "HydroID:Integer", {"POLYGON((0 20, 0 40, 30 40, 30 20, 0 20))", 1},
                                 {"POLYGON((0 0, 0 20, 30 20, 30 0, 0 0))", 2})
        Using dialogs As New Dialogs(Dialogs.Click("OK"))
            Run(host, "QuareVik.LongestFlowPath")
            Assert.EndsWith("Longest flow path computation is completed!", dialogs.Messages.Last())
        End Using
        Dim paths = MapLayer(host, "LongestFlowpath999")
        Assert.Equal({"LINESTRING (25 35, 25 25, 15 25, 15 20)", "LINESTRING (5 15, 15 15, 15 5)"}, Shapes(paths))
        Assert.Equal({1.0, 2.0}, Values(paths, "DrainID").Cast(Of Double))
        Assert.Equal({25.0, 20.0}, Values(paths, "LongestFL").Cast(Of Double))
        Assert.Equal({40.0, 20.0}, Values(paths, "LengthDown").Cast(Of Double))
        Assert.Equal({CObj(40.0), DBNull.Value}, Values(paths, "ElevUP"))
        Assert.Equal({CObj(25.0), DBNull.Value}, Values(paths, "ElevDS"))
        Assert.Equal({CObj(0.6), DBNull.Value}, Values(paths, "Slp"))
    End Sub

    <Fact>
    Public Sub BasinCentroidByCenterOfGravityMovesAnOutsideCentroidToTheBoundary()
        Dim host As New Host
        Dim folder = NewFolder()
        ' The U shape's centre of gravity (15, 13.57) is in its notch, 3.57 above the notch's floor.
        AddLayer(host, folder, "Subbasin", "HydroID:Integer", {Square(100, 0, 20), 1},
                 {"POLYGON((0 0, 30 0, 30 30, 20 30, 20 10, 10 10, 10 30, 0 30, 0 0))", 2})
        Using New Dialogs(Method("optCG"), Dialogs.Click("OK"))
            Run(host, "QuareVik.BasinCentroid")
        End Using
        Dim centroids = MapLayer(host, "Centroid999")
        Assert.Equal({"POINT (110 10)", "POINT (15 10)"}, Shapes(centroids))
        Assert.Equal({1.0, 2.0}, Values(centroids, "DrainID").Cast(Of Double))
    End Sub

    <Fact>
    Public Sub BasinCentroidByLongestFlowPathTakesItsMiddle()
        Dim host As New Host
        Dim folder = NewFolder()
        AddLayer(host, folder, "Subbasin", "HydroID:Integer", {Square(0, 0, 20), 1}, {Square(20, 0, 20), 2})
        ' The second subbasin has no flow path: its centroid gets no point.
        AddLayer(host, folder, "LongestFlowpath", "DrainID:Double", {"LINESTRING(2 18, 2 8, 12 8)", 1.0})
        Using dialogs As New Dialogs(Method("optFP"), Dialogs.Click("OK"))
            Run(host, "QuareVik.BasinCentroid")
            Assert.Equal("Basin Centroid: Basin centroid computation is completed!", dialogs.Messages.Last())
        End Using
        Dim centroids = MapLayer(host, "Centroid999")
        Assert.Equal({"POINT (2 8)", Nothing}, Shapes(centroids))
        Assert.Equal({1.0, 2.0}, Values(centroids, "DrainID").Cast(Of Double))
    End Sub

    <Fact>
    Public Sub BasinCentroidBy50PercentAreaTakesTheLeastAccumulationAboveHalfTheReach()
        Dim host As New Host
        Dim folder = NewFolder()
        ' The reach runs down the middle column; one cell short of its end the accumulation is 7,
        ' at its start 3: the cells above (3 + 7) / 2 = 5 hold 7, 7 and 9.
        AddGrid(host, folder, "FlowAccGrid", 10, {"0 3 0", "0 4 0", "1 5 0", "0 7 7", "0 9 0"})
        ' The second subbasin has no reach: its centroid gets no point.
        AddLayer(host, folder, "Subbasin", "HydroID:Integer", {"POLYGON((0 0, 0 50, 30 50, 30 0, 0 0))", 1}, {Square(100, 0, 10), 2})
        AddLayer(host, folder, "River", "HydroID:Integer,DrainID:Integer,NextDownID:Integer",
                 {"LINESTRING(15 45, 15 5)", 11, 1, Nothing}, {"LINESTRING(15 60, 15 45)", 12, 5, 11})
        Using dialogs As New Dialogs(Method("optArea"), Dialogs.Click("OK"))
            Run(host, "QuareVik.BasinCentroid")
            Assert.Equal("Basin Centroid: Basin centroid computation is completed!", dialogs.Messages.Last())
        End Using
        Dim centroids = MapLayer(host, "Centroid999")
        Assert.Equal({"POINT (15 15)", Nothing}, Shapes(centroids))
        Assert.Equal({1.0, 2.0}, Values(centroids, "DrainID").Cast(Of Double))
    End Sub

    ''' <summary>A subbasin (HydroID 1) with its flow path down x = 5 from y 35 to 5 and its centroid at (8, 20).</summary>
    Private Shared Sub CentroidalInput(ByVal host As Host, ByVal folder As String, ByVal path As Boolean, ByVal centroid As Boolean)
        AddLayer(host, folder, "Subbasin", "HydroID:Integer", {Square(0, 0, 40), 1}, {Square(100, 0, 10), Nothing})
        AddLayer(host, folder, "LongestFlowpath", "DrainID:Double", {"LINESTRING(5 35, 5 5)", If(path, 1.0, 2.0)})
        AddLayer(host, folder, "Centroid", "DrainID:Double", {"POINT(8 20)", If(centroid, 1.0, 2.0)})
    End Sub

    <Fact>
    Public Sub CentroidalFlowPathKeepsTheFlowPathFromTheCentroidDown()
        Dim host As New Host
        Dim folder = NewFolder()
        ' The second subbasin has no HydroID: it gets no path.
        CentroidalInput(host, folder, True, True)
        Using dialogs As New Dialogs(Dialogs.Click("OK"))
            Run(host, "QuareVik.CentroidalFlowPath")
            Assert.EndsWith("Centroidal Longest flow path computation is completed!", dialogs.Messages.Last())
        End Using
        Dim paths = MapLayer(host, "CentroidalLongestFlowpath999")
        Assert.Equal({"LINESTRING (5 20, 5 5)"}, Shapes(paths))
        Assert.Equal({1.0}, Values(paths, "DrainID").Cast(Of Double))
        Assert.Equal({15.0}, Values(paths, "CentroidalFL").Cast(Of Double))
    End Sub

    <Fact>
    Public Sub CentroidalFlowPathWantsTheFlowPathOfEverySubbasin()
        Dim host As New Host
        CentroidalInput(host, NewFolder(), False, True)
        Using dialogs As New Dialogs(Dialogs.Click("OK"))
            Run(host, "QuareVik.CentroidalFlowPath")
            Assert.Equal("CentroidalLongestFlowpathWp: Compute flow path for the drainage area and try again!", dialogs.Messages.Last())
        End Using
        Assert.Empty(Shapes(MapLayer(host, "CentroidalLongestFlowpath999")))
    End Sub

    <Fact>
    Public Sub CentroidalFlowPathWantsTheCentroidOfEverySubbasin()
        Dim host As New Host
        CentroidalInput(host, NewFolder(), True, False)
        Using dialogs As New Dialogs(Dialogs.Click("OK"))
            Run(host, "QuareVik.CentroidalFlowPath")
            Assert.Equal("CentroidalLongestFlowpathWp: Compute centroid for the drainage area and try again!", dialogs.Messages.Last())
        End Using
        Assert.Empty(Shapes(MapLayer(host, "CentroidalLongestFlowpath999")))
    End Sub

    <Fact>
    Public Sub AnEditSessionTheUserHasOpenStaysOpenWithItsEdits()
        Dim host As New Host
        Dim folder = NewFolder()
        AddGrid(host, folder, "FlowDirGrid", 10, {"4 4 4 4", "4 4 4 4", "4 4 4 4", "4 4 4 4"})
        AddGrid(host, folder, "RawDEM", 10, {"40 40 40 40", "30 30 30 30", "20 20 20 20", "10 10 10 10"})
        CentroidalInput(host, folder, True, True)
        Dim subbasins = MapLayer(host, "Subbasin")
        ' The user gives the second subbasin a HydroID in an edit session of their own and has not saved it.
        EditAsTheUser(subbasins, "HydroID", 2, 2)
        For Each job In {"LongestFlowPath", "BasinCentroid", "CentroidalFlowPath"}
            Using New Dialogs(If(job = "BasinCentroid", Method("optCG"), Dialogs.Click("OK")), Dialogs.Click("OK"))
                Run(host, "QuareVik." & job)
            End Using
            Assert.True(ApConfig.Editor.EditState = ESRI.ArcGIS.Editor.esriEditState.esriStateEditing AndAlso Equals(Values(subbasins, "HydroID")(1), 2), job)
        Next
        ApConfig.Editor.StopEditing(False)
    End Sub

    <Fact>
    Public Sub ARerunReplacesOnlyThePathsOfTheSubbasinsItProcesses()
        Dim host As New Host
        Dim folder = NewFolder()
        AddGrid(host, folder, "FlowDirGrid", 10, {"2 4 4", "1 4 16", "1 4 8", "1 4 16"})
        AddGrid(host, folder, "RawDEM", 10, {"50 45 40", "45 35 30", "30 25 20", "20 10 15"})
        Dim subbasins = AddLayer(host, folder, "Subbasin", "HydroID:Integer", {"POLYGON((0 20, 0 40, 30 40, 30 20, 0 20))", 1},
                                 {"POLYGON((0 0, 0 20, 30 20, 30 0, 0 0))", 2})
        Using New Dialogs(Dialogs.Click("OK"), Dialogs.Click("OK"), Dialogs.Click("OK"))
            Run(host, "QuareVik.LongestFlowPath")
            CType(subbasins, IFeatureSelection).SelectionSet = New SelectionSet(subbasins.FeatureClass, {2})
            Run(host, "QuareVik.LongestFlowPath")
        End Using
        Assert.Equal({1.0, 2.0}, Values(MapLayer(host, "LongestFlowpath999"), "DrainID").Cast(Of Double))
    End Sub

End Class
