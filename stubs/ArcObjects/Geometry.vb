' Stand-in for ArcObjects: geometry (ESRI.ArcGIS.Geometry) on NetTopologySuite, spatial references on
' ProjNET, and the spatial reference dialog (ESRI.ArcGIS.CatalogUI).
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.CatalogUI
Imports NG = NetTopologySuite.Geometries
Imports ProjNet.CoordinateSystems
Imports ProjNet.CoordinateSystems.Transformations

Namespace ESRI.ArcGIS.Geometry

    ''' <summary>Turns NetTopologySuite geometries into the stand-in's geometry objects and back.</summary>
    Public NotInheritable Class NtsGeometry

        Private Sub New()
        End Sub

        ''' <summary>The factory every stand-in geometry is built with.</summary>
        Public Shared ReadOnly Factory As New NG.GeometryFactory()

        ''' <summary>The geometry object for an NTS geometry: point, multipoint, polyline, polygon or bag.</summary>
        Public Shared Function FromNts(ByVal g As NG.Geometry) As IGeometry
            If g Is Nothing Then Return Nothing
            If TypeOf g Is NG.Point Then
                Dim p As New PointClass
                p.Nts = g
                Return p
            ElseIf TypeOf g Is NG.MultiPoint Then
                Return New MultipointClass(g)
            ElseIf TypeOf g Is NG.LineString OrElse TypeOf g Is NG.MultiLineString Then
                Return New Polyline(g)
            ElseIf TypeOf g Is NG.Polygon OrElse TypeOf g Is NG.MultiPolygon Then
                Return New Polygon(g)
            Else
                Dim bag As New GeometryBag
                For i As Integer = 0 To g.NumGeometries - 1
                    bag.AddGeometry(FromNts(g.GetGeometryN(i)))
                Next
                Return bag
            End If
        End Function

        ''' <summary>The NTS geometry of a stand-in geometry object (Nothing for Nothing).</summary>
        Public Shared Function ToNts(ByVal g As IGeometry) As NG.Geometry
            If g Is Nothing Then Return Nothing
            Return CType(g, GeometryBase).Nts
        End Function

        ''' <summary>A copy of a geometry, with its spatial reference.</summary>
        Public Shared Function Copy(ByVal g As IGeometry) As IGeometry
            If g Is Nothing Then Return Nothing
            Dim c As IGeometry = FromNts(ToNts(g).Copy())
            CType(c, GeometryBase).SpatialReference = CType(g, GeometryBase).SpatialReference
            Return c
        End Function

    End Class

    ''' <summary>
    ''' What every geometry has: its NTS geometry, spatial reference, envelope, projection and the
    ''' relational and topological operators.
    ''' </summary>
    Public MustInherit Class GeometryBase
        Implements IGeometry, IRelationalOperator, ITopologicalOperator2

        Protected m_nts As NG.Geometry
        Private m_knownSimple As Boolean

        Public Overridable Property Nts As NG.Geometry
            Get
                Return m_nts
            End Get
            Set(ByVal value As NG.Geometry)
                m_nts = value
            End Set
        End Property

        ''' <summary>The spatial reference the coordinates are in (Nothing when unknown).</summary>
        Public Property SpatialReference As ISpatialReference

        ''' <summary>A geometry of the same kind as this one, for results of operators.</summary>
        Protected Function Wrap(ByVal g As NG.Geometry) As IGeometry
            Dim r As IGeometry = NtsGeometry.FromNts(g)
            CType(r, GeometryBase).SpatialReference = SpatialReference
            Return r
        End Function

        Public ReadOnly Property Envelope As IEnvelope Implements IGeometry.Envelope
            Get
                Dim e As New Envelope(Nts.EnvelopeInternal)
                e.SpatialReference = SpatialReference
                Return e
            End Get
        End Property

        ''' <summary>Transforms the coordinates into another spatial reference.</summary>
        Public Sub Project(ByVal newReferenceSystem As ISpatialReference) Implements IGeometry.Project
            Dim fromSR As SpatialReference = TryCast(SpatialReference, SpatialReference)
            Dim toSR As SpatialReference = TryCast(newReferenceSystem, SpatialReference)
            If fromSR IsNot Nothing AndAlso toSR IsNot Nothing AndAlso fromSR IsNot toSR Then
                Dim transform = New CoordinateTransformationFactory().CreateFromCoordinateSystems(fromSR.CoordinateSystem, toSR.CoordinateSystem).MathTransform
                Dim g As NG.Geometry = Nts.Copy()
                g.Apply(New TransformFilter(transform))
                Nts = g
            End If
            SpatialReference = newReferenceSystem
        End Sub

        Private Class TransformFilter
            Implements NG.ICoordinateSequenceFilter
            Private ReadOnly m_transform As MathTransform
            Public Sub New(ByVal transform As MathTransform)
                m_transform = transform
            End Sub
            Public Sub Filter(ByVal seq As NG.CoordinateSequence, ByVal i As Integer) Implements NG.ICoordinateSequenceFilter.Filter
                Dim xy As Double() = m_transform.Transform(New Double() {seq.GetX(i), seq.GetY(i)})
                seq.SetX(i, xy(0))
                seq.SetY(i, xy(1))
            End Sub
            Public ReadOnly Property Done As Boolean Implements NG.ICoordinateSequenceFilter.Done
                Get
                    Return False
                End Get
            End Property
            Public ReadOnly Property GeometryChanged As Boolean Implements NG.ICoordinateSequenceFilter.GeometryChanged
                Get
                    Return True
                End Get
            End Property
        End Class

        Public Function Contains(ByVal other As IGeometry) As Boolean Implements IRelationalOperator.Contains
            Return Nts.Contains(NtsGeometry.ToNts(other))
        End Function

        Public Function Disjoint(ByVal other As IGeometry) As Boolean Implements IRelationalOperator.Disjoint
            Return Nts.Disjoint(NtsGeometry.ToNts(other))
        End Function

        Public Function Buffer(ByVal distance As Double) As IGeometry Implements ITopologicalOperator.Buffer
            Return Wrap(Nts.Buffer(distance))
        End Function

        ''' <summary>The intersection, keeping only the parts of the asked dimension.</summary>
        Public Function Intersect(ByVal other As IGeometry, ByVal resultDimension As esriGeometryDimension) As IGeometry Implements ITopologicalOperator.Intersect
            Dim result As NG.Geometry = Nts.Intersection(NtsGeometry.ToNts(other))
            Dim wanted As NG.Dimension
            Select Case CInt(resultDimension)
                Case 1 : wanted = NG.Dimension.Point
                Case 2 : wanted = NG.Dimension.Curve
                Case Else : wanted = NG.Dimension.Surface
            End Select
            Dim parts As New List(Of NG.Geometry)
            For i As Integer = 0 To result.NumGeometries - 1
                Dim part As NG.Geometry = result.GetGeometryN(i)
                If Not part.IsEmpty AndAlso part.Dimension = wanted Then parts.Add(part)
            Next
            Dim g As NG.Geometry
            Select Case wanted
                Case NG.Dimension.Point
                    g = NtsGeometry.Factory.CreateMultiPoint(parts.Cast(Of NG.Point)().ToArray())
                Case NG.Dimension.Curve
                    Dim lines = parts.Cast(Of NG.LineString)().ToArray()
                    If lines.Length = 1 Then g = lines(0) Else g = NtsGeometry.Factory.CreateMultiLineString(lines)
                Case Else
                    Dim polys = parts.Cast(Of NG.Polygon)().ToArray()
                    If polys.Length = 1 Then g = polys(0) Else g = NtsGeometry.Factory.CreateMultiPolygon(polys)
            End Select
            Return Wrap(g)
        End Function

        Public Property IsKnownSimple As Boolean Implements ITopologicalOperator.IsKnownSimple
            Get
                Return m_knownSimple
            End Get
            Set(ByVal value As Boolean)
                m_knownSimple = value
            End Set
        End Property

        ''' <summary>Makes the geometry topologically correct (polygons: valid rings and holes).</summary>
        Public Sub Simplify() Implements ITopologicalOperator.Simplify
            ' Only polygons are repaired here; ArcObjects' Simplify also cleans up polylines and
            ' multipoints (for example by removing duplicate points), which this stub leaves as
            ' they are.
            If Not m_knownSimple AndAlso Nts.Dimension = NG.Dimension.Surface Then
                Nts = NetTopologySuite.Geometries.Utilities.GeometryFixer.Fix(Nts)
            End If
            m_knownSimple = True
        End Sub

    End Class

    Public Class PointClass
        Inherits GeometryBase
        Implements Point

        Private m_x As Double = Double.NaN
        Private m_y As Double = Double.NaN

        Public Sub New()
        End Sub

        Public Sub New(ByVal x As Double, ByVal y As Double)
            m_x = x
            m_y = y
        End Sub

        Public Overrides Property Nts As NG.Geometry
            Get
                If Double.IsNaN(m_x) OrElse Double.IsNaN(m_y) Then Return NtsGeometry.Factory.CreatePoint()
                Return NtsGeometry.Factory.CreatePoint(New NG.Coordinate(m_x, m_y))
            End Get
            Set(ByVal value As NG.Geometry)
                If value.IsEmpty Then
                    m_x = Double.NaN
                    m_y = Double.NaN
                Else
                    m_x = value.Coordinate.X
                    m_y = value.Coordinate.Y
                End If
            End Set
        End Property

        Public Property X As Double Implements IPoint.X
            Get
                Return m_x
            End Get
            Set(ByVal value As Double)
                m_x = value
            End Set
        End Property

        Public Property Y As Double Implements IPoint.Y
            Get
                Return m_y
            End Get
            Set(ByVal value As Double)
                m_y = value
            End Set
        End Property

        ''' <summary>Sets a point to a coordinate and spatial reference (for the Query… members).</summary>
        Friend Shared Sub Fill(ByVal p As IPoint, ByVal c As NG.Coordinate, ByVal sr As ISpatialReference)
            If p Is Nothing Then Return
            p.X = c.X
            p.Y = c.Y
            Dim b As GeometryBase = TryCast(p, GeometryBase)
            If b IsNot Nothing Then b.SpatialReference = sr
        End Sub

    End Class

    Public Class MultipointClass
        Inherits GeometryBase
        Implements Multipoint, IPointCollection

        Public Sub New()
            m_nts = NtsGeometry.Factory.CreateMultiPoint(New NG.Point() {})
        End Sub

        Public Sub New(ByVal g As NG.Geometry)
            m_nts = g
        End Sub

        ''' <summary>
        ''' The before and after arguments are ignored, so the point always goes at the end, whereas
        ''' ArcObjects inserts it at the index that before or after gives.
        ''' </summary>
        Public Sub AddPoint(ByVal inPoint As IPoint, Optional ByRef before As Object = Nothing, Optional ByRef after As Object = Nothing) Implements IPointCollection.AddPoint
            Dim points As New List(Of NG.Point)
            For i As Integer = 0 To m_nts.NumGeometries - 1
                points.Add(CType(m_nts.GetGeometryN(i), NG.Point))
            Next
            points.Add(NtsGeometry.Factory.CreatePoint(New NG.Coordinate(inPoint.X, inPoint.Y)))
            m_nts = NtsGeometry.Factory.CreateMultiPoint(points.ToArray())
            If SpatialReference Is Nothing Then SpatialReference = CType(inPoint, GeometryBase).SpatialReference
        End Sub

    End Class

    ''' <summary>Polyline and polygon: the curve members work along the line (a polygon's rings).</summary>
    Public MustInherit Class CurveBase
        Inherits GeometryBase
        Implements IPolycurve

        ''' <summary>The line the curve members work on: the geometry itself, or a polygon's boundary.</summary>
        Protected Function Line() As NG.Geometry
            If Nts.Dimension = NG.Dimension.Surface Then Return Nts.Boundary
            Return Nts
        End Function

        Private Function Distance(ByVal d As Double, ByVal asRatio As Boolean) As Double
            If asRatio Then d = d * Length
            Return Math.Max(0, Math.Min(Length, d))
        End Function

        Public ReadOnly Property Length As Double Implements ICurve.Length
            Get
                Return Nts.Length
            End Get
        End Property

        Public ReadOnly Property FromPoint As IPoint Implements ICurve.FromPoint
            Get
                Dim p As New PointClass
                QueryFromPoint(p)
                Return p
            End Get
        End Property

        Public ReadOnly Property ToPoint As IPoint Implements ICurve.ToPoint
            Get
                Dim p As New PointClass
                QueryToPoint(p)
                Return p
            End Get
        End Property

        Public Sub QueryFromPoint(ByVal from As IPoint) Implements ICurve.QueryFromPoint
            Dim coords = Line().Coordinates
            PointClass.Fill(from, coords(0), SpatialReference)
        End Sub

        Public Sub QueryToPoint(ByVal [to] As IPoint) Implements ICurve.QueryToPoint
            Dim coords = Line().Coordinates
            PointClass.Fill([to], coords(coords.Length - 1), SpatialReference)
        End Sub

        ''' <summary>The part of the line between two distances (or ratios) along it, as a polyline.</summary>
        Public Sub GetSubcurve(ByVal fromDistance As Double, ByVal toDistance As Double, ByVal asRatio As Boolean, ByRef outSubcurve As ICurve) Implements ICurve.GetSubcurve
            Dim indexed As New NetTopologySuite.LinearReferencing.LengthIndexedLine(Line())
            Dim part As NG.Geometry = indexed.ExtractLine(Distance(fromDistance, asRatio), Distance(toDistance, asRatio))
            Dim result As New Polyline(part)
            result.SpatialReference = SpatialReference
            outSubcurve = result
        End Sub

        ''' <summary>The point at a distance (or ratio) along the line.</summary>
        Public Sub QueryPoint(ByVal extension As esriSegmentExtension, ByVal DistanceAlongCurve As Double, ByVal asRatio As Boolean, ByVal outPoint As IPoint) Implements ICurve.QueryPoint
            ' The extension argument is ignored and the distance is clamped to the ends of the
            ' line, so ArcObjects' extending modes, such as extending tangents, never give a point
            ' beyond the ends here.
            Dim indexed As New NetTopologySuite.LinearReferencing.LengthIndexedLine(Line())
            PointClass.Fill(outPoint, indexed.ExtractPoint(Distance(DistanceAlongCurve, asRatio)), SpatialReference)
        End Sub

        ''' <summary>
        ''' The point of the line nearest to inPoint, its distance along the line (or ratio), its
        ''' distance from inPoint, and whether inPoint lies right of the line.
        ''' </summary>
        Public Sub QueryPointAndDistance(ByVal extension As esriSegmentExtension, ByVal inPoint As IPoint, ByVal asRatio As Boolean, ByVal outPoint As IPoint, ByRef DistanceAlongCurve As Double, ByRef distanceFromCurve As Double, ByRef bRightSide As Boolean) Implements ICurve.QueryPointAndDistance
            ' The extension argument is ignored here as well, so a point beyond an end projects
            ' onto that end rather than onto the extended line, as it can in ArcObjects with an
            ' extending esriSegmentExtension.
            Dim line As NG.Geometry = Me.Line()
            Dim c As New NG.Coordinate(inPoint.X, inPoint.Y)
            Dim indexed As New NetTopologySuite.LinearReferencing.LengthIndexedLine(line)
            Dim along As Double = indexed.Project(c)
            Dim nearest As NG.Coordinate = indexed.ExtractPoint(along)
            PointClass.Fill(outPoint, nearest, SpatialReference)
            distanceFromCurve = c.Distance(nearest)
            DistanceAlongCurve = If(asRatio AndAlso Length > 0, along / Length, along)
            ' The side: the orientation of inPoint against the segment that holds the nearest point.
            Dim location = New NetTopologySuite.LinearReferencing.LocationIndexedLine(line).Project(c)
            Dim segment As NG.LineSegment = location.GetSegment(line)
            bRightSide = NetTopologySuite.Algorithm.Orientation.Index(segment.P0, segment.P1, c) = NetTopologySuite.Algorithm.OrientationIndex.Clockwise
        End Sub

        Public Sub ReverseOrientation() Implements ICurve.ReverseOrientation
            Nts = Nts.Reverse()
        End Sub

    End Class

    Public Class Polyline
        Inherits CurveBase
        Implements IPolyline, IPointCollection

        Public Sub New()
            m_nts = NtsGeometry.Factory.CreateMultiLineString(New NG.LineString() {})
        End Sub

        Public Sub New(ByVal g As NG.Geometry)
            m_nts = g
        End Sub

        ''' <summary>Adds a vertex at the end of the line (of its last part).</summary>
        Public Sub AddPoint(ByVal inPoint As IPoint, Optional ByRef before As Object = Nothing, Optional ByRef after As Object = Nothing) Implements IPointCollection.AddPoint
            ' The before and after arguments are ignored, and the new line is built from the last
            ' part alone, so a multipart polyline loses its other parts; ArcObjects inserts at the
            ' given index and keeps every part.
            Dim coords As New List(Of NG.Coordinate)
            If m_nts.NumGeometries > 0 Then coords.AddRange(m_nts.GetGeometryN(m_nts.NumGeometries - 1).Coordinates)
            ' A line of one point is kept as that point twice; the second point replaces the copy.
            If m_nts.Length = 0 AndAlso coords.Count > 1 Then coords.RemoveRange(1, coords.Count - 1)
            coords.Add(New NG.Coordinate(inPoint.X, inPoint.Y))
            If coords.Count < 2 Then coords.Add(coords(0))
            m_nts = NtsGeometry.Factory.CreateLineString(coords.ToArray())
            If SpatialReference Is Nothing Then SpatialReference = CType(inPoint, GeometryBase).SpatialReference
        End Sub

    End Class

    Public Class Polygon
        Inherits CurveBase
        Implements IPolygon, IArea

        Public Sub New()
            m_nts = NtsGeometry.Factory.CreateMultiPolygon(New NG.Polygon() {})
        End Sub

        Public Sub New(ByVal g As NG.Geometry)
            m_nts = g
        End Sub

        Public ReadOnly Property Area As Double Implements IArea.Area
            Get
                Return Nts.Area
            End Get
        End Property

        Public ReadOnly Property Centroid As IPoint Implements IArea.Centroid
            Get
                Return CType(Wrap(Nts.Centroid), IPoint)
            End Get
        End Property

    End Class

    Public Class Envelope
        Inherits GeometryBase
        Implements IEnvelope

        Private m_env As NG.Envelope

        Public Sub New()
            m_env = New NG.Envelope()
        End Sub

        Public Sub New(ByVal env As NG.Envelope)
            m_env = New NG.Envelope(env)
        End Sub

        ''' <summary>The envelope as a rectangle polygon (setting it takes the geometry's envelope).</summary>
        Public Overrides Property Nts As NG.Geometry
            Get
                Return NtsGeometry.Factory.ToGeometry(m_env)
            End Get
            Set(ByVal value As NG.Geometry)
                m_env = New NG.Envelope(value.EnvelopeInternal)
            End Set
        End Property

    End Class

    Public Class GeometryBag
        Inherits GeometryBase
        Implements IGeometryCollection

        Private ReadOnly m_items As New List(Of IGeometry)

        Public Overrides Property Nts As NG.Geometry
            Get
                Return NtsGeometry.Factory.CreateGeometryCollection(m_items.Select(Function(g) NtsGeometry.ToNts(g)).ToArray())
            End Get
            Set(ByVal value As NG.Geometry)
                m_items.Clear()
                For i As Integer = 0 To value.NumGeometries - 1
                    m_items.Add(NtsGeometry.FromNts(value.GetGeometryN(i)))
                Next
            End Set
        End Property

        ''' <summary>Stand-in only (ArcObjects' IGeometryCollection.AddGeometry): adds a geometry to the bag.</summary>
        Public Sub AddGeometry(ByVal inGeometry As IGeometry)
            m_items.Add(inGeometry)
        End Sub

        Public ReadOnly Property Geometry(ByVal Index As Integer) As IGeometry Implements IGeometryCollection.Geometry
            Get
                Return m_items(Index)
            End Get
        End Property

        Public ReadOnly Property GeometryCount As Integer Implements IGeometryCollection.GeometryCount
            Get
                Return m_items.Count
            End Get
        End Property

    End Class

    ''' <summary>A coordinate system read from WKT (a .prj file) with ProjNET.</summary>
    Public MustInherit Class SpatialReference
        Implements ISpatialReference

        Private ReadOnly m_cs As CoordinateSystem
        ''' <summary>The text read by FromWkt (ProjNET writes PROJCS text that it cannot read back).</summary>
        Private m_wkt As String

        Protected Sub New(ByVal cs As CoordinateSystem)
            m_cs = cs
        End Sub

        ''' <summary>Stand-in only: the coordinate system of a WKT text (the content of a .prj file).</summary>
        Public Shared Function FromWkt(ByVal wkt As String) As ISpatialReference
            Dim cs As CoordinateSystem = CType(New CoordinateSystemFactory().CreateFromWkt(wkt), CoordinateSystem)
            Dim sr As SpatialReference
            If TypeOf cs Is ProjNet.CoordinateSystems.ProjectedCoordinateSystem Then
                sr = New ProjectedCoordinateSystem(CType(cs, ProjNet.CoordinateSystems.ProjectedCoordinateSystem))
            ElseIf TypeOf cs Is ProjNet.CoordinateSystems.GeographicCoordinateSystem Then
                sr = New GeographicCoordinateSystem(CType(cs, ProjNet.CoordinateSystems.GeographicCoordinateSystem))
            Else
                Throw New ArgumentException("Not a projected or geographic coordinate system: " & wkt)
            End If
            sr.m_wkt = wkt
            Return sr
        End Function

        ''' <summary>The ProjNET coordinate system.</summary>
        Public ReadOnly Property CoordinateSystem As CoordinateSystem
            Get
                Return m_cs
            End Get
        End Property

        ''' <summary>The WKT text of the coordinate system: the text it was read from, if any.</summary>
        Public ReadOnly Property Wkt As String
            Get
                If m_wkt IsNot Nothing Then Return m_wkt
                Return m_cs.WKT
            End Get
        End Property

        Public ReadOnly Property Name As String Implements ISpatialReference.Name
            Get
                Return m_cs.Name
            End Get
        End Property

        ''' <summary>The coordinate grid (false origin and resolution) only matters for storage; not kept.</summary>
        Public Sub SetFalseOriginAndUnits(ByVal falseX As Double, ByVal falseY As Double, ByVal xyUnits As Double) Implements ISpatialReference.SetFalseOriginAndUnits
        End Sub

    End Class

    Public Class ProjectedCoordinateSystem
        Inherits SpatialReference
        Implements IProjectedCoordinateSystem

        Public Sub New(ByVal cs As ProjNet.CoordinateSystems.ProjectedCoordinateSystem)
            MyBase.New(cs)
        End Sub

        Public ReadOnly Property CoordinateUnit As ILinearUnit Implements IProjectedCoordinateSystem.CoordinateUnit
            Get
                Return New LinearUnit(CType(CoordinateSystem, ProjNet.CoordinateSystems.ProjectedCoordinateSystem).LinearUnit.MetersPerUnit)
            End Get
        End Property

    End Class

    Public Class GeographicCoordinateSystem
        Inherits SpatialReference
        Implements IGeographicCoordinateSystem

        Public Sub New(ByVal cs As ProjNet.CoordinateSystems.GeographicCoordinateSystem)
            MyBase.New(cs)
        End Sub

    End Class

    Public Class LinearUnit
        Implements ILinearUnit

        Private ReadOnly m_metersPerUnit As Double

        Public Sub New(ByVal metersPerUnit As Double)
            m_metersPerUnit = metersPerUnit
        End Sub

        Public ReadOnly Property MetersPerUnit As Double Implements ILinearUnit.MetersPerUnit
            Get
                Return m_metersPerUnit
            End Get
        End Property

    End Class

    Public Class SpatialReferenceEnvironmentClass
        Implements SpatialReferenceEnvironment

        ''' <summary>The geographic coordinate systems by factory code (esriSRGeoCSType).</summary>
        Public Function CreateGeographicCoordinateSystem(ByVal gcsType As Integer) As IGeographicCoordinateSystem Implements ISpatialReferenceFactory.CreateGeographicCoordinateSystem
            ' Only factory codes 4269 and 4326 are known here, and any other code throws an
            ' ArgumentException, while ArcObjects accepts the full range of esriSRGeoCSType codes.
            Select Case gcsType
                Case 4269
                    Return CType(SpatialReference.FromWkt("GEOGCS[""GCS_North_American_1983"",DATUM[""D_North_American_1983"",SPHEROID[""GRS_1980"",6378137.0,298.257222101]],PRIMEM[""Greenwich"",0.0],UNIT[""Degree"",0.0174532925199433]]"), IGeographicCoordinateSystem)
                Case 4326
                    Return New GeographicCoordinateSystem(ProjNet.CoordinateSystems.GeographicCoordinateSystem.WGS84)
                Case Else
                    Throw New ArgumentException("Unknown geographic coordinate system code " & gcsType)
            End Select
        End Function

    End Class

End Namespace

Namespace ESRI.ArcGIS.CatalogUI

    ''' <summary>The spatial reference dialog: the coordinate system as WKT text to edit; OK reads it back.</summary>
    Public Class SpatialReferenceDialogClass
        Implements SpatialReferenceDialog

        ''' <summary>
        ''' Only inSpatialReference is read; the flags a2 to a8 and hWnd are ignored, so the form
        ''' has no owner window. In place of ArcObjects' property pages it shows a plain WKT text
        ''' box, and on OK the text goes through FromWkt, which throws for text that is not a
        ''' projected or geographic coordinate system.
        ''' </summary>
        Public Function DoModalEdit(ByVal inSpatialReference As ISpatialReference, ByVal a2 As Boolean, ByVal a3 As Boolean, ByVal a4 As Boolean, ByVal a5 As Boolean, ByVal a6 As Boolean, ByVal a7 As Boolean, ByVal a8 As Boolean, ByVal hWnd As Integer) As ISpatialReference Implements ISpatialReferenceDialog2.DoModalEdit
            Using form As New System.Windows.Forms.Form
                form.Text = "Spatial Reference Properties"
                form.Width = 500
                form.Height = 300
                Dim text As New System.Windows.Forms.TextBox With {.Multiline = True, .Dock = System.Windows.Forms.DockStyle.Fill, .ScrollBars = System.Windows.Forms.ScrollBars.Vertical}
                Dim sr As SpatialReference = TryCast(inSpatialReference, SpatialReference)
                If sr IsNot Nothing Then text.Text = sr.Wkt
                Dim ok As New System.Windows.Forms.Button With {.Text = "OK", .DialogResult = System.Windows.Forms.DialogResult.OK, .Dock = System.Windows.Forms.DockStyle.Bottom}
                Dim cancel As New System.Windows.Forms.Button With {.Text = "Cancel", .DialogResult = System.Windows.Forms.DialogResult.Cancel, .Dock = System.Windows.Forms.DockStyle.Bottom}
                form.Controls.Add(text)
                form.Controls.Add(ok)
                form.Controls.Add(cancel)
                form.AcceptButton = ok
                form.CancelButton = cancel
                If form.ShowDialog() <> System.Windows.Forms.DialogResult.OK Then Return Nothing
                Return SpatialReference.FromWkt(text.Text)
            End Using
        End Function

    End Class

End Namespace
