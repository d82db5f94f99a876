Imports System.Windows.Forms
Imports ESRI.ArcGIS.Geodatabase
Imports Example

''' <summary>
''' The meteorologic model and HMS project files, clicked as ArcMap does.
''' </summary>
Public Class MetModelJobTests

    ''' <summary>The BasinHeader table of the default project 999, with its unit system.</summary>
    Private Shared Sub AddBasinHeader(ByVal folder As String)
        ' The jobs find this table by name. AFailedMetModelRunLeavesTheUsersEditSessionOpen runs
        ' without it, and the job's last message then names BasinHeader999.
        Dim table = Workspace.Open(folder).CreateTable("BasinHeader999")
        table.AddField(New Field("PROJUNIT", esriFieldType.esriFieldTypeString))
        Dim row = table.CreateRow()
        ' One row is enough: its PROJUNIT value is what the met file later reports as "Unit
        ' System: English".
        row.Value(table.FindField("PROJUNIT")) = "English"
        row.Store()
    End Sub

    Private Shared Function FileLines(ByVal folder As String, ByVal name As String) As String()
        Return IO.File.ReadAllLines(IO.Path.Combine(folder, name))
    End Function

    ''' <summary>Clicks a command on a system whose decimal separator is a comma.</summary>
    Private Shared Sub RunWithCommaCulture(ByVal host As Host, ByVal progId As String)
        Dim culture = Threading.Thread.CurrentThread.CurrentCulture
        ' German culture uses a comma as decimal separator, so a number formatted with the current
        ' culture would come out as 4,5 instead of 4.5. The assertions on the written files catch
        ' that.
        Threading.Thread.CurrentThread.CurrentCulture = New Globalization.CultureInfo("de-DE")
        Try
            Run(host, progId)
        Finally
            ' Restored in Finally so that a failing run does not leave later tests on the German
            ' culture.
            Threading.Thread.CurrentThread.CurrentCulture = culture
        End Try
    End Sub

    <Fact>
    Public Sub SubbasinTimeSeriesWritesOneGagePerNamedSubbasin()
        Dim host As New Host
        Dim folder = NewFolder()
        ' There are two subbasins, and the second has a Null Name, so the job has to skip one and
        ' say so.
        AddLayer(host, folder, "Subbasin", "HydroID:Integer,Name:String", {Square(0, 0), 1, "W10"}, {Square(10, 0), 2, Nothing})
        AddBasinHeader(folder)
        Using dialogs As New Dialogs(Dialogs.Click("OK"))
            Run(host, "QuareVik.SubbasinTimeSeries")
            ' The skipped subbasin is reported to the user rather than dropped silently.
            Assert.Contains(dialogs.Messages, Function(m) m.Contains("Subbasins with Null name are skipped"))
        End Using
        Dim met = FileLines(folder, "Layers.met")
        ' The third and fourth lines carry the timestamp. The date is a one- or two-digit day, a
        ' capitalised month name and a four-digit year; the time is three two-digit fields.
        Assert.Matches("^   Last Modified Date: \d{1,2} [A-Z][a-z]+ \d{4}$", met(2))
        Assert.Matches("^   Last Modified Time: \d\d:\d\d:\d\d$", met(3))
        ' This value comes from the PROJUNIT row stored by AddBasinHeader.
        Assert.Contains("   Unit System: English", met)
        ' Only W10 gets a Subbasin block; the Null-named subbasin gets none.
        Assert.Equal(1, met.Count(Function(l) l.StartsWith("Subbasin: ")))
        Assert.Contains("   Gage: W10", met)
        ' The gage file lists the same single gage, which carries the subbasin's own name.
        Assert.Equal({"Gage: W10"}, FileLines(folder, "Layers.gage").Where(Function(l) l.StartsWith("Gage:")))
    End Sub

    <Fact>
    Public Sub AnsweringNoToTheOverwritePromptKeepsTheMetFile()
        Dim host As New Host
        Dim folder = NewFolder()
        AddLayer(host, folder, "Subbasin", "HydroID:Integer,Name:String", {Square(0, 0), 1, "W10"})
        AddBasinHeader(folder)
        ' A met file already exists, so the job has to ask before overwriting it.
        IO.File.WriteAllText(IO.Path.Combine(folder, "Layers.met"), "old")
        ' The handlers answer the dialogs in the order they appear: OK for the first, and No for
        ' the overwrite prompt.
        Using New Dialogs(Dialogs.Click("OK"), Dialogs.Click("No"))
            Run(host, "QuareVik.SubbasinTimeSeries")
        End Using
        ' The old content survives, and since the run stopped at the prompt, no gage file is
        ' written either.
        Assert.Equal({"old"}, FileLines(folder, "Layers.met"))
        Assert.False(IO.File.Exists(IO.Path.Combine(folder, "Layers.gage")))
    End Sub

    <Fact>
    Public Sub AFailedMetModelRunLeavesTheUsersEditSessionOpen()
        ' Each job gets a fresh host and folder, so a failure in one cannot carry into the next.
        For Each job In {"SubbasinTimeSeries", "DesignGage", "WeightedGage"}
            Dim host As New Host
            Dim folder = NewFolder()
            ' No BasinHeader table: reading the unit system fails once the met file is open.
            Dim subbasins = AddLayer(host, folder, "Subbasin", "HydroID:Integer,Name:String,RainDesign:Double", {Square(0, 0), 1, "W10", 4.5})
            ' RainDesign serves DesignGage, and the GagePoly and IntersectPoly layers serve
            ' WeightedGage. Every job therefore has its inputs and fails only at the missing
            ' table.
            AddLayer(host, folder, "GagePoly", "HydroID:Integer,Name:String", {Square(0, 0), 101, "G1"})
            AddLayer(host, folder, "IntersectPoly", "KeyFrom:Integer,KeyTo:Integer,PctTo:Double", {Square(0, 0), 101, 1, 100.0})
            ' Opens an edit session the way the user would and changes Name to W11 without saving.
            ' The failed job must neither end this session nor lose the edit.
            EditAsTheUser(subbasins, "Name", "W11")
            Using dialogs As New Dialogs(Dialogs.Click("OK"), Dialogs.Click("OK"))
                Run(host, "QuareVik." & job)
                ' The last message is the error, and it names the missing table.
                Assert.Contains("BasinHeader999", dialogs.Messages.Last())
            End Using
            ' The shared editor on ApConfig must still be in the editing state after the failure.
            Assert.Equal(ESRI.ArcGIS.Editor.esriEditState.esriStateEditing, QuareVik.ApConfig.Editor.EditState)
            Assert.Equal({"W11"}, Values(subbasins, "Name"))
        Next
    End Sub

    <Fact>
    Public Sub HMSProjectSetupWritesTheProjectAndCopiesTheModelFiles()
        Dim host As New Host
        Dim folder = NewFolder()
        ' Project setup runs here without any BasinHeader table; it gets the subbasin layer and an
        ' existing met file to copy.
        AddLayer(host, folder, "Subbasin", "HydroID:Integer", {Square(0, 0), 1})
        IO.File.WriteAllText(IO.Path.Combine(folder, "Layers.met"), "met")
        ' The hms subfolder does not exist yet, so the files asserted below can only be there if
        ' the run creates it.
        Dim project = IO.Path.Combine(NewFolder(), "hms")
        Dim report As String = Nothing
        Using New Dialogs(Sub(f)
                              ' The folder chooser is reached by reflection through the form's
                              ' non-public owner field. Its SelectedPath is set before OK is
                              ' clicked.
                              Dim chooser = f.GetType().GetField("owner", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).GetValue(f)
                              CType(chooser, FolderBrowserDialog).SelectedPath = project
                              Dialogs.Click("OK")(f)
                          End Sub,
                          Sub(f)
                              ' The second dialog is the copy report. Its text box is read before
                              ' Close, so the copy message can still be asserted after the run.
                              report = Dialogs.Find(Of TextBox)(f, Function(t) t.Name = "Text").Text
                              Dialogs.Click("Close")(f)
                          End Sub)
            Run(host, "QuareVik.HMSProjectSetup")
        End Using
        Dim hms = FileLines(project, "Layers.hms")
        ' The project is named Layers, the same base name as the met and gage files that the other
        ' jobs write.
        Assert.Equal("Project: Layers", hms(0))
        Assert.Contains("     FileName: Layers.met", hms)
        ' The met file arrives in the project folder with its content unchanged.
        Assert.Equal("met", IO.File.ReadAllText(IO.Path.Combine(project, "Layers.met")))
        Assert.Contains("Layers.met successfully copied", report)
    End Sub

    <Fact>
    Public Sub GenerateASCIIGridWritesTheAreaWeightedValueOfEachCell()
        Dim host As New Host
        Dim folder = NewFolder()
        ' Cell (1,1): areas 300 and 100 with CN 10 and 2 give 8; cell (1,2) has no piece; no cell
        ' has index 3, whose column and row hold NODATA.
        AddLayer(host, folder, "GridCell", "CELL_X:Integer,CELL_Y:Integer,CELL_Area:Double,CN:Double",
                 {"POLYGON((0 0, 0 30, 10 30, 10 0, 0 0))", 1, 1, 400.0, 10.0},
                 {"POLYGON((10 0, 10 10, 20 10, 20 0, 10 0))", 1, 1, 400.0, 2.0},
                 {Square(20, 0), 2, 1, 100.0, 5.0},
                 {Square(20, 20), 2, 2, 100.0, 7.0},
                 {Square(40, 40), 4, 4, 100.0, 3.5})
        Using New Dialogs(Sub(f)
                              ' Choosing Curve Number selects the CN field; the output file
                              ' checked below is LayersCN.asc.
                              Dialogs.Find(Of ComboBox)(f, Function(c) c.Name = "cboParam").SelectedItem = "Curve Number"
                              Dialogs.Click("OK")(f)
                          End Sub, Dialogs.Click("OK"))
            ' Under the comma culture, 3.5 must still be written with a point.
            RunWithCommaCulture(host, "QuareVik.GenerateASCIIGrid")
        End Using
        ' Rows run from CELL_Y 4 at the top down to CELL_Y 1, and columns run from CELL_X 1 to 4.
        ' The 4 columns and 4 rows match the largest CELL_X and CELL_Y, and cells with no piece
        ' hold -9999.
        Assert.Equal({"ncols         4", "nrows         4", "xllcorner     2000", "yllcorner     2000", "cellsize      2000", "NODATA_value  -9999",
                      " -9999 -9999 -9999 3.5", " -9999 -9999 -9999 -9999", " -9999 7 -9999 -9999", " 8 5 -9999 -9999"}, FileLines(folder, "LayersCN.asc"))
    End Sub

    <Fact>
    Public Sub DesignGageWritesEachSubbasinsDesignDepthUnderTheChosenGage()
        Dim host As New Host
        Dim folder = NewFolder()
        AddLayer(host, folder, "Subbasin", "HydroID:Integer,Name:String,RainDesign:Double", {Square(0, 0), 1, "W10", 4.5})
        AddBasinHeader(folder)
        Dim gages As String() = Nothing
        Using New Dialogs(Dialogs.Click("OK"),
                          Sub(f)
                              ' Captures the offered gage names before choosing one, so the list
                              ' can be checked after the dialog has closed.
                              Dim combo = Dialogs.Find(Of ComboBox)(f, Function(c) c.Name = "cboGages")
                              gages = combo.Items.Cast(Of Object).Select(Function(o) o.ToString()).ToArray()
                              combo.SelectedItem = "10-Year 24-Hour"
                              Dialogs.Click("OK")(f)
                          End Sub)
            RunWithCommaCulture(host, "QuareVik.DesignGage")
        End Using
        ' The list offers more storms than the one picked, among them 100-Year 24-Hour.
        Assert.Contains("100-Year 24-Hour", gages)
        Dim met = FileLines(folder, "Layers.met")
        Assert.Contains("   Precipitation Method: Specified Average", met)
        Dim i = Array.IndexOf(met, "Subbasin: W10")
        ' The two lines after the subbasin header name the chosen storm and W10's RainDesign value
        ' of 4.5. The value is written with a point despite the comma culture.
        Assert.Equal({"   Gage: 10-Year 24-Hour", "   Total Storm Precipitation: 4.5"}, met.Skip(i + 1).Take(2))
        ' The gage file's first line names hmsdesign as the gage manager, and hmsdesign.dss is
        ' placed beside the project files.
        Assert.Equal("Gage Manager: hmsdesign", FileLines(folder, "Layers.gage")(0))
        Assert.True(IO.File.Exists(IO.Path.Combine(folder, "hmsdesign.dss")))
    End Sub

    <Fact>
    Public Sub GenerateDSSRunsTheConverterAndReportsByItsExitCode()
        Dim host As New Host
        Dim folder = NewFolder()
        Dim grid = IO.Path.Combine(folder, "cn.asc")
        ' A 2 × 1 grid whose only data row is 8 5; that row must reappear near the end of the
        ' converted file.
        IO.File.WriteAllLines(grid, {"ncols 2", "nrows 1", "xllcorner 0", "yllcorner 0", "cellsize 2000", "NODATA_value -9999", " 8 5"})
        Dim dss = IO.Path.Combine(folder, "cn.dss")
        ' Builds a handler that fills the converter form and clicks OK. It uses the given input
        ' grid, the shared output path, and the path parts SHG, BASIN and PRECIP.
        Dim answer = Function(input As String) As Action(Of Form)
                         Return Sub(f)
                                    Dialogs.Find(Of TextBox)(f, Function(t) t.Name = "txtASCII").Text = input
                                    Dialogs.Find(Of TextBox)(f, Function(t) t.Name = "txtDSS").Text = dss
                                    Dialogs.Find(Of TextBox)(f, Function(t) t.Name = "txtA").Text = "SHG"
                                    Dialogs.Find(Of TextBox)(f, Function(t) t.Name = "txtB").Text = "BASIN"
                                    Dialogs.Find(Of ComboBox)(f, Function(c) c.Name = "cboC").SelectedItem = "PRECIP"
                                    Dialogs.Click("OK")(f)
                                End Sub
                     End Function
        ' The first run gets the form with the real grid, then OK on its result. The second run
        ' gets the form pointing at a grid that does not exist.
        Using dialogs As New Dialogs(answer(grid), Dialogs.Click("OK"), answer(grid & ".missing"))
            Run(host, "QuareVik.AsciiToDSS")
            Run(host, "QuareVik.AsciiToDSS")
            ' Entries 1 and 3 are the result messages of the two runs. The real grid gives success
            ' and the missing one gives an error, which the job tells apart by the converter's
            ' exit code.
            Assert.EndsWith("is successfully created!", dialogs.Messages(1))
            Assert.StartsWith("Generate DSS from ASCII Grid: Error occured while creating DSS file", dialogs.Messages(3))
        End Using
        Dim lines = IO.File.ReadAllLines(dss)
        ' The record line joins parts A, B and C from the form; the remaining path parts stay
        ' empty.
        Assert.Equal("RECORD /SHG/BASIN/PRECIP////", lines(1))
        ' The grid's data row comes through unchanged as the second-to-last line.
        Assert.Equal(" 8 5", lines(lines.Length - 2))
    End Sub

    ''' <summary>Subbasins W10 and W20, gage polygons G1 and G2, and the pieces where they overlap.</summary>
    Private Shared Sub AddGageLayers(ByVal host As Host, ByVal folder As String, ByVal pctTo As Object)
        ' W10 has HydroID 1 and W20 has HydroID 2. Each IntersectPoly piece links a gage by
        ' KeyFrom to a subbasin by KeyTo, with PctTo as that piece's share of the subbasin.
        AddLayer(host, folder, "Subbasin", "HydroID:Integer,Name:String", {Square(0, 0), 1, "W10"}, {Square(10, 0), 2, "W20"})
        AddLayer(host, folder, "GagePoly", "HydroID:Integer,Name:String", {Square(0, 0, 20), 101, "G1"}, {Square(5, 0, 5), 102, "G2"})
        ' W10 is split 33.333 to G1 and pctTo to G2, while W20 lies wholly in G1 at 100. Passing
        ' Nothing for pctTo leaves W10 with a Null piece.
        AddLayer(host, folder, "IntersectPoly", "KeyFrom:Integer,KeyTo:Integer,PctTo:Double",
                 {Square(0, 0, 3), 101, 1, 33.333}, {Square(3, 0, 3), 102, 1, pctTo}, {Square(10, 0), 101, 2, 100.0})
        AddBasinHeader(folder)
    End Sub

    <Fact>
    Public Sub WeightedGageWritesWeightsThatSumToOnePerSubbasin()
        Dim host As New Host
        Dim folder = NewFolder()
        ' A pctTo of 66.667 makes W10's shares add up to 100.
        AddGageLayers(host, folder, 66.667)
        Using New Dialogs(Dialogs.Click("OK"))
            RunWithCommaCulture(host, "QuareVik.WeightedGage")
        End Using
        Dim met = FileLines(folder, "Layers.met")
        Assert.Contains("   Precipitation Method: Weighted Gages", met)
        Dim w10 = Array.IndexOf(met, "Subbasin: W10")
        ' The weights are the percentages over 100, so 33.333 and 66.667 appear as 0.3333 and
        ' 0.6667. An empty temporal weight line follows the first gage.
        Assert.Equal({"   Gage: G1", "   Volume Weight: 0.3333", "   Temporal Distribution Weight: ", "   Gage: G2", "   Volume Weight: 0.6667"}, met.Skip(w10 + 1).Take(5))
        Dim w20 = Array.IndexOf(met, "Subbasin: W20")
        ' W20's single piece at 100 percent gives a weight of 1.
        Assert.Equal({"   Gage: G1", "   Volume Weight: 1"}, met.Skip(w20 + 1).Take(2))
        ' Each gage appears once in the gage file, even though G1 feeds both subbasins.
        Assert.Equal({"Gage: G1", "Gage: G2"}, FileLines(folder, "Layers.gage").Where(Function(l) l.StartsWith("Gage:")))
    End Sub

    <Fact>
    Public Sub WeightedGageStopsAtAPieceWithoutPctTo()
        Dim host As New Host
        Dim folder = NewFolder()
        ' G2's piece of W10 gets a Null PctTo.
        AddGageLayers(host, folder, Nothing)
        Using dialogs As New Dialogs(Dialogs.Click("OK"))
            Run(host, "QuareVik.WeightedGage")
            Assert.Equal("Weighted Gage: Intersect polygon with Null value found for PctTo field. Please run the intersection and try again!", dialogs.Messages.Last())
        End Using
        ' The met file exists, so the job had begun writing. It stopped at W10's Null piece,
        ' though, before reaching W20.
        Assert.DoesNotContain("Subbasin: W20", FileLines(folder, "Layers.met"))
    End Sub

    <Fact>
    Public Sub BackgroundShapeFileWritesTheSubbasinsAndRiversAsShapefiles()
        Dim host As New Host
        Dim folder = NewFolder()
        AddLayer(host, folder, "Subbasin", "HydroID:Integer,Name:String", {Square(0, 0), 1, "W10"})
        AddLayer(host, folder, "River", "HydroID:Integer", {"LINESTRING(0 0, 5 5)", 7})
        Using dialogs As New Dialogs(Dialogs.Click("OK"))
            Run(host, "QuareVik.ExportShapeFiles")
            Assert.Equal("Background Shape File: Subbasin and River shape files successfully created!", dialogs.Messages.Last())
        End Using
        ' The shapefile is read back with NetTopologySuite's reader. Its single feature keeps its
        ' Name and the area of 100 of its 10 × 10 square.
        Dim subbasin = NetTopologySuite.IO.Esri.Shapefile.ReadAllFeatures(IO.Path.Combine(folder, "Subbasin.shp")).Single()
        Assert.Equal("W10", subbasin.Attributes("Name"))
        Assert.Equal(100.0, subbasin.Geometry.Area, 6)
        Assert.True(IO.File.Exists(IO.Path.Combine(folder, "River.shp")))
    End Sub

End Class
