Imports System.Windows.Forms
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Geodatabase
Imports Example

''' <summary>
''' The jobs of the core: Data Management, River/Basin Auto Name and Select HMS Processes, each
''' clicked as ArcMap does, with its dialogs answered.
''' </summary>
Public Class CoreJobTests

    <Fact>
    Public Sub HelpOpensTheHelpFile()
        Dim host As New Host
        Dim shown As String = Nothing
        ' Dialogs takes one handler per form, in the order the forms appear. This one copies the
        ' text of the box named Text before closing, so shown stays Nothing if no form is shown,
        ' and Assert.Contains then fails.
        Using New Dialogs(Sub(f)
                              shown = Dialogs.Find(Of TextBox)(f, Function(t) t.Name = "Text").Text
                              Dialogs.Click("Close")(f)
                          End Sub)
            Run(host, "QuareVik.Help")
        End Using
        Assert.Contains("Select HMS Processes", shown)
    End Sub

    <Fact>
    Public Sub BasinAutoNameNamesEverySubbasinFromItsHydroID()
        Dim host As New Host
        ' Each row array is the geometry and then the values of the listed fields, here HydroID 15
        ' and 2. Name is not among those fields, so the job has to add it before it writes.
        Dim subbasins = AddLayer(host, NewFolder(), "Subbasin", "HydroID:Integer", {Square(0, 0), 15}, {Square(10, 0), 2})
        ' Two forms are answered: the job's first dialog, and then the box with the completion
        ' notice. That is why Messages.Skip(1) leaves just the notice.
        Using dialogs As New Dialogs(Dialogs.Click("OK"), Dialogs.Click("OK"))
            Run(host, "QuareVik.BasinAutoName")
            Assert.Equal({"Basin Auto Name Computation: Basin autoname computation is completed!"}, dialogs.Messages.Skip(1))
        End Using
        ' The name is W, then the HydroID, then a trailing 0, in feature order: 15 gives W150 and
        ' 2 gives W20.
        Assert.Equal({"W150", "W20"}, Values(subbasins, "Name"))
    End Sub

    <Fact>
    Public Sub RiverAutoNameNamesEveryRiverFromItsHydroID()
        Dim host As New Host
        Dim rivers = AddLayer(host, NewFolder(), "River", "HydroID:Integer", {"LINESTRING(0 0, 5 5)", 7})
        Using New Dialogs(Dialogs.Click("OK"), Dialogs.Click("OK"))
            Run(host, "QuareVik.ReachAutoName")
        End Using
        ' Rivers follow the same rule with R, so HydroID 7 gives R70.
        Assert.Equal({"R70"}, Values(rivers, "Name"))
    End Sub

    <Fact>
    Public Sub AnEditSessionTheUserHasOpenStaysOpenWithItsEdits()
        Dim host As New Host
        Dim folder = NewFolder()
        AddShapefile(host, folder, "Subbasin", "HydroID,LossMet,TransMet,BaseMet", {Square(0, 0), 1, "1", "1", "1"})
        ' The river already has a Name of old, which the user's edit then replaces.
        Dim rivers = AddLayer(host, folder, "River", "HydroID:Integer,Name:String", {"LINESTRING(0 0, 5 5)", 7, "old"})
        ' The river's Name becomes mine inside an edit session that the test opens, not either
        ' job.
        EditAsTheUser(rivers, "Name", "mine")
        Using dialogs As New Dialogs(Dialogs.Click("OK"), Dialogs.Click("OK"), Dialogs.Click("OK"), Dialogs.Click("OK"), Dialogs.Click("OK"))
            Run(host, "QuareVik.ReachAutoName")
            Assert.StartsWith("RiverAutoNameWp: The editor is already editing", dialogs.Messages.Last())
            ' This is checked straight after the naming job: its R70 must not have replaced the
            ' user's pending edit.
            Assert.Equal({"mine"}, Values(rivers, "Name"))
            Run(host, "QuareVik.StandardHMSProcess")
            Assert.StartsWith("SelectHMSProcessWp: The editor is already editing", dialogs.Messages.Last())
        End Using
        Assert.Equal({"mine"}, Values(rivers, "Name"))
        ' Neither job stopped or saved the session that the user opened.
        Assert.True(Workspace.Open(folder).IsBeingEdited())
    End Sub

    <Fact>
    Public Sub ANullHydroIDStopsTheNamingAndLeavesTheLayerAsItWas()
        Dim host As New Host
        ' The second subbasin has a null HydroID, and both features already have a Name.
        Dim subbasins = AddLayer(host, NewFolder(), "Subbasin", "HydroID:Integer,Name:String", {Square(0, 0), 1, "old"}, {Square(10, 0), Nothing, "keep"})
        Using dialogs As New Dialogs(Dialogs.Click("OK"), Dialogs.Click("OK"))
            Run(host, "QuareVik.BasinAutoName")
            Assert.Equal("BasinAutoNameWp: HydroID is not populated for Subbasin.", dialogs.Messages.Last())
        End Using
        ' The first feature, whose HydroID 1 would give W10, also keeps old, so no name is written
        ' when any HydroID is null.
        Assert.Equal({"old", "keep"}, Values(subbasins, "Name"))
    End Sub

    <Fact>
    Public Sub ACancelledLayerDialogStopsQuietly()
        Dim host As New Host
        Dim rivers = AddLayer(host, NewFolder(), "River", "HydroID:Integer,Name:String", {"LINESTRING(0 0, 5 5)", 7, "old"})
        Using dialogs As New Dialogs(Dialogs.Click("Cancel"))
            Run(host, "QuareVik.ReachAutoName")
            ' Exactly one entry is recorded, that of the cancelled dialog, so no error or
            ' completion box follows it.
            Assert.Single(dialogs.Messages)
        End Using
        Assert.Equal({"old"}, Values(rivers, "Name"))
    End Sub

    <Fact>
    Public Sub DataManagementBindingIsTheNextDialogsDefault()
        Dim host As New Host
        Dim folder = NewFolder()
        ' There are two polygon layers in one folder: Basins (HydroID 4) is picked in Data
        ' Management, and Subbasin is the one the job's name would point to.
        Dim other = AddLayer(host, folder, "Basins", "HydroID:Integer", {Square(0, 0), 4})
        Dim subbasins = AddLayer(host, folder, "Subbasin", "HydroID:Integer", {Square(0, 0), 5})
        Dim chosen As String = Nothing
        Using New Dialogs(Sub(f)
                              ' In Data Management's dialog, the Subbasin combo is switched to the
                              ' Basins layer before OK.
                              Dialogs.Find(Of ComboBox)(f, Function(c) c.Name = "Subbasin").Text = "Basins"
                              Dialogs.Click("OK")(f)
                          End Sub,
                          Sub(f)
                              ' The Basin Auto Name dialog opens with that binding already in its
                              ' Subbasin combo, and it is read and accepted unchanged.
                              chosen = Dialogs.Find(Of ComboBox)(f, Function(c) c.Name = "Subbasin").Text
                              Dialogs.Click("OK")(f)
                          End Sub)
            Run(host, "QuareVik.DataMgtMain")
            Run(host, "QuareVik.BasinAutoName")
        End Using
        Assert.Equal("Basins", chosen)
        ' HydroID 4 gives W40 on Basins, while the Subbasin layer never gets a Name field, so
        ' FindField returns -1.
        Assert.Equal({"W40"}, Values(other, "Name"))
        Assert.Equal(-1, subbasins.FeatureClass.FindField("Name"))
    End Sub

    <Fact>
    Public Sub SelectHMSProcessesWritesTheChosenMethodsToTheSelectedSubbasinsAndAllRivers()
        Dim host As New Host
        Dim folder = NewFolder()
        ' A shapefile that comes with the method fields, as Background Shape File writes them.
        Dim subbasins = AddShapefile(host, folder, "Subbasin", "HydroID,LossMet,TransMet,BaseMet", {Square(0, 0), 1, "1", "1", "1"}, {Square(10, 0), 2, "1", "1", "1"})
        Dim rivers = AddLayer(host, folder, "River", "HydroID:Integer", {"LINESTRING(0 0, 5 5)", 3}, {"LINESTRING(5 5, 9 9)", 4})
        ' Only the feature with ID 2, the second subbasin, is selected, and the rivers have no
        ' selection.
        CType(subbasins, IFeatureSelection).SelectionSet = New SelectionSet(subbasins.FeatureClass, {2})
        Dim listed As String() = Nothing
        Using New Dialogs(Dialogs.Click("OK"),
                          Sub(f)
                              Dim loss = Dialogs.Find(Of ComboBox)(f, Function(c) c.Name = "cboLoss")
                              ' The offered loss methods are kept, to check that the
                              ' current-method entry and Initial+Constant are listed.
                              listed = loss.Items.Cast(Of Object).Select(Function(o) o.ToString()).ToArray()
                              loss.SelectedItem = "SCS"
                              Dialogs.Find(Of ComboBox)(f, Function(c) c.Name = "cboRoute").SelectedItem = "Lag"
                              Dialogs.Click("OK")(f)
                          End Sub)
            Run(host, "QuareVik.StandardHMSProcess")
        End Using
        Assert.Contains("[Current Method]", listed)
        Assert.Contains("Initial+Constant", listed)
        ' Only the selected subbasin gets SCS, written as 2. The unselected one keeps 1.
        Assert.Equal({"1", "2"}, Values(subbasins, "LossMet"))
        ' PctImp is added to the shapefile: the selected subbasin gets 0 and the other is left
        ' null.
        Assert.Equal({DBNull.Value, CObj(0.0)}, Values(subbasins, "PctImp"))
        ' The transform combo is not touched in the dialog, so both subbasins keep 1.
        Assert.Equal({"1", "1"}, Values(subbasins, "TransMet"))
        ' Every river gets Lag, written as 3, although no river was selected.
        Assert.Equal({"3", "3"}, Values(rivers, "RouteMet"))
        ' The job leaves the user's selection as it found it.
        Assert.Equal({2}, CType(CType(subbasins, IFeatureSelection).SelectionSet, SelectionSet).IDs)
    End Sub

End Class
