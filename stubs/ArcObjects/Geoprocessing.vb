' Stand-in for ArcObjects: the geoprocessor (ESRI.ArcGIS.Geoprocessing) with the tools the extension
' runs by name (IntersectAreas_archydro, WeightedAverage_archydro, CreateThiessenPolygons_archydro,
' FeatureClassToShapefile_conversion, and the terrain model of TerrainModel.vb), done on the in-memory
' data with NetTopologySuite, its results and messages, and the edit sessions of IGPUtilities2.
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.esriSystem
Imports NG = NetTopologySuite.Geometries
Imports Shp = NetTopologySuite.IO.Esri

Namespace ESRI.ArcGIS.Geoprocessing

    ''' <summary>Edit sessions on the workspace of a table, for tools and commands that write rows.</summary>
    Public Class GPUtilitiesClass
        Implements GPUtilities

        Private m_workspace As Workspace

        ''' <summary>Starts an edit session on the table's workspace, unless one is open there already.</summary>
        Public Sub SetupEditSession(ByVal pTable As IClass) Implements IGPUtilities2.SetupEditSession
            m_workspace = CType(CType(pTable, IDataset).Workspace, Workspace)
            If Not m_workspace.IsBeingEdited() Then m_workspace.StartEditing()
        End Sub

        ''' <summary>Stops the session SetupEditSession started: abort throws the edits away, else they are saved.</summary>
        Public Sub CleanupEditSession(ByVal abort As Boolean) Implements IGPUtilities2.CleanupEditSession
            If m_workspace IsNot Nothing AndAlso m_workspace.IsBeingEdited() Then m_workspace.StopEditing(Not abort)
            m_workspace = Nothing
        End Sub

    End Class

    ''' <summary>
    ''' Runs a tool by name on its parameters (dataset paths "folder\name", feature classes, values).
    ''' A tool that fails does not throw: its result has error severity and the error messages.
    ''' </summary>
    Public Class GeoProcessorClass
        Implements GeoProcessor

        Public Function Execute(ByVal Name As String, ByVal parameters As IVariantArray, ByVal TrackCancel As ITrackCancel) As IGeoProcessorResult Implements IGeoProcessor.Execute
            Dim args As New List(Of Object)
            Dim values As VarArrayClass = CType(parameters, VarArrayClass)
            For i As Integer = 0 To values.Count - 1
                args.Add(values.Element(i))
            Next
            Dim result As New GeoProcessorResult
            result.AddMessage(0, "Executing: " & Name & " " & String.Join(" ", args.Select(Function(a) If(TypeOf a Is IDataset, CType(a, IDataset).Name, CStr(a)))))
            Try
                Select Case Name.ToLowerInvariant()
                    Case "intersectareas_archydro" : IntersectAreas(args, result)
                    Case "weightedaverage_archydro" : WeightedAverage(args)
                    Case "createthiessenpolygons_archydro" : CreateThiessenPolygons(args)
                    Case "featureclasstoshapefile_conversion" : FeatureClassToShapefile(args)
                    Case "terrainpreprocessing_hydro" : TerrainModel.Run(args, result)
                    Case Else : Throw New ArgumentException("ERROR 000816: The tool " & Name & " is not valid.")
                End Select
                result.AddMessage(0, "Succeeded.")
            Catch ex As Exception
                result.AddMessage(2, ex.Message)
                result.AddMessage(2, "Failed to execute (" & Name & ").")
            End Try
            Return result
        End Function

        ''' <summary>
        ''' The pieces where the polygons of "from" (args 0) overlap those of "to" (args 1), written
        ''' to the polygon class args 2: KEYFROM and KEYTO are the HydroIDs of the two parents, PCTTO
        ''' the percent of the "to" polygon's area the piece covers. Pieces that only touch are left
        ''' out. The join option (args 3) changes nothing: the pieces carry the keys only.
        ''' </summary>
        Private Sub IntersectAreas(ByVal args As List(Of Object), ByVal result As GeoProcessorResult)
            Dim fromFc As FeatureClass = OpenClass(args(0))
            Dim toFc As FeatureClass = OpenClass(args(1))
            Dim fromKey As Integer = FieldIndex(fromFc, "HydroID")
            Dim toKey As Integer = FieldIndex(toFc, "HydroID")
            Dim outFc As FeatureClass = OutputClass(CStr(args(2)), toFc.SpatialReference)
            EnsureField(outFc, "KEYFROM", fromFc.Fields.Field(fromKey).Type)
            EnsureField(outFc, "KEYTO", toFc.Fields.Field(toKey).Type)
            EnsureField(outFc, "PCTTO", esriFieldType.esriFieldTypeDouble)
            Dim froms As List(Of IFeature) = Features(fromFc)
            Dim count As Integer = 0
            For Each t As IFeature In Features(toFc)
                Dim toShape As NG.Geometry = NtsGeometry.ToNts(t.Shape)
                If toShape Is Nothing OrElse toShape.Area <= 0 Then Continue For
                For Each f As IFeature In froms
                    Dim fromShape As NG.Geometry = NtsGeometry.ToNts(f.Shape)
                    If fromShape Is Nothing OrElse Not fromShape.EnvelopeInternal.Intersects(toShape.EnvelopeInternal) Then Continue For
                    Dim parts = NetTopologySuite.Geometries.Utilities.PolygonExtracter.GetPolygons(fromShape.Intersection(toShape))
                    Dim piece As NG.Geometry = toShape.Factory.BuildGeometry(parts)
                    If piece.Area <= 0 Then Continue For
                    Dim feature As IFeature = outFc.CreateFeature()
                    feature.Shape = NtsGeometry.FromNts(piece)
                    feature.Value(outFc.FindField("KEYFROM")) = f.Value(fromKey)
                    feature.Value(outFc.FindField("KEYTO")) = t.Value(toKey)
                    feature.Value(outFc.FindField("PCTTO")) = piece.Area / toShape.Area * 100
                    feature.Store()
                    count += 1
                Next
            Next
            If count = 0 Then result.AddMessage(1, "WARNING: The input polygons do not overlap; " & outFc.Name & " has no features.")
        End Sub

        ''' <summary>
        ''' Writes into field args 1 of each subbasin (args 2) the area-weighted average of that field
        ''' of the parameter polygons (args 0), through the intersect pieces (args 3): each piece
        ''' weighs the value of its KEYFROM polygon by its PCTTO share of its KEYTO subbasin. Null
        ''' values are left out; subbasins without pieces are left as they are.
        ''' </summary>
        Private Sub WeightedAverage(ByVal args As List(Of Object))
            Dim paramFc As FeatureClass = OpenClass(args(0))
            Dim fieldName As String = CStr(args(1))
            Dim subFc As FeatureClass = OpenClass(args(2))
            Dim pieceFc As FeatureClass = OpenClass(args(3))
            Dim valueIndex As Integer = FieldIndex(paramFc, fieldName)
            Dim paramKey As Integer = FieldIndex(paramFc, "HydroID")
            Dim subKey As Integer = FieldIndex(subFc, "HydroID")
            Dim keyFrom As Integer = FieldIndex(pieceFc, "KEYFROM")
            Dim keyTo As Integer = FieldIndex(pieceFc, "KEYTO")
            Dim pctTo As Integer = FieldIndex(pieceFc, "PCTTO")

            Dim values As New Dictionary(Of String, Double)
            For Each f As IFeature In Features(paramFc)
                If Not IsDBNull(f.Value(paramKey)) AndAlso Not IsDBNull(f.Value(valueIndex)) Then values(CStr(f.Value(paramKey))) = CDbl(f.Value(valueIndex))
            Next
            Dim sums As New Dictionary(Of String, Double)
            Dim weights As New Dictionary(Of String, Double)
            For Each piece As IFeature In Features(pieceFc)
                If IsDBNull(piece.Value(keyFrom)) OrElse IsDBNull(piece.Value(keyTo)) OrElse IsDBNull(piece.Value(pctTo)) Then Continue For
                Dim fromId As String = CStr(piece.Value(keyFrom))
                Dim toId As String = CStr(piece.Value(keyTo))
                If Not values.ContainsKey(fromId) Then Continue For
                If Not weights.ContainsKey(toId) Then
                    sums(toId) = 0
                    weights(toId) = 0
                End If
                sums(toId) += values(fromId) * CDbl(piece.Value(pctTo))
                weights(toId) += CDbl(piece.Value(pctTo))
            Next

            EnsureField(subFc, fieldName, esriFieldType.esriFieldTypeDouble)
            Dim target As Integer = subFc.FindField(fieldName)
            For Each s As IFeature In Features(subFc)
                If IsDBNull(s.Value(subKey)) Then Continue For
                Dim id As String = CStr(s.Value(subKey))
                If Not weights.ContainsKey(id) OrElse weights(id) <= 0 Then Continue For
                s.Value(target) = sums(id) / weights(id)
                s.Store()
            Next
        End Sub

        ''' <summary>
        ''' One Thiessen (Voronoi) polygon per gage point of args 0, clipped to the gages' extent grown
        ''' by a tenth of its larger side on every side, written to the polygon class args 1. With
        ''' "ALL" (args 2) each polygon gets all the gage's fields; FEATUREID is always the gage's OID.
        ''' </summary>
        Private Sub CreateThiessenPolygons(ByVal args As List(Of Object))
            Dim gageFc As FeatureClass = OpenClass(args(0))
            Dim gages As List(Of IFeature) = Features(gageFc).Where(Function(g) g.Shape IsNot Nothing).ToList()
            If gages.Count = 0 Then Throw New ArgumentException("ERROR 000117: " & gageFc.Name & " has no points.")
            Dim sites As New List(Of NG.Coordinate)
            Dim extent As New NG.Envelope()
            For Each g As IFeature In gages
                Dim site As NG.Coordinate = NtsGeometry.ToNts(g.Shape).Coordinate
                sites.Add(site)
                extent.ExpandToInclude(site)
            Next
            ' One gage, or gages at one place, have no extent: the polygon is then 2 units wide.
            extent.ExpandBy(Math.Max(Math.Max(extent.Width, extent.Height) * 0.1, 1.0))
            Dim builder As New NetTopologySuite.Triangulate.VoronoiDiagramBuilder()
            builder.SetSites(sites)
            builder.ClipEnvelope = extent
            Dim cells As NG.Geometry = builder.GetDiagram(NtsGeometry.Factory)

            Dim outFc As FeatureClass = OutputClass(CStr(args(1)), gageFc.SpatialReference)
            Dim copied As New List(Of Integer)
            If args.Count > 2 AndAlso String.Equals(CStr(args(2)), "ALL", StringComparison.OrdinalIgnoreCase) Then
                For i As Integer = 0 To gageFc.Fields.FieldCount - 1
                    Dim type As esriFieldType = gageFc.Fields.Field(i).Type
                    If type = esriFieldType.esriFieldTypeOID OrElse type = esriFieldType.esriFieldTypeGeometry Then Continue For
                    EnsureField(outFc, gageFc.Fields.Field(i).Name, type)
                    copied.Add(i)
                Next
            End If
            EnsureField(outFc, "FEATUREID", esriFieldType.esriFieldTypeInteger)
            For Each g As IFeature In gages
                Dim site As NG.Geometry = NtsGeometry.ToNts(g.Shape)
                Dim cell As NG.Geometry = Nothing
                For i As Integer = 0 To cells.NumGeometries - 1
                    If cells.GetGeometryN(i).Covers(site) Then cell = cells.GetGeometryN(i)
                Next
                Dim feature As IFeature = outFc.CreateFeature()
                feature.Shape = NtsGeometry.FromNts(cell.Copy())
                For Each i As Integer In copied
                    feature.Value(outFc.FindField(gageFc.Fields.Field(i).Name)) = g.Value(i)
                Next
                feature.Value(outFc.FindField("FEATUREID")) = g.OID
                feature.Store()
            Next
        End Sub

        ''' <summary>
        ''' Writes each feature class of the list args 0 ("path;path") as a shapefile named like it in
        ''' the folder args 1: shapes, attributes (names cut to 10 characters) and the .prj.
        ''' </summary>
        Private Sub FeatureClassToShapefile(ByVal args As List(Of Object))
            Dim folder As String = LocalPath(CStr(args(1))).TrimEnd(IO.Path.DirectorySeparatorChar)
            If Not IO.Directory.Exists(folder) Then Throw New ArgumentException("ERROR 000732: Output Folder: Dataset " & CStr(args(1)) & " does not exist or is not supported")
            For Each input As String In CStr(args(0)).Split(";"c)
                If input.Trim() = "" Then Continue For
                Dim fc As FeatureClass = OpenClass(input.Trim())
                Dim shapeType As Shp.ShapeType
                Select Case fc.ShapeType
                    Case esriGeometryType.esriGeometryPoint : shapeType = Shp.ShapeType.Point
                    Case esriGeometryType.esriGeometryMultipoint : shapeType = Shp.ShapeType.MultiPoint
                    Case esriGeometryType.esriGeometryPolyline : shapeType = Shp.ShapeType.PolyLine
                    Case Else : shapeType = Shp.ShapeType.Polygon
                End Select
                Dim options As New Shp.Shapefiles.Writers.ShapefileWriterOptions(shapeType)
                Dim columns As New List(Of Integer)
                For i As Integer = 0 To fc.Fields.FieldCount - 1
                    Dim field As IField = fc.Fields.Field(i)
                    Dim dbfName As String = Left(field.Name, 10)
                    Select Case field.Type
                        Case esriFieldType.esriFieldTypeString : options.AddCharacterField(dbfName, Math.Max(CType(field, Field).Length, 1))
                        Case esriFieldType.esriFieldTypeInteger, esriFieldType.esriFieldTypeSmallInteger : options.AddNumericInt32Field(dbfName)
                        Case esriFieldType.esriFieldTypeDouble, esriFieldType.esriFieldTypeSingle : options.AddNumericDoubleField(dbfName)
                        Case esriFieldType.esriFieldTypeDate : options.AddDateField(dbfName)
                        Case Else : Continue For
                    End Select
                    columns.Add(i)
                Next
                If TypeOf fc.SpatialReference Is SpatialReference Then options.Projection = CType(fc.SpatialReference, SpatialReference).Wkt
                Using writer = Shp.Shapefile.OpenWrite(IO.Path.Combine(folder, fc.Name & ".shp"), options)
                    For Each f As IFeature In Features(fc)
                        writer.Geometry = NtsGeometry.ToNts(f.Shape)
                        For k As Integer = 0 To columns.Count - 1
                            Dim value As Object = f.Value(columns(k))
                            writer.Fields(k).Value = If(IsDBNull(value), Nothing, value)
                        Next
                        writer.Write()
                    Next
                End Using
            Next
        End Sub

        ''' <summary>A path with the separators of this system.</summary>
        Private Shared Function LocalPath(ByVal path As String) As String
            If IO.Path.DirectorySeparatorChar = "/"c Then Return path.Replace("\"c, "/"c)
            Return path
        End Function

        ''' <summary>The workspace and dataset name of a path "folder\name".</summary>
        Private Shared Function SplitPath(ByVal path As String, ByRef name As String) As Workspace
            Dim local As String = LocalPath(path).TrimEnd(IO.Path.DirectorySeparatorChar)
            name = IO.Path.GetFileName(local)
            Return Workspace.Open(IO.Path.GetDirectoryName(local))
        End Function

        ''' <summary>A feature class given as such or by its path; an error when there is none.</summary>
        Private Shared Function OpenClass(ByVal arg As Object) As FeatureClass
            If TypeOf arg Is FeatureClass Then Return CType(arg, FeatureClass)
            Dim name As String = Nothing
            Dim fc As FeatureClass = If(TypeOf arg Is String, TryCast(SplitPath(CStr(arg), name).OpenDataset(name), FeatureClass), Nothing)
            If fc Is Nothing Then Throw New ArgumentException("ERROR 000732: Input Features: Dataset " & CStr(arg) & " does not exist or is not supported")
            Return fc
        End Function

        ''' <summary>
        ''' The polygon class at path, emptied, or a new one shown in the map. An existing dataset of
        ''' another kind is an error.
        ''' </summary>
        Private Shared Function OutputClass(ByVal path As String, ByVal sr As ISpatialReference) As FeatureClass
            Dim name As String = Nothing
            Dim ws As Workspace = SplitPath(path, name)
            Dim existing As IDataset = ws.OpenDataset(name)
            Dim fc As FeatureClass
            If existing IsNot Nothing Then
                fc = TryCast(existing, FeatureClass)
                If fc Is Nothing OrElse fc.ShapeType <> esriGeometryType.esriGeometryPolygon Then
                    Throw New ArgumentException("ERROR 000725: Output Feature Class: Dataset " & path & " already exists and is not a polygon feature class.")
                End If
                For Each f As IFeature In Features(fc)
                    f.Delete()
                Next
            Else
                fc = ws.CreateFeatureClass(name, esriGeometryType.esriGeometryPolygon)
                Dim layer As New FeatureLayer
                layer.FeatureClass = fc
                Dim app As ESRI.ArcGIS.Framework.Application = ESRI.ArcGIS.Framework.Application.Current
                If app IsNot Nothing Then CType(app.Document, ESRI.ArcGIS.ArcMapUI.IMxDocument).FocusMap.AddLayer(layer)
            End If
            fc.SpatialReference = sr
            Return fc
        End Function

        ''' <summary>The index of a field; an error when the class has none of that name.</summary>
        Private Shared Function FieldIndex(ByVal fc As FeatureClass, ByVal name As String) As Integer
            Dim index As Integer = fc.FindField(name)
            If index < 0 Then Throw New ArgumentException("ERROR 000728: Field " & name & " does not exist within table " & fc.Name)
            Return index
        End Function

        Private Shared Sub EnsureField(ByVal fc As FeatureClass, ByVal name As String, ByVal type As esriFieldType)
            If fc.FindField(name) < 0 Then fc.AddField(New Field(name, type))
        End Sub

        Private Shared Function Features(ByVal fc As IFeatureClass) As List(Of IFeature)
            Dim list As New List(Of IFeature)
            Dim cursor As IFeatureCursor = fc.Search(Nothing, False)
            Dim f As IFeature = cursor.NextFeature()
            While f IsNot Nothing
                list.Add(f)
                f = cursor.NextFeature()
            End While
            Return list
        End Function

    End Class

    ''' <summary>The messages of a tool run, each with its severity (0 message, 1 warning, 2 error).</summary>
    Public Class GeoProcessorResult
        Implements IGeoProcessorResult

        Private ReadOnly m_messages As New List(Of String)
        Private m_maxSeverity As Integer

        ''' <summary>Stand-in only: adds a message.</summary>
        Public Sub AddMessage(ByVal severity As Integer, ByVal text As String)
            m_messages.Add(text)
            m_maxSeverity = Math.Max(m_maxSeverity, severity)
        End Sub

        Public Function GetMessage(ByVal Index As Integer) As String Implements IGeoProcessorResult.GetMessage
            Return m_messages(Index)
        End Function

        Public ReadOnly Property MaxSeverity As Integer Implements IGeoProcessorResult.MaxSeverity
            Get
                Return m_maxSeverity
            End Get
        End Property

        Public ReadOnly Property MessageCount As Integer Implements IGeoProcessorResult.MessageCount
            Get
                Return m_messages.Count
            End Get
        End Property

    End Class

End Namespace
