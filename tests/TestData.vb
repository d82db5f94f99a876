Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports Example

''' <summary>
''' Small layers made by the tests: a feature class in a folder of its own, added to the map.
''' </summary>
Public Module TestData

    ''' <summary>A new folder for a test's data.</summary>
    Public Function NewFolder() As String
        Dim folder = IO.Path.Combine(IO.Path.GetTempPath(), "qv" & Guid.NewGuid().ToString("N"))
        IO.Directory.CreateDirectory(folder)
        Return folder
    End Function

    ''' <summary>
    ''' A feature layer named like the class: fields "HydroID:Integer,Name:String", rows of
    ''' {wkt, value, value, ...} (Nothing for a null value).
    ''' </summary>
    Public Function AddLayer(ByVal host As Host, ByVal folder As String, ByVal name As String, ByVal fields As String, ParamArray rows As Object()()) As IFeatureLayer
        Dim reader As New NetTopologySuite.IO.WKTReader
        Dim first = reader.Read(CStr(rows(0)(0)))
        Dim shapeType = If(TypeOf first Is NetTopologySuite.Geometries.Point, esriGeometryType.esriGeometryPoint,
                           If(TypeOf first Is NetTopologySuite.Geometries.Polygon, esriGeometryType.esriGeometryPolygon, esriGeometryType.esriGeometryPolyline))
        Dim fc = Workspace.Open(folder).CreateFeatureClass(name, shapeType)
        Dim names = fields.Split(","c).Where(Function(f) f <> "").ToArray()
        For Each f In names
            Dim parts = f.Split(":"c)
            fc.AddField(New Field(parts(0), [Enum].Parse(GetType(esriFieldType), "esriFieldType" & parts(1))))
        Next
        For Each row In rows
            Dim feature = fc.CreateFeature()
            feature.Shape = NtsGeometry.FromNts(reader.Read(CStr(row(0))))
            For i = 0 To names.Length - 1
                feature.Value(fc.FindField(names(i).Split(":"c)(0))) = If(row(i + 1), DBNull.Value)
            Next
            feature.Store()
        Next
        Dim layer As New FeatureLayer With {.FeatureClass = fc, .Name = name}
        host.Map.AddLayer(layer)
        Return layer
    End Function

    ''' <summary>
    ''' A shapefile name.shp written in the folder and added through Add Data: field names
    ''' "LossMet,TransMet", rows of {wkt, value, value, ...}, no null values. Returns its layer.
    ''' </summary>
    Public Function AddShapefile(ByVal host As Host, ByVal folder As String, ByVal name As String, ByVal fields As String, ParamArray rows As Object()()) As IFeatureLayer
        Dim reader As New NetTopologySuite.IO.WKTReader
        Dim names = fields.Split(","c)
        Dim path = IO.Path.Combine(folder, name & ".shp")
        NetTopologySuite.IO.Esri.Shapefile.WriteAllFeatures(rows.Select(Function(row) New NetTopologySuite.Features.Feature(reader.Read(CStr(row(0))),
            New NetTopologySuite.Features.AttributesTable(names.Select(Function(n, i) New KeyValuePair(Of String, Object)(n, row(i + 1)))))), path)
        host.AddData(path)
        Return CType(host.Map.Layer(host.Map.LayerCount - 1), IFeatureLayer)
    End Function

    ''' <summary>A standalone table of the map: fields as for AddLayer, rows of values.</summary>
    Public Function AddTable(ByVal host As Host, ByVal folder As String, ByVal name As String, ByVal fields As String, ParamArray rows As Object()()) As ITable
        Dim table = Workspace.Open(folder).CreateTable(name)
        Dim names = fields.Split(","c)
        For Each f In names
            table.AddField(New Field(f.Split(":"c)(0), [Enum].Parse(GetType(esriFieldType), "esriFieldType" & f.Split(":"c)(1))))
        Next
        For Each cells In rows
            Dim row = table.CreateRow()
            For i = 0 To names.Length - 1
                row.Value(i + 1) = If(cells(i), DBNull.Value)
            Next
            row.Store()
        Next
        CType(host.Map, Map).AddStandaloneTable(New StandaloneTable(table))
        Return table
    End Function

    ''' <summary>A projected coordinate system in meters (UTM zone 15N), the content of a .prj file.</summary>
    Public Const Utm As String = "PROJCS[""NAD_1983_UTM_Zone_15N"",GEOGCS[""GCS_North_American_1983"",DATUM[""D_North_American_1983"",SPHEROID[""GRS_1980"",6378137.0,298.257222101]],PRIMEM[""Greenwich"",0.0],UNIT[""Degree"",0.0174532925199433]],PROJECTION[""Transverse_Mercator""],PARAMETER[""False_Easting"",500000.0],PARAMETER[""False_Northing"",0.0],PARAMETER[""Central_Meridian"",-93.0],PARAMETER[""Scale_Factor"",0.9996],PARAMETER[""Latitude_Of_Origin"",0.0],UNIT[""Meter"",1.0]]"

    ''' <summary>
    ''' A grid added through Add Data: an ESRI ASCII file name.asc, lower left corner at 0 0, rows of
    ''' values from the top ("1 2 -9999", -9999 for NoData), with a .prj when one is given.
    ''' </summary>
    Public Sub AddGrid(ByVal host As Host, ByVal folder As String, ByVal name As String, ByVal cellSize As Double, ByVal rows As String(), Optional ByVal prj As String = Utm)
        Dim path = IO.Path.Combine(folder, name & ".asc")
        IO.File.WriteAllLines(path, {"ncols " & rows(0).Split(" "c).Length, "nrows " & rows.Length, "xllcorner 0", "yllcorner 0",
                                     "cellsize " & cellSize.ToString(Globalization.CultureInfo.InvariantCulture), "NODATA_value -9999"}.Concat(rows))
        If prj IsNot Nothing Then IO.File.WriteAllText(IO.Path.ChangeExtension(path, ".prj"), prj)
        host.AddData(path)
    End Sub

    ''' <summary>
    ''' The user's own edit session, opened through ArcMap's editor on the layer's workspace, with an
    ''' unsaved edit: the field of feature oid set to the value.
    ''' </summary>
    Public Sub EditAsTheUser(ByVal layer As IFeatureLayer, ByVal field As String, ByVal value As Object, Optional ByVal oid As Integer = 1)
        QuareVik.ApConfig.Editor.StartEditing(CType(layer.FeatureClass, IDataset).Workspace)
        Dim feature = layer.FeatureClass.GetFeature(oid)
        feature.Value(layer.FeatureClass.FindField(field)) = value
        feature.Store()
    End Sub

    ''' <summary>The values of a field, in OID order.</summary>
    Public Function Values(ByVal layer As IFeatureLayer, ByVal field As String) As Object()
        Dim fc = layer.FeatureClass
        Dim list As New List(Of Object)
        Dim cursor = fc.Search(Nothing, False)
        Dim feature = cursor.NextFeature()
        While feature IsNot Nothing
            list.Add(feature.Value(fc.FindField(field)))
            feature = cursor.NextFeature()
        End While
        Return list.ToArray()
    End Function

    ''' <summary>Clicks a command as ArcMap does: the command the host created for this ProgID.</summary>
    Public Sub Run(ByVal host As Host, ByVal progId As String)
        CType(host.GetObject(progId), ESRI.ArcGIS.SystemUI.ICommand).OnClick()
    End Sub

    Public Function Square(ByVal x As Double, ByVal y As Double, Optional ByVal size As Double = 10) As String
        Return String.Format(Globalization.CultureInfo.InvariantCulture, "POLYGON(({0} {1}, {0} {3}, {2} {3}, {2} {1}, {0} {1}))", x, y, x + size, y + size)
    End Function

End Module
