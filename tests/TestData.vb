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
