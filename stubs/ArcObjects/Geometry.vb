' Stand-in for ArcObjects: geometry and spatial references.
Imports System.Runtime.InteropServices
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Display
Imports ESRI.ArcGIS.CatalogUI
Imports ESRI.ArcGIS.Editor
Imports ESRI.ArcGIS.DataSourcesGDB
Imports ESRI.ArcGIS.DataSourcesRaster
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.SpatialAnalyst
Imports ESRI.ArcGIS.GeoAnalyst

Namespace ESRI.ArcGIS.Geometry
    Public Class MultipointClass
        Implements Multipoint, IPointCollection
        Public Sub AddPoint(ByVal inPoint As IPoint, Optional ByRef before As Object = Nothing, Optional ByRef after As Object = Nothing) Implements IPointCollection.AddPoint
            Throw New NotImplementedException()
        End Sub
    End Class
End Namespace

Namespace ESRI.ArcGIS.Geometry
    Public Class PointClass
        Implements Point, IRelationalOperator, ITopologicalOperator
        Public Property X As Double Implements IPoint.X
            Get
                Throw New NotImplementedException()
            End Get
            Set(ByVal value As Double)
                Throw New NotImplementedException()
            End Set
        End Property
        Public Property Y As Double Implements IPoint.Y
            Get
                Throw New NotImplementedException()
            End Get
            Set(ByVal value As Double)
                Throw New NotImplementedException()
            End Set
        End Property
        Public Function Contains(ByVal other As IGeometry) As Boolean Implements IRelationalOperator.Contains
            Throw New NotImplementedException()
        End Function
        Public Function Disjoint(ByVal other As IGeometry) As Boolean Implements IRelationalOperator.Disjoint
            Throw New NotImplementedException()
        End Function
        Public Function Buffer(ByVal distance As Double) As IGeometry Implements ITopologicalOperator.Buffer
            Throw New NotImplementedException()
        End Function
        Public Function Intersect(ByVal other As IGeometry, ByVal resultDimension As esriGeometryDimension) As IGeometry Implements ITopologicalOperator.Intersect
            Throw New NotImplementedException()
        End Function
    End Class
End Namespace

Namespace ESRI.ArcGIS.Geometry
    Public Class SpatialReferenceEnvironmentClass
        Implements SpatialReferenceEnvironment
        Public Function CreateGeographicCoordinateSystem(ByVal gcsType As Integer) As IGeographicCoordinateSystem Implements ISpatialReferenceFactory.CreateGeographicCoordinateSystem
            Throw New NotImplementedException()
        End Function
    End Class
End Namespace

Namespace ESRI.ArcGIS.CatalogUI
    Public Class SpatialReferenceDialogClass
        Implements SpatialReferenceDialog
        Public Function DoModalEdit(ByVal inSpatialReference As ISpatialReference, ByVal a2 As Boolean, ByVal a3 As Boolean, ByVal a4 As Boolean, ByVal a5 As Boolean, ByVal a6 As Boolean, ByVal a7 As Boolean, ByVal a8 As Boolean, ByVal hWnd As Integer) As ISpatialReference Implements ISpatialReferenceDialog2.DoModalEdit
            Throw New NotImplementedException()
        End Function
    End Class
End Namespace

Namespace ESRI.ArcGIS.Geometry
    Public Class Polygon
        Implements IPolygon, IArea, IRelationalOperator, ITopologicalOperator2
        Public ReadOnly Property FromPoint As IPoint Implements ICurve.FromPoint
            Get
                Throw New NotImplementedException()
            End Get
        End Property
        Public Sub GetSubcurve(ByVal fromDistance As Double, ByVal toDistance As Double, ByVal asRatio As Boolean, ByRef outSubcurve As ICurve) Implements ICurve.GetSubcurve
            Throw New NotImplementedException()
        End Sub
        Public ReadOnly Property Length As Double Implements ICurve.Length
            Get
                Throw New NotImplementedException()
            End Get
        End Property
        Public Sub QueryFromPoint(ByVal from As IPoint) Implements ICurve.QueryFromPoint
            Throw New NotImplementedException()
        End Sub
        Public Sub QueryPoint(ByVal extension As esriSegmentExtension, ByVal DistanceAlongCurve As Double, ByVal asRatio As Boolean, ByVal outPoint As IPoint) Implements ICurve.QueryPoint
            Throw New NotImplementedException()
        End Sub
        Public Sub QueryPointAndDistance(ByVal extension As esriSegmentExtension, ByVal inPoint As IPoint, ByVal asRatio As Boolean, ByVal outPoint As IPoint, ByRef DistanceAlongCurve As Double, ByRef distanceFromCurve As Double, ByRef bRightSide As Boolean) Implements ICurve.QueryPointAndDistance
            Throw New NotImplementedException()
        End Sub
        Public Sub ReverseOrientation() Implements ICurve.ReverseOrientation
            Throw New NotImplementedException()
        End Sub
        Public ReadOnly Property ToPoint As IPoint Implements ICurve.ToPoint
            Get
                Throw New NotImplementedException()
            End Get
        End Property
        Public ReadOnly Property Area As Double Implements IArea.Area
            Get
                Throw New NotImplementedException()
            End Get
        End Property
        Public ReadOnly Property Centroid As IPoint Implements IArea.Centroid
            Get
                Throw New NotImplementedException()
            End Get
        End Property
        Public Function Contains(ByVal other As IGeometry) As Boolean Implements IRelationalOperator.Contains
            Throw New NotImplementedException()
        End Function
        Public Function Disjoint(ByVal other As IGeometry) As Boolean Implements IRelationalOperator.Disjoint
            Throw New NotImplementedException()
        End Function
        Public Function Buffer(ByVal distance As Double) As IGeometry Implements ITopologicalOperator.Buffer
            Throw New NotImplementedException()
        End Function
        Public Function Intersect(ByVal other As IGeometry, ByVal resultDimension As esriGeometryDimension) As IGeometry Implements ITopologicalOperator.Intersect
            Throw New NotImplementedException()
        End Function
    End Class
End Namespace

Namespace ESRI.ArcGIS.Geometry
    Public Class Polyline
        Implements IPolyline, IRelationalOperator, ITopologicalOperator
        Public ReadOnly Property FromPoint As IPoint Implements ICurve.FromPoint
            Get
                Throw New NotImplementedException()
            End Get
        End Property
        Public Sub GetSubcurve(ByVal fromDistance As Double, ByVal toDistance As Double, ByVal asRatio As Boolean, ByRef outSubcurve As ICurve) Implements ICurve.GetSubcurve
            Throw New NotImplementedException()
        End Sub
        Public ReadOnly Property Length As Double Implements ICurve.Length
            Get
                Throw New NotImplementedException()
            End Get
        End Property
        Public Sub QueryFromPoint(ByVal from As IPoint) Implements ICurve.QueryFromPoint
            Throw New NotImplementedException()
        End Sub
        Public Sub QueryPoint(ByVal extension As esriSegmentExtension, ByVal DistanceAlongCurve As Double, ByVal asRatio As Boolean, ByVal outPoint As IPoint) Implements ICurve.QueryPoint
            Throw New NotImplementedException()
        End Sub
        Public Sub QueryPointAndDistance(ByVal extension As esriSegmentExtension, ByVal inPoint As IPoint, ByVal asRatio As Boolean, ByVal outPoint As IPoint, ByRef DistanceAlongCurve As Double, ByRef distanceFromCurve As Double, ByRef bRightSide As Boolean) Implements ICurve.QueryPointAndDistance
            Throw New NotImplementedException()
        End Sub
        Public Sub ReverseOrientation() Implements ICurve.ReverseOrientation
            Throw New NotImplementedException()
        End Sub
        Public ReadOnly Property ToPoint As IPoint Implements ICurve.ToPoint
            Get
                Throw New NotImplementedException()
            End Get
        End Property
        Public Function Contains(ByVal other As IGeometry) As Boolean Implements IRelationalOperator.Contains
            Throw New NotImplementedException()
        End Function
        Public Function Disjoint(ByVal other As IGeometry) As Boolean Implements IRelationalOperator.Disjoint
            Throw New NotImplementedException()
        End Function
        Public Function Buffer(ByVal distance As Double) As IGeometry Implements ITopologicalOperator.Buffer
            Throw New NotImplementedException()
        End Function
        Public Function Intersect(ByVal other As IGeometry, ByVal resultDimension As esriGeometryDimension) As IGeometry Implements ITopologicalOperator.Intersect
            Throw New NotImplementedException()
        End Function
    End Class
End Namespace

Namespace ESRI.ArcGIS.Geometry
    Public Class Envelope
        Implements IEnvelope
    End Class
End Namespace

Namespace ESRI.ArcGIS.Geometry
    Public Class GeometryBag
        Implements IGeometryCollection
        Public ReadOnly Property Geometry(ByVal Index As Integer) As IGeometry Implements IGeometryCollection.Geometry
            Get
                Throw New NotImplementedException()
            End Get
        End Property
        Public ReadOnly Property GeometryCount As Integer Implements IGeometryCollection.GeometryCount
            Get
                Throw New NotImplementedException()
            End Get
        End Property
    End Class
End Namespace

Namespace ESRI.ArcGIS.Geometry
    Public Class SpatialReference
        Implements IProjectedCoordinateSystem, IGeographicCoordinateSystem
        Public ReadOnly Property CoordinateUnit As ILinearUnit Implements IProjectedCoordinateSystem.CoordinateUnit
            Get
                Throw New NotImplementedException()
            End Get
        End Property
        Public ReadOnly Property Name As String Implements ISpatialReference.Name
            Get
                Throw New NotImplementedException()
            End Get
        End Property
        Public Sub SetFalseOriginAndUnits(ByVal falseX As Double, ByVal falseY As Double, ByVal xyUnits As Double) Implements ISpatialReference.SetFalseOriginAndUnits
            Throw New NotImplementedException()
        End Sub
    End Class
End Namespace

Namespace ESRI.ArcGIS.Geometry
    Public Class LinearUnit
        Implements ILinearUnit
        Public ReadOnly Property MetersPerUnit As Double Implements ILinearUnit.MetersPerUnit
            Get
                Throw New NotImplementedException()
            End Get
        End Property
    End Class
End Namespace
