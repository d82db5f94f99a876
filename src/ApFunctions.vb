Option Strict Off
Option Explicit On

Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.SpatialAnalyst

''' <summary>
''' Raster helpers of the extension.
''' </summary>
Public Class ApFunctions

    ''' <summary>
    ''' The grid cut to the polygon: the cells whose centres fall inside it, with the grid's value
    ''' attribute table counting only those cells.
    ''' </summary>
    Public Shared Function extractByPolygon(ByVal raster As IGeoDataset, ByVal polygon As IPolygon, ByVal n As Integer) As IRaster
        Dim extractionOp As IExtractionOp = New RasterExtractionOp
        Return extractionOp.Polygon(raster, polygon, True)
    End Function

End Class
