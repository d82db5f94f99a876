' Stand-in for ArcObjects: rasters and the Spatial Analyst operations.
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

Namespace ESRI.ArcGIS.DataSourcesGDB
    Public Class ScratchWorkspaceFactoryClass
        Implements ScratchWorkspaceFactory
        Public ReadOnly Property DefaultScratchWorkspace As IWorkspace Implements IScratchWorkspaceFactory.DefaultScratchWorkspace
            Get
                Throw New NotImplementedException()
            End Get
        End Property
    End Class
End Namespace

Namespace ESRI.ArcGIS.SpatialAnalyst
    Public Class RasterConditionalOpClass
        Implements RasterConditionalOp
        Public Function SetNull(ByVal conditionalRaster As IGeoDataset, ByVal falseRaster As IGeoDataset) As IGeoDataset Implements IConditionalOp.SetNull
            Throw New NotImplementedException()
        End Function
    End Class
End Namespace

Namespace ESRI.ArcGIS.SpatialAnalyst
    Public Class RasterDistanceOpClass
        Implements RasterDistanceOp
        Public Function CostPathAsPolyline(ByVal sourcePoints As IPointCollection, ByVal distance As IGeoDataset, ByVal backlink As IGeoDataset) As IGeometryCollection Implements IDistanceOp.CostPathAsPolyline
            Throw New NotImplementedException()
        End Function
    End Class
End Namespace

Namespace ESRI.ArcGIS.SpatialAnalyst
    Public Class RasterExtractionOpClass
        Implements RasterExtractionOp
    End Class
End Namespace

Namespace ESRI.ArcGIS.SpatialAnalyst
    Public Class RasterHydrologyOpClass
        Implements RasterHydrologyOp
        Public Function FlowLength(ByVal directionRaster As IGeoDataset, ByVal downstream As Boolean, Optional ByRef weightRaster As Object = Nothing) As IGeoDataset Implements IHydrologyOp.FlowLength
            Throw New NotImplementedException()
        End Function
    End Class
End Namespace

Namespace ESRI.ArcGIS.SpatialAnalyst
    Public Class RasterMakerOpClass
        Implements RasterMakerOp
        Public Function MakeConstant(ByVal constantValue As Double, ByVal makeInteger As Boolean) As IGeoDataset Implements IRasterMakerOp.MakeConstant
            Throw New NotImplementedException()
        End Function
    End Class
End Namespace

Namespace ESRI.ArcGIS.SpatialAnalyst
    Public Class RasterMathOpsClass
        Implements RasterMathOps, ILogicalOp
        Public Function LessThanEqual(ByVal inRaster1 As IGeoDataset, ByVal inRaster2 As IGeoDataset) As IGeoDataset Implements ILogicalOp.LessThanEqual
            Throw New NotImplementedException()
        End Function
        Public Function NotEqual(ByVal inRaster1 As IGeoDataset, ByVal inRaster2 As IGeoDataset) As IGeoDataset Implements ILogicalOp.NotEqual
            Throw New NotImplementedException()
        End Function
    End Class
End Namespace

Namespace ESRI.ArcGIS.SpatialAnalyst
    Public Class RasterZonalOpClass
        Implements RasterZonalOp
        Public Function ZonalStatistics(ByVal zoneDataset As IGeoDataset, ByVal valueRaster As IGeoDataset, ByVal statisticsType As esriGeoAnalysisStatisticsEnum, ByVal ignoreNoData As Boolean) As IGeoDataset Implements IZonalOp.ZonalStatistics
            Throw New NotImplementedException()
        End Function
    End Class
End Namespace

Namespace ESRI.ArcGIS.GeoAnalyst
    Public Class RasterConversionOpClass
        Implements RasterConversionOp
        Public Function RasterDataToPointFeatureData(ByVal inDataset As IGeoDataset, ByVal outWorkspace As IWorkspace, ByVal outName As String) As IGeoDataset Implements IConversionOp.RasterDataToPointFeatureData
            Throw New NotImplementedException()
        End Function
        Public Function ToRasterDataset(ByVal inDataset As IGeoDataset, ByVal format As String, ByVal outWorkspace As IWorkspace, ByVal outName As String) As IRasterDataset Implements IConversionOp.ToRasterDataset
            Throw New NotImplementedException()
        End Function
    End Class
End Namespace

Namespace ESRI.ArcGIS.GeoAnalyst
    Public Class RasterConvertHelperClass
        Implements RasterConvertHelper
        Public Function ToRaster1(ByVal pIn1 As IGeoDataset, ByVal rasterFormat As String, ByVal rasterEnv As IRasterAnalysisEnvironment) As IRaster Implements IRasterConvertHelper.ToRaster1
            Throw New NotImplementedException()
        End Function
        Public Function ToShapefile(ByVal inputRaster As IGeoDataset, ByVal geomType As esriGeometryType, ByVal environment As IRasterAnalysisEnvironment) As IFeatureClass Implements IRasterConvertHelper.ToShapefile
            Throw New NotImplementedException()
        End Function
    End Class
End Namespace

Namespace ESRI.ArcGIS.DataSourcesRaster
    Public Class Raster
        Implements IRaster, IGeoDataset, IRasterProps, IRasterBandCollection
        Public ReadOnly Property SpatialReference As ISpatialReference Implements IGeoDataset.SpatialReference
            Get
                Throw New NotImplementedException()
            End Get
        End Property
        Public ReadOnly Property Extent As IEnvelope Implements IGeoDataset.Extent
            Get
                Throw New NotImplementedException()
            End Get
        End Property
        Public ReadOnly Property MeanCellSize As IPnt Implements IRasterProps.MeanCellSize
            Get
                Throw New NotImplementedException()
            End Get
        End Property
        Public ReadOnly Property Item(ByVal Index As Integer) As IRasterBand Implements IRasterBandCollection.Item
            Get
                Throw New NotImplementedException()
            End Get
        End Property
    End Class
End Namespace

Namespace ESRI.ArcGIS.DataSourcesRaster
    Public Class RasterBand
        Implements IRasterBand, ITable
        Public Function CreateRow() As IRow Implements ITable.CreateRow
            Throw New NotImplementedException()
        End Function
        Public Function Search(ByVal QueryFilter As IQueryFilter, ByVal Recycling As Boolean) As ICursor Implements ITable.Search
            Throw New NotImplementedException()
        End Function
        Public Function FindField(ByVal Name As String) As Integer Implements IClass.FindField
            Throw New NotImplementedException()
        End Function
        Public ReadOnly Property Fields As IFields Implements IClass.Fields
            Get
                Throw New NotImplementedException()
            End Get
        End Property
    End Class
End Namespace

Namespace ESRI.ArcGIS.DataSourcesRaster
    Public Class RasterDataset
        Implements IRasterDataset, IDataset, IGeoDataset
        Public Function CreateDefaultRaster() As IRaster Implements IRasterDataset.CreateDefaultRaster
            Throw New NotImplementedException()
        End Function
        Public Property BrowseName As String Implements IDataset.BrowseName
            Get
                Throw New NotImplementedException()
            End Get
            Set(ByVal value As String)
                Throw New NotImplementedException()
            End Set
        End Property
        Public Function CanDelete() As Boolean Implements IDataset.CanDelete
            Throw New NotImplementedException()
        End Function
        Public Sub Delete() Implements IDataset.Delete
            Throw New NotImplementedException()
        End Sub
        Public ReadOnly Property Name As String Implements IDataset.Name
            Get
                Throw New NotImplementedException()
            End Get
        End Property
        Public ReadOnly Property Workspace As IWorkspace Implements IDataset.Workspace
            Get
                Throw New NotImplementedException()
            End Get
        End Property
        Public ReadOnly Property SpatialReference As ISpatialReference Implements IGeoDataset.SpatialReference
            Get
                Throw New NotImplementedException()
            End Get
        End Property
        Public ReadOnly Property Extent As IEnvelope Implements IGeoDataset.Extent
            Get
                Throw New NotImplementedException()
            End Get
        End Property
    End Class
End Namespace

Namespace ESRI.ArcGIS.DataSourcesRaster
    Public Class Pnt
        Implements IPnt
        Public ReadOnly Property X As Double Implements IPnt.X
            Get
                Throw New NotImplementedException()
            End Get
        End Property
    End Class
End Namespace
