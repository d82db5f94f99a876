Imports System.Windows.Forms
Imports ESRI.ArcGIS.Carto
Imports Example

''' <summary>
''' The HMS schematic and the HMS files written from it: HMS Schematic, Distributed Basin Model and
''' Grid Cell Parameter File, each clicked as ArcMap does, with its dialogs answered.
''' </summary>
Public Class SchematicJobTests

    ''' <summary>
    ''' Columns of the River layer; a river row is {wkt, Name, FROM_NODE, TO_NODE, ISHEAD, ISDONE},
    ''' with ISHEAD 1 marking a head river that has no river upstream of its FROM_NODE.
    ''' </summary>
    Private Const RiverFields As String = "Name:String,FROM_NODE:Integer,TO_NODE:Integer,ISHEAD:SmallInteger,ISDONE:SmallInteger"

    ''' <summary>
    ''' W10 and W20 drain by the head rivers R10 (node 1 to 3) and R20 (2 to 3) to node 3, W30 by
    ''' R30 (3 to 4) to the project point at node 4. Returns the folder.
    ''' </summary>
    Private Function Network(ByVal host As Host) As String
        Dim folder = NewFolder()
        ' The project point (10 1) is the last vertex of R30, so node 4, R30's TO_NODE, is the
        ' node that ends at it.
        AddLayer(host, folder, "ProjectPoint", "Name:String", {"POINT(10 1)", "Outlet"})
        AddLayer(host, folder, "Centroid", "HydroID:Integer", {"POINT(3 15)", 1}, {"POINT(17 15)", 2}, {"POINT(7 5)", 3})
        ' R10 and R20 both end at (10 10), where R30 starts; ISDONE is 0 on every row so the
        ' schematic test can see all three set to 1.
        AddLayer(host, folder, "River", RiverFields, {"LINESTRING(5 18, 10 10)", "R10", 1, 3, 1, 0},
                 {"LINESTRING(15 18, 10 10)", "R20", 2, 3, 1, 0}, {"LINESTRING(10 10, 10 1)", "R30", 3, 4, 0, 0})
        ' Square(x, y) is a 10 by 10 polygon from x, y, so W10 covers 0 to 10 by 10 to 20.
        AddLayer(host, folder, "Subbasin", "Name:String", {Square(0, 10), "W10"}, {Square(10, 10), "W20"}, {Square(5, 0), "W30"})
        Return folder
    End Function

    Private Function Layer(ByVal host As Host, ByVal name As String) As IFeatureLayer
        ' First throws when no layer has the name, so a test reading HMSNode999 or HMSLink999 also
        ' checks that the layer is in the map.
        Return Enumerable.Range(0, host.Map.LayerCount).Select(Function(i) host.Map.Layer(i)).First(Function(l) l.Name = name)
    End Function

    ''' <summary>The elements of an HMS layer as "Name Type>DSName", sorted.</summary>
    Private Function Elements(ByVal host As Host, ByVal name As String, ByVal typeField As String) As String()
        Dim hmsLayer = Layer(host, name)
        ' Values reads in OID order, so index i of each array is the same feature.
        Dim types = Values(hmsLayer, typeField), downstream = Values(hmsLayer, "DSName")
        ' A null DSName formats as nothing, giving "Outlet4 Sink>"; the ordinal sort makes the
        ' result independent of the order the schematic writes its features.
        Return Values(hmsLayer, "Name").Select(Function(n, i) String.Format("{0} {1}>{2}", n, types(i), downstream(i))).OrderBy(Function(s) s, StringComparer.Ordinal).ToArray()
    End Function

    Private Function RunSchematic(ByVal host As Host) As String
        Using dialogs As New Dialogs(Dialogs.Click("OK"))
            Run(host, "QuareVik.HMSSchematicTopo")
            ' The last message is the one giving the outcome, success or the reason it stopped.
            Return dialogs.Messages.Last()
        End Using
    End Function

    <Fact>
    Public Sub HMSSchematicMakesTheNodesAndLinksOfTheNetwork()
        Dim host As New Host
        Network(host)
        Assert.EndsWith("HMS Schematic is created.", RunSchematic(host))
        ' Nodes are named by type and node number: the sources at head nodes 1 and 2, J3 where the
        ' heads meet, Outlet4 at the project point, and each subbasin drains to the TO_NODE of its
        ' river.
        Assert.Equal({"J3 Junction>R30", "Outlet4 Sink>", "Source1 Source>J3", "Source2 Source>J3", "W10 Subbasin>J3", "W20 Subbasin>J3", "W30 Subbasin>Outlet4"},
                     Elements(host, "HMSNode999", "NodeType"))
        ' Only R30, between two non-source nodes, is a reach; the head rivers R10 and R20 give no
        ' link.
        Assert.Equal({"R30 Reach>Outlet4", "W10 Subbasin>J3", "W20 Subbasin>J3", "W30 Subbasin>Outlet4"}, Elements(host, "HMSLink999", "LinkType"))
        Assert.Equal({1, 1, 1}, Values(Layer(host, "River"), "ISDONE").Select(Function(v) CInt(v)))
    End Sub

    <Fact>
    Public Sub DistributedBasinModelWritesEveryElementWithItsDownstreamAndMethods()
        Dim host As New Host
        Dim folder = Network(host)
        ' W30 and R30 without a Name: the schematic names them W3 and R3 by their OIDs.
        For Each name In {"Subbasin", "River"}
            Dim fc = Layer(host, name).FeatureClass
            ' OID 3 is the third row of each layer, W30 and R30.
            Dim feature = fc.GetFeature(3)
            feature.Value(fc.FindField("Name")) = DBNull.Value
            feature.Store()
        Next
        RunSchematic(host)
        Using New Dialogs(Dialogs.Click("OK"),
                          Sub(f)
                              ' The loss and routing methods chosen here come back as "LossRate:
                              ' SCS" and "Route: Lag" in the basin file.
                              Dialogs.Find(Of ComboBox)(f, Function(c) c.Name = "cboLoss").SelectedItem = "SCS"
                              Dialogs.Find(Of ComboBox)(f, Function(c) c.Name = "cboRoute").SelectedItem = "Lag"
                              Dialogs.Click("OK")(f)
                          End Sub)
            Run(host, "QuareVik.StandardHMSProcess")
        End Using
        Using dialogs As New Dialogs()
            Run(host, "QuareVik.DistributedBasinModel")
            ' Single also checks that the export shows no dialog besides its one message.
            Assert.StartsWith("Distributed Basin Model: Export completed." & vbCrLf & "Basin file location=", dialogs.Messages.Single())
        End Using
        Dim text = IO.File.ReadAllText(IO.Path.Combine(folder, "Layers.basin"))
        Dim nl = Environment.NewLine
        Assert.StartsWith("Basin: Layers" & nl & "     Unit System: Metric" & nl & "End:" & nl, text)
        For Each subbasin In {"W10 J3", "W20 J3", "W3 Outlet4"}
            ' Each subbasin is a 10 by 10 square of area 100, and the expected Area is one
            ' millionth of that, 0.0001.
            Assert.Contains(nl & "Subbasin: " & subbasin.Split(" "c)(0) & nl & "     Area: 0.0001" & nl & "     Downstream: " & subbasin.Split(" "c)(1) & nl &
                            nl & "     LossRate: SCS" & nl & "End:" & nl, text)
        Next
        Assert.Contains(nl & "Reach: R3" & nl & "     Downstream: Outlet4" & nl & nl & "     Route: Lag" & nl & "End:" & nl, text)
        Assert.Contains(nl & "Junction: J3" & nl & "     Downstream: R3" & nl & "End:" & nl, text)
        Assert.Contains(nl & "Sink: Outlet4" & nl & "End:" & nl, text)
        ' Seven blocks: the header, three subbasins, one reach, one junction and one sink; the
        ' sources Source1 and Source2 are written as no block, and splitting on "End:" gives one
        ' more piece than there are blocks.
        Assert.Equal(7, text.Split({"End:"}, StringSplitOptions.None).Length - 1)
    End Sub

    <Fact>
    Public Sub GridCellParameterFileListsTheCellsOfEachSubbasin()
        Dim host As New Host
        Dim folder = NewFolder()
        ' A shapefile, whose field names stop at 10 characters.
        AddShapefile(host, folder, "GridCell", "Name,CELL_X,CELL_Y,TravelLen,CELL_Area",
                 {Square(0, 0, 2), "W10", 0, 0, 1.5, 4.0}, {Square(2, 0, 2), "W20", 1, 0, 0.5, 4.0}, {Square(0, 2, 2), "W10", 0, 1, 2.25, 3.5})
        Using dialogs As New Dialogs()
            Run(host, "QuareVik.GridCellParameter")
            Assert.StartsWith("Grid Cell Parameter File: Export completed." & vbCrLf & "Gridcell file location=", dialogs.Messages.Single())
        End Using
        Dim nl = Environment.NewLine
        ' Cells are grouped under their subbasin in first-seen order, W10's two cells in OID
        ' order, and 4.0 is written as "4".
        Assert.Equal("Parameter Order: Xcoord Ycoord TravelLength Area" & nl & "End:" & nl &
                     nl & "Subbasin: W10" & nl & "     GridCell: 0 0 1.5 4" & nl & "     GridCell: 0 1 2.25 3.5" & nl & "End:" & nl &
                     nl & "Subbasin: W20" & nl & "     GridCell: 1 0 0.5 4" & nl & "End:" & nl,
                     IO.File.ReadAllText(IO.Path.Combine(folder, "Layers.mod")))
    End Sub

    <Fact>
    Public Sub TheSinkIsAtTheProjectPointAndANodeBetweenTwoRiversIsAJunction()
        Dim host As New Host
        Dim folder = NewFolder()
        ' The project point (19 5) is where R20 ends and R30 starts, so R30 lies downstream of the
        ' outlet.
        AddLayer(host, folder, "ProjectPoint", "Name:String", {"POINT(19 5)", "Outlet"})
        AddLayer(host, folder, "Centroid", "HydroID:Integer", {"POINT(5 8)", 1}, {"POINT(15 8)", 2})
        ' Every river starts with ISDONE 1, so the assertion at the end shows R30, beyond the
        ' outlet, set back to 0.
        Dim rivers = AddLayer(host, folder, "River", RiverFields, {"LINESTRING(1 5, 10 5)", "R10", 1, 2, 1, 1},
                              {"LINESTRING(10 5, 19 5)", "R20", 2, 3, 0, 1}, {"LINESTRING(19 5, 25 5)", "R30", 3, 4, 0, 1})
        AddLayer(host, folder, "Subbasin", "Name:String", {Square(0, 0), "W10"}, {Square(10, 0), "W20"})
        Assert.EndsWith("HMS Schematic is created.", RunSchematic(host))
        ' Node 2, between R10 and R20, is a junction, node 3 at the project point is the sink, and
        ' W20 drains to it directly.
        Assert.Equal({"J2 Junction>R20", "Outlet3 Sink>", "Source1 Source>J2", "W10 Subbasin>J2", "W20 Subbasin>Outlet3"}, Elements(host, "HMSNode999", "NodeType"))
        Assert.Equal({"R20 Reach>Outlet3", "W10 Subbasin>J2", "W20 Subbasin>Outlet3"}, Elements(host, "HMSLink999", "LinkType"))
        Assert.Equal({1, 1, 0}, Values(rivers, "ISDONE").Select(Function(v) CInt(v)))
    End Sub

    <Fact>
    Public Sub ASingleRiverIsNoReachItsSubbasinDrainsToTheSink()
        Dim host As New Host
        Dim folder = NewFolder()
        ' The project point (5 0) is the end of the only river, whose head node 1 is its
        ' FROM_NODE.
        AddLayer(host, folder, "ProjectPoint", "Name:String", {"POINT(5 0)", "Outlet"})
        AddLayer(host, folder, "Centroid", "HydroID:Integer", {"POINT(3 3)", 1})
        AddLayer(host, folder, "River", RiverFields, {"LINESTRING(2 8, 5 0)", "R10", 1, 2, 1, 0})
        AddLayer(host, folder, "Subbasin", "Name:String", {Square(0, 0), "W10"})
        Assert.EndsWith("HMS Schematic is created.", RunSchematic(host))
        ' With no river between two non-source nodes there is no reach and no junction: the source
        ' and W10 both drain to Outlet2.
        Assert.Equal({"Outlet2 Sink>", "Source1 Source>Outlet2", "W10 Subbasin>Outlet2"}, Elements(host, "HMSNode999", "NodeType"))
        Assert.Equal({"W10 Subbasin>Outlet2"}, Elements(host, "HMSLink999", "LinkType"))
    End Sub

    <Fact>
    Public Sub AProjectPointAwayFromTheRiverEndsStopsTheSchematic()
        Dim host As New Host
        Dim folder = NewFolder()
        ' (5 4) lies on R10 between its ends (5 8) and (5 0), at neither end.
        AddLayer(host, folder, "ProjectPoint", "Name:String", {"POINT(5 4)", "Outlet"})
        AddLayer(host, folder, "Centroid", "HydroID:Integer", {"POINT(3 3)", 1})
        AddLayer(host, folder, "River", RiverFields, {"LINESTRING(5 8, 5 0)", "R10", 1, 2, 1, 0})
        AddLayer(host, folder, "Subbasin", "Name:String", {Square(0, 0), "W10"})
        Assert.EndsWith("HMS Schematic: No river ends at the project point.", RunSchematic(host))
        ' Layer finds HMSNode999, so the layer is in the map but holds no features.
        Assert.Empty(Values(Layer(host, "HMSNode999"), "Name"))
    End Sub

    <Fact>
    Public Sub ABasinModelWithoutTheSchematicWritesNoFile()
        Dim host As New Host
        Dim folder = Network(host)
        Using dialogs As New Dialogs()
            ' No schematic was run, so HMSNode999 is absent and the export fails naming it.
            Run(host, "QuareVik.DistributedBasinModel")
            Assert.StartsWith("Distributed Basin Model: Export failed: The layer HMSNode999 is not in the map.", dialogs.Messages.Single())
        End Using
        Assert.False(IO.File.Exists(IO.Path.Combine(folder, "Layers.basin")))
    End Sub

End Class
