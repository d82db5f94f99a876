' Stand-in for ArcObjects: the geoprocessor and its tools.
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

Namespace ESRI.ArcGIS.Geoprocessing
    Public Class GPUtilitiesClass
        Implements GPUtilities
        Public Sub CleanupEditSession(ByVal abort As Boolean) Implements IGPUtilities2.CleanupEditSession
            Throw New NotImplementedException()
        End Sub
        Public Sub SetupEditSession(ByVal pTable As IClass) Implements IGPUtilities2.SetupEditSession
            Throw New NotImplementedException()
        End Sub
    End Class
End Namespace

Namespace ESRI.ArcGIS.Geoprocessing
    Public Class GeoProcessorClass
        Implements GeoProcessor
        Public Function Execute(ByVal Name As String, ByVal parameters As IVariantArray, ByVal TrackCancel As ITrackCancel) As IGeoProcessorResult Implements IGeoProcessor.Execute
            Throw New NotImplementedException()
        End Function
    End Class
End Namespace

Namespace ESRI.ArcGIS.Geoprocessing
    Public Class GeoProcessorResult
        Implements IGeoProcessorResult
        Public Function GetMessage(ByVal Index As Integer) As String Implements IGeoProcessorResult.GetMessage
            Throw New NotImplementedException()
        End Function
        Public ReadOnly Property MaxSeverity As Integer Implements IGeoProcessorResult.MaxSeverity
            Get
                Throw New NotImplementedException()
            End Get
        End Property
        Public ReadOnly Property MessageCount As Integer Implements IGeoProcessorResult.MessageCount
            Get
                Throw New NotImplementedException()
            End Get
        End Property
    End Class
End Namespace
