' Stand-in for ESRI.APWR.ApHydro (the Arc Hydro helper library): RasterHelper and GDBHelper, the
' raster and join helpers the extension calls.
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.GeoAnalyst

Namespace ESRI.APWR.ApHydro

    ''' <summary>Raster helpers.</summary>
    Public Class RasterHelper

        Public Sub New()
        End Sub

        ''' <summary>
        ''' Makes a raster analysis environment from the raster (cell size, extent) and sets it as the
        ''' default. msg is "" on success, the error text on failure.
        ''' </summary>
        Public Shared Function SetNewDefaultEnvironment(ByVal ras As IGeoDataset, ByRef msg As String) As IRasterAnalysisEnvironment
            Throw New NotImplementedException()
        End Function

        ''' <summary>The mean cell size of the raster. msg is "" on success.</summary>
        Public Shared Function GetMeanCellSize(ByVal raster As IRaster, ByRef msg As String) As Double
            Throw New NotImplementedException()
        End Function

        ''' <summary>The value of the raster layer's cell under pt. msg is "" on success.</summary>
        Public Shared Function GetCellValue(ByVal pt As IPoint, ByVal rasterLayer As IRasterLayer, ByRef msg As String) As Double
            Throw New NotImplementedException()
        End Function

        ''' <summary>
        ''' Zonal statistics of the grid at valueRasterFullPath over the zones fc/zoneField, written to
        ''' the table outTablePath (zone column VALUE, one column per statistic). errorMsg is "" on success.
        ''' </summary>
        Public Shared Function ZonalStatsAsTableGP(ByVal fc As IFeatureClass, ByVal zoneField As String, ByVal valueRasterFullPath As String, ByVal outTablePath As String, ByRef errorMsg As String, ByVal flag As Boolean) As ITable
            Throw New NotImplementedException()
        End Function

    End Class

    ''' <summary>Join helpers.</summary>
    Public Class GDBHelper

        ''' <summary>Joins table to the layer on layerField = tableField. err is "" on success.</summary>
        Public Shared Sub JoinTableToLayer(ByVal layer As IGeoFeatureLayer, ByVal table As ITable, ByVal layerField As String, ByVal tableField As String, ByRef err As String)
            Throw New NotImplementedException()
        End Sub

        ''' <summary>Removes every join from the layer. err is "" on success.</summary>
        Public Shared Sub RemoveAllJoinsLayer(ByVal layer As IFeatureLayer, ByRef err As String)
            Throw New NotImplementedException()
        End Sub

        ''' <summary>A relationship class in memory between origin and destination on the two keys.</summary>
        Public Shared Function JoinObjectClassesInMemory(ByVal origin As IObjectClass, ByVal destination As IObjectClass, ByVal cardinality As esriRelCardinality, ByVal originKey As String, ByVal destinationKey As String, ByVal relName As String) As IRelationshipClass
            Throw New NotImplementedException()
        End Function

    End Class

End Namespace
