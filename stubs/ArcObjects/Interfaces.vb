' Stand-in for ArcObjects: the interfaces, coclass names and enums of ESRI.ArcGIS.* that the
' extension uses, with only the members it calls. The classes behind them are in the other files.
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

Namespace ESRI.ArcGIS.Framework

    Public Interface IApplication
        ReadOnly Property Document As IDocument
        Function FindExtensionByCLSID(ByVal extensionCLSID As UID) As IExtension
        ReadOnly Property StatusBar As IStatusBar
    End Interface

    Public Interface ICommandBars
        Function Find(ByVal identifier As Object, Optional ByVal noRecurse As Boolean = False, Optional ByVal noCreate As Boolean = False) As ICommandItem
    End Interface

    Public Interface ICommandItem
        Sub Execute()
    End Interface

    Public Interface IDockableWindowDef
        ReadOnly Property Caption As String
        ReadOnly Property ChildHWND As Integer
        ReadOnly Property Name As String
        Sub OnCreate(ByVal hook As Object)
        Sub OnDestroy()
        ReadOnly Property UserData As Object
    End Interface

    Public Interface IDocument
        ReadOnly Property CommandBars As ICommandBars
    End Interface

    Public Interface IMouseCursor
        Sub SetCursor(ByVal cursor As Object)
    End Interface

    <ComImport(), Guid("33921de2-26d2-51bb-b8c8-9d2b8eaa30f2"), CoClass(GetType(MouseCursorClass))>
    Public Interface MouseCursor
        Inherits IMouseCursor
    End Interface

    Public Interface IExtension
    End Interface

End Namespace

Namespace ESRI.ArcGIS.ArcMapUI

    Public Delegate Sub IDocumentEvents_MapsChangedEventHandler()
    Public Delegate Sub IDocumentEvents_NewDocumentEventHandler()
    Public Delegate Sub IDocumentEvents_OpenDocumentEventHandler()

    Public Interface IDocumentEvents_Event
        Event MapsChanged As IDocumentEvents_MapsChangedEventHandler
        Event NewDocument As IDocumentEvents_NewDocumentEventHandler
        Event OpenDocument As IDocumentEvents_OpenDocumentEventHandler
    End Interface

    Public Interface IMxApplication
    End Interface

    Public Interface IMxDocument
        Inherits IDocument
        Property FocusMap As IMap
        Property PageLayout As IPageLayout
        Sub UpdateContents()
    End Interface

End Namespace

Namespace ESRI.ArcGIS.Carto

    Public Delegate Sub IActiveViewEvents_FocusMapChangedEventHandler()
    Public Delegate Sub IActiveViewEvents_SelectionChangedEventHandler()

    Public Interface IActiveView
        Sub Refresh()
    End Interface

    Public Interface IActiveViewEvents_Event
        Event FocusMapChanged As IActiveViewEvents_FocusMapChangedEventHandler
        Event SelectionChanged As IActiveViewEvents_SelectionChangedEventHandler
    End Interface

    Public Interface IDisplayTable
        ReadOnly Property DisplayTable As ITable
    End Interface

    Public Interface IDocumentLayerCollection
    End Interface

    Public Interface IFeatureLayer
        Inherits ILayer
        Property FeatureClass As IFeatureClass
    End Interface

    Public Interface IFeatureSelection
        Property SelectionSet As ISelectionSet
    End Interface

    Public Interface IFeatureView
    End Interface

    Public Interface IGeoFeatureLayer
        Inherits IFeatureLayer
    End Interface

    Public Interface IIdentify
        Function Identify(ByVal pGeom As IGeometry) As IArray
    End Interface

    Public Interface ILayer
        Property Name As String
    End Interface

    Public Interface IMap
        Sub AddLayer(ByVal Layer As ILayer)
        ReadOnly Property Layer(ByVal Index As Integer) As ILayer
        ReadOnly Property LayerCount As Integer
        Property Name As String
        Property SpatialReference As ISpatialReference
    End Interface

    Public Interface IRasterIdentifyObj
        ReadOnly Property MapTip As String
    End Interface

    Public Interface IRasterLayer
        Inherits ILayer
        Sub CreateFromRaster(ByVal raster As IRaster)
        ReadOnly Property Raster As IRaster
    End Interface

    <ComImport(), Guid("1f2f9fff-6914-5335-8a89-34418bf9cf6c"), CoClass(GetType(RasterLayerClass))>
    Public Interface RasterLayer
        Inherits IRasterLayer
    End Interface

    <ComImport(), Guid("a6ffea9f-3351-52e1-a376-8766d58d3c11"), CoClass(GetType(TrackCancelClass))>
    Public Interface TrackCancel
        Inherits ITrackCancel
    End Interface

    Public Interface IPageLayout
    End Interface

End Namespace

Namespace ESRI.ArcGIS.Geodatabase

    <ComImport(), Guid("8c29ce2e-b6c8-541a-a2b8-87ca11cf88b8"), CoClass(GetType(FeatureClassDescriptorClass))>
    Public Interface FeatureClassDescriptor
        Inherits IFeatureClassDescriptor
    End Interface

    Public Interface ICodedValueDomain
        ReadOnly Property CodeCount As Integer
        ReadOnly Property Name(ByVal Index As Integer) As String
        ReadOnly Property Value(ByVal Index As Integer) As Object
    End Interface

    Public Interface ICursor
        Function NextRow() As IRow
    End Interface

    Public Interface IDataset
        Property BrowseName As String
        Function CanDelete() As Boolean
        Sub Delete()
        ReadOnly Property Name As String
        ReadOnly Property Workspace As IWorkspace
    End Interface

    ''' <summary>
    ''' IFeature inherits IRow directly in this stub, while in ArcObjects it inherits IObject, so
    ''' here a feature is not an IObject without a cast (for example when passed to
    ''' GetObjectsRelatedToObject).
    ''' </summary>
    Public Interface IFeature
        Inherits IRow
        ReadOnly Property Extent As IEnvelope
        Property Shape As IGeometry
        ReadOnly Property ShapeCopy As IGeometry
    End Interface

    Public Interface IFeatureClass
        Inherits IObjectClass
        Function CreateFeature() As IFeature
        Function FeatureCount(ByVal QueryFilter As IQueryFilter) As Integer
        Function GetFeature(ByVal ID As Integer) As IFeature
        ReadOnly Property OIDFieldName As String
        Function Search(ByVal filter As IQueryFilter, ByVal Recycling As Boolean) As IFeatureCursor
        Function [Select](ByVal QueryFilter As IQueryFilter, ByVal selType As esriSelectionType, ByVal selOption As esriSelectionOption, ByVal selectionContainer As IWorkspace) As ISelectionSet
        ReadOnly Property ShapeFieldName As String
        ReadOnly Property ShapeType As esriGeometryType
    End Interface

    Public Interface IFeatureClassDescriptor
        Sub Create(ByVal FeatureClass As IFeatureClass, ByVal QueryFilter As IQueryFilter, ByVal fieldName As String)
        Sub CreateFromSelectionSet(ByVal selSet As ISelectionSet, ByVal QueryFilter As IQueryFilter, ByVal fieldName As String)
    End Interface

    Public Interface IFeatureCursor
        Function NextFeature() As IFeature
    End Interface

    Public Interface IField
        ReadOnly Property Domain As IDomain
        ReadOnly Property Editable As Boolean
        ReadOnly Property Name As String
        ReadOnly Property Type As esriFieldType
    End Interface

    Public Interface IFieldEdit
        Inherits IField
        WriteOnly Property Name_2 As String
        WriteOnly Property Type_2 As esriFieldType
        WriteOnly Property Length_2 As Integer
    End Interface

    Public Interface IFields
        ReadOnly Property Field(ByVal Index As Integer) As IField
        ReadOnly Property FieldCount As Integer
    End Interface

    Public Interface IGeoDataset
        ReadOnly Property Extent As IEnvelope
        ReadOnly Property SpatialReference As ISpatialReference
    End Interface

    Public Interface IQueryFilter
        Property WhereClause As String
    End Interface

    Public Interface IRaster
    End Interface

    Public Interface IRasterBand
    End Interface

    Public Interface IRasterBandCollection
        ReadOnly Property Item(ByVal Index As Integer) As IRasterBand
    End Interface

    Public Interface IRasterDataset
        Function CreateDefaultRaster() As IRaster
    End Interface

    Public Interface IRelationshipClass
        Function GetObjectsRelatedToObject(ByVal anObject As IObject) As ISet
    End Interface

    Public Interface IRow
        ReadOnly Property OID As Integer
        Sub Store()
        Sub Delete()
        Property Value(ByVal Index As Integer) As Object
    End Interface

    Public Interface IScratchWorkspaceFactory
        ReadOnly Property DefaultScratchWorkspace As IWorkspace
    End Interface

    Public Interface ISelectionSet
        ReadOnly Property Count As Integer
        Sub Search(ByVal QueryFilter As IQueryFilter, ByVal Recycling As Boolean, ByRef Cursor As ICursor)
    End Interface

    Public Interface ISpatialFilter
        Inherits IQueryFilter
        Property Geometry As IGeometry
        Property GeometryField As String
        Property SpatialRel As esriSpatialRelEnum
    End Interface

    Public Interface ITable
        Inherits IClass
        Function CreateRow() As IRow
        Function Search(ByVal QueryFilter As IQueryFilter, ByVal Recycling As Boolean) As ICursor
    End Interface

    Public Interface IWorkspace
        ReadOnly Property PathName As String
    End Interface

    Public Interface IWorkspaceEdit
    End Interface

    Public Interface IFeatureWorkspace
        Function OpenTable(ByVal Name As String) As ITable
    End Interface

    <ComImport(), Guid("fc1bfe18-7819-50e1-9fcd-4a4df749aabc"), CoClass(GetType(QueryFilterClass))>
    Public Interface QueryFilter
        Inherits IQueryFilter
    End Interface

    <ComImport(), Guid("9b622b56-0317-5436-b468-0e34ecc42958"), CoClass(GetType(SpatialFilterClass))>
    Public Interface SpatialFilter
        Inherits ISpatialFilter
    End Interface

    Public Enum esriFeatureType
        esriFTSimple = 1
    End Enum

    Public Enum esriFieldType
        esriFieldTypeDouble = 3
        esriFieldTypeSmallInteger = 0
        esriFieldTypeString = 4
        esriFieldTypeInteger = 1
        esriFieldTypeSingle = 2
        esriFieldTypeDate = 5
        esriFieldTypeOID = 6
        esriFieldTypeGeometry = 7
    End Enum

    Public Enum esriRelCardinality
        esriRelCardinalityOneToOne = 1
    End Enum

    Public Enum esriSelectionOption
        esriSelectionOptionNormal = 1
    End Enum

    Public Enum esriSelectionType
        esriSelectionTypeIDSet = 1
    End Enum

    Public Enum esriSpatialRelEnum
        esriSpatialRelContains = 8
        esriSpatialRelIntersects = 1
        esriSpatialRelEnvelopeIntersects = 2
        esriSpatialRelTouches = 4
        esriSpatialRelOverlaps = 5
        esriSpatialRelCrosses = 6
        esriSpatialRelWithin = 7
    End Enum

    Public Interface IObjectClass
        Inherits IClass
        ReadOnly Property AliasName As String
    End Interface

    Public Interface IClass
        Sub AddField(ByVal Field As IField)
        Function FindField(ByVal Name As String) As Integer
        ReadOnly Property Fields As IFields
    End Interface

    Public Interface IDomain
    End Interface

    Public Interface IObject
        Inherits IRow
    End Interface

End Namespace

Namespace ESRI.ArcGIS.Geometry

    Public Interface IArea
        ReadOnly Property Area As Double
        ReadOnly Property Centroid As IPoint
    End Interface

    Public Interface ICurve
        Inherits IGeometry
        ReadOnly Property FromPoint As IPoint
        Sub GetSubcurve(ByVal fromDistance As Double, ByVal toDistance As Double, ByVal asRatio As Boolean, ByRef outSubcurve As ICurve)
        ReadOnly Property Length As Double
        Sub QueryFromPoint(ByVal from As IPoint)
        Sub QueryToPoint(ByVal [to] As IPoint)
        Sub QueryPoint(ByVal extension As esriSegmentExtension, ByVal DistanceAlongCurve As Double, ByVal asRatio As Boolean, ByVal outPoint As IPoint)
        Sub QueryPointAndDistance(ByVal extension As esriSegmentExtension, ByVal inPoint As IPoint, ByVal asRatio As Boolean, ByVal outPoint As IPoint, ByRef DistanceAlongCurve As Double, ByRef distanceFromCurve As Double, ByRef bRightSide As Boolean)
        Sub ReverseOrientation()
        ReadOnly Property ToPoint As IPoint
    End Interface

    Public Interface IEnvelope
        Inherits IGeometry
    End Interface

    Public Interface IGeographicCoordinateSystem
        Inherits ISpatialReference
    End Interface

    Public Interface IGeometry
        ReadOnly Property Envelope As IEnvelope
        Sub Project(ByVal newReferenceSystem As ISpatialReference)
    End Interface

    Public Interface IGeometryCollection
        ReadOnly Property Geometry(ByVal Index As Integer) As IGeometry
        ReadOnly Property GeometryCount As Integer
    End Interface

    Public Interface ILinearUnit
        ReadOnly Property MetersPerUnit As Double
    End Interface

    Public Interface IPoint
        Inherits IGeometry
        Property X As Double
        Property Y As Double
    End Interface

    Public Interface IPointCollection
        Sub AddPoint(ByVal inPoint As IPoint, Optional ByRef before As Object = Nothing, Optional ByRef after As Object = Nothing)
    End Interface

    Public Interface IPolygon
        Inherits IPolycurve
    End Interface

    Public Interface IPolyline
        Inherits IPolycurve
    End Interface

    Public Interface IProjectedCoordinateSystem
        Inherits ISpatialReference
        ReadOnly Property CoordinateUnit As ILinearUnit
    End Interface

    Public Interface IRelationalOperator
        Function Contains(ByVal other As IGeometry) As Boolean
        Function Disjoint(ByVal other As IGeometry) As Boolean
    End Interface

    Public Interface ISpatialReference
        ReadOnly Property Name As String
        Sub SetFalseOriginAndUnits(ByVal falseX As Double, ByVal falseY As Double, ByVal xyUnits As Double)
    End Interface

    Public Interface ITopologicalOperator
        Function Buffer(ByVal distance As Double) As IGeometry
        Function Intersect(ByVal other As IGeometry, ByVal resultDimension As esriGeometryDimension) As IGeometry
        Property IsKnownSimple As Boolean
        Sub Simplify()
    End Interface

    Public Interface ITopologicalOperator2
        Inherits ITopologicalOperator
    End Interface

    <ComImport(), Guid("fd458254-3f6a-5053-a1a8-ead77ae5344b"), CoClass(GetType(MultipointClass))>
    Public Interface Multipoint
        Inherits IMultipoint
    End Interface

    <ComImport(), Guid("64f6e5ee-b3b5-53b5-98fb-5580c20ffbb5"), CoClass(GetType(PointClass))>
    Public Interface Point
        Inherits IPoint
    End Interface

    <ComImport(), Guid("aab60710-b511-52dc-827f-69e16fbf42a6"), CoClass(GetType(SpatialReferenceEnvironmentClass))>
    Public Interface SpatialReferenceEnvironment
        Inherits ISpatialReferenceFactory
    End Interface

    Public Enum esriGeometryDimension
        esriGeometry1Dimension = 2
    End Enum

    Public Enum esriGeometryType
        esriGeometryPoint = 1
        esriGeometryMultipoint = 2
        esriGeometryPolygon = 4
        esriGeometryPolyline = 3
    End Enum

    Public Enum esriSRGeoCSType
        esriSRGeoCS_NAD1983 = 4269
    End Enum

    Public Enum esriSegmentExtension
        esriNoExtension = 0
    End Enum

    Public Interface ISpatialReferenceFactory
        Function CreateGeographicCoordinateSystem(ByVal gcsType As Integer) As IGeographicCoordinateSystem
    End Interface

    Public Interface IPolycurve
        Inherits ICurve
    End Interface

    ''' <summary>
    ''' This stub's IMultipoint has no base interface, while in ArcObjects it inherits IGeometry, so
    ''' here a multipoint cannot be used as an IGeometry without a cast.
    ''' </summary>
    Public Interface IMultipoint
    End Interface

End Namespace

Namespace ESRI.ArcGIS.esriSystem

    <ComImport(), Guid("c9199062-3c7f-5419-9d78-14045ca79def"), CoClass(GetType(AoInitializeClass))>
    Public Interface AoInitialize
        Inherits IAoInitialize
    End Interface

    Public Interface IArray
        ReadOnly Property Element(ByVal index As Integer) As Object
    End Interface

    Public Interface ILatLonFormat
        Sub GetDMS(ByVal dec As Double, ByRef degrees As Integer, ByRef minutes As Integer, ByRef seconds As Double)
    End Interface

    Public Interface ISet
        ReadOnly Property Count As Integer
        Function [Next]() As Object
        Sub Reset()
    End Interface

    Public Interface IStatusBar
        Property Message(ByVal pane As Integer) As String
        ReadOnly Property ProgressBar As IStepProgressor
    End Interface

    Public Interface IStepProgressor
        Inherits IProgressor
        Property MaxRange As Integer
        Property MinRange As Integer
        Property Position As Integer
        Property StepValue As Integer
    End Interface

    Public Interface ITrackCancel
        Function [Continue]() As Boolean
    End Interface

    Public Interface IUID
        Property Value As Object
    End Interface

    Public Interface IVariantArray
        Sub Add(ByVal element As Object)
    End Interface

    <ComImport(), Guid("8ff0ede3-19f9-5969-bb8b-6d0e57169b87"), CoClass(GetType(UIDClass))>
    Public Interface UID
        Inherits IUID
    End Interface

    <ComImport(), Guid("3f5cfea7-93ef-59ba-a976-f1566364aed1"), CoClass(GetType(VarArrayClass))>
    Public Interface VarArray
        Inherits IVariantArray
    End Interface

    Public Enum esriLicenseProductCode
        esriLicenseProductCodeArcEditor = 50
        esriLicenseProductCodeArcInfo = 60
    End Enum

    Public Enum esriLicenseStatus
        esriLicenseAvailable = 10
        esriLicenseNotLicensed = 20
    End Enum

    Public Interface IAoInitialize
        Function IsProductCodeAvailable(ByVal ProductCode As esriLicenseProductCode) As esriLicenseStatus
    End Interface

    Public Interface IProgressor
        Sub [Step]()
        Property Message As String
        Sub Show()
        Sub Hide()
    End Interface

End Namespace

Namespace ESRI.ArcGIS.Display

    <ComImport(), Guid("f5487b60-cdca-5911-9c8a-f3d8f6ce9167"), CoClass(GetType(CancelTrackerClass))>
    Public Interface CancelTracker
        Inherits ITrackCancel
    End Interface

End Namespace

Namespace ESRI.ArcGIS.CatalogUI

    Public Interface ISpatialReferenceDialog2
        Function DoModalEdit(ByVal inSpatialReference As ISpatialReference, ByVal a2 As Boolean, ByVal a3 As Boolean, ByVal a4 As Boolean, ByVal a5 As Boolean, ByVal a6 As Boolean, ByVal a7 As Boolean, ByVal a8 As Boolean, ByVal hWnd As Integer) As ISpatialReference
    End Interface

    <ComImport(), Guid("08320252-cec5-569a-beca-b914bd75877a"), CoClass(GetType(SpatialReferenceDialogClass))>
    Public Interface SpatialReferenceDialog
        Inherits ISpatialReferenceDialog2
    End Interface

End Namespace

Namespace ESRI.ArcGIS.Editor

    Public Interface IEditor
        ReadOnly Property EditState As esriEditState
        Function FindExtension(ByVal extensionID As UID) As IExtension
        Sub StartEditing(ByVal workspace As IWorkspace)
        Sub StartOperation()
        Sub StopEditing(ByVal saveChanges As Boolean)
        Sub StopOperation(ByVal menuText As String)
    End Interface

    Public Enum esriEditState
        esriStateEditing = 1
        esriStateNotEditing = 0
    End Enum

End Namespace

Namespace ESRI.ArcGIS.DataSourcesGDB

    <ComImport(), Guid("b8335fcb-756b-5973-a35e-067ae1999dae"), CoClass(GetType(ScratchWorkspaceFactoryClass))>
    Public Interface ScratchWorkspaceFactory
        Inherits IScratchWorkspaceFactory
    End Interface

End Namespace

Namespace ESRI.ArcGIS.DataSourcesRaster

    Public Interface IPnt
        ReadOnly Property X As Double
    End Interface

    Public Interface IRasterProps
        ReadOnly Property MeanCellSize As IPnt
    End Interface

    Public Interface IRaster2
        ReadOnly Property RasterDataset As IRasterDataset
    End Interface

End Namespace

Namespace ESRI.ArcGIS.Geoprocessing

    <ComImport(), Guid("2e34e6fa-cd25-58da-b2c9-f8090659ecb3"), CoClass(GetType(GPUtilitiesClass))>
    Public Interface GPUtilities
        Inherits IGPUtilities2
    End Interface

    <ComImport(), Guid("2b531888-805d-59f7-8393-fe98fef5d313"), CoClass(GetType(GeoProcessorClass))>
    Public Interface GeoProcessor
        Inherits IGeoProcessor
    End Interface

    Public Interface IGPTool
    End Interface

    Public Interface IGPUtilities2
        Sub CleanupEditSession(ByVal abort As Boolean)
        Sub SetupEditSession(ByVal pTable As IClass)
    End Interface

    Public Interface IGeoProcessorResult
        Function GetMessage(ByVal Index As Integer) As String
        ReadOnly Property MaxSeverity As Integer
        ReadOnly Property MessageCount As Integer
    End Interface

    Public Enum esriGPMessageSeverity
        esriGPMessageSeverityError = 2
    End Enum

    Public Interface IGeoProcessor
        Function Execute(ByVal Name As String, ByVal parameters As IVariantArray, ByVal TrackCancel As ITrackCancel) As IGeoProcessorResult
    End Interface

End Namespace

Namespace ESRI.ArcGIS.SpatialAnalyst

    Public Interface IConditionalOp
        Function SetNull(ByVal conditionalRaster As IGeoDataset, ByVal falseRaster As IGeoDataset) As IGeoDataset
    End Interface

    Public Interface IDistanceOp
        Function CostPathAsPolyline(ByVal sourcePoints As IPointCollection, ByVal distance As IGeoDataset, ByVal backlink As IGeoDataset) As IGeometryCollection
    End Interface

    Public Interface IExtractionOp
        Function Polygon(ByVal inRaster As IGeoDataset, ByVal inPolygon As IPolygon, ByVal selectInside As Boolean) As IGeoDataset
    End Interface

    Public Interface IHydrologyOp
        Function FlowLength(ByVal directionRaster As IGeoDataset, ByVal downstream As Boolean, Optional ByRef weightRaster As Object = Nothing) As IGeoDataset
    End Interface

    Public Interface ILogicalOp
        Function LessThanEqual(ByVal inRaster1 As IGeoDataset, ByVal inRaster2 As IGeoDataset) As IGeoDataset
        Function NotEqual(ByVal inRaster1 As IGeoDataset, ByVal inRaster2 As IGeoDataset) As IGeoDataset
    End Interface

    Public Interface IRasterMakerOp
        Function MakeConstant(ByVal constantValue As Double, ByVal makeInteger As Boolean) As IGeoDataset
    End Interface

    Public Interface IZonalOp
        Function ZonalStatistics(ByVal zoneDataset As IGeoDataset, ByVal valueRaster As IGeoDataset, ByVal statisticsType As esriGeoAnalysisStatisticsEnum, ByVal ignoreNoData As Boolean) As IGeoDataset
        Function ZonalStatisticsAsTable(ByVal zoneDataset As IGeoDataset, ByVal valueRaster As IGeoDataset, ByVal ignoreNoData As Boolean) As ITable
    End Interface

    <ComImport(), Guid("520bb0b3-fec8-5cc9-af3b-30cace9e5c28"), CoClass(GetType(RasterConditionalOpClass))>
    Public Interface RasterConditionalOp
        Inherits IConditionalOp
    End Interface

    <ComImport(), Guid("a22384df-91cb-5440-ad68-0bba9dc9c4a5"), CoClass(GetType(RasterDistanceOpClass))>
    Public Interface RasterDistanceOp
        Inherits IDistanceOp
    End Interface

    <ComImport(), Guid("134e8089-d1ea-5865-8b6d-c7c98114a8c2"), CoClass(GetType(RasterExtractionOpClass))>
    Public Interface RasterExtractionOp
        Inherits IExtractionOp
    End Interface

    <ComImport(), Guid("f532a48b-e318-5cfe-bacd-022ba64e63df"), CoClass(GetType(RasterHydrologyOpClass))>
    Public Interface RasterHydrologyOp
        Inherits IHydrologyOp
    End Interface

    <ComImport(), Guid("c23e699c-2a14-5a78-a615-17d006b0e19f"), CoClass(GetType(RasterMakerOpClass))>
    Public Interface RasterMakerOp
        Inherits IRasterMakerOp
    End Interface

    <ComImport(), Guid("b915618c-8fcb-5615-8028-807dfc24d989"), CoClass(GetType(RasterMathOpsClass))>
    Public Interface RasterMathOps
        Inherits IMathOp
    End Interface

    <ComImport(), Guid("b739d208-a8d2-527e-9d2b-db5844d87def"), CoClass(GetType(RasterZonalOpClass))>
    Public Interface RasterZonalOp
        Inherits IZonalOp
    End Interface

    Public Interface IMathOp
    End Interface

End Namespace

Namespace ESRI.ArcGIS.GeoAnalyst

    Public Interface IConversionOp
        Function RasterDataToPointFeatureData(ByVal inDataset As IGeoDataset, ByVal outWorkspace As IWorkspace, ByVal outName As String) As IGeoDataset
        Function ToRasterDataset(ByVal inDataset As IGeoDataset, ByVal format As String, ByVal outWorkspace As IWorkspace, ByVal outName As String) As IRasterDataset
    End Interface

    Public Interface IRasterAnalysisEnvironment
        Property Mask As IGeoDataset
        Property OutWorkspace As IWorkspace
        Sub Reset()
        Sub SetAsNewDefaultEnvironment()
        Sub SetCellSize(ByVal envType As esriRasterEnvSettingEnum, Optional ByRef cellSizeProvider As Object = Nothing)
        Sub SetExtent(ByVal envType As esriRasterEnvSettingEnum, Optional ByRef extentProvider As Object = Nothing, Optional ByRef snapRasterData As Object = Nothing)
    End Interface

    Public Interface IRasterConvertHelper
        Function ToRaster1(ByVal pIn1 As IGeoDataset, ByVal rasterFormat As String, ByVal rasterEnv As IRasterAnalysisEnvironment) As IRaster
        Function ToShapefile(ByVal inputRaster As IGeoDataset, ByVal geomType As esriGeometryType, ByVal environment As IRasterAnalysisEnvironment) As IFeatureClass
    End Interface

    <ComImport(), Guid("5d0c7cd4-8a1e-5b63-9d2e-41c6f0e7a911"), CoClass(GetType(RasterAnalysisClass))>
    Public Interface RasterAnalysis
        Inherits IRasterAnalysisEnvironment
    End Interface

    <ComImport(), Guid("a26b0204-f292-5549-ac05-9d3dcbd3eef3"), CoClass(GetType(RasterConversionOpClass))>
    Public Interface RasterConversionOp
        Inherits IConversionOp
    End Interface

    <ComImport(), Guid("40fb5c50-a243-5aca-873c-6c58b751c2bc"), CoClass(GetType(RasterConvertHelperClass))>
    Public Interface RasterConvertHelper
        Inherits IRasterConvertHelper
    End Interface

    Public Enum esriGeoAnalysisStatisticsEnum
        esriGeoAnalysisStatsMaximum = 2
        esriGeoAnalysisStatsMinimum = 4
        esriGeoAnalysisStatsMinority = 6
    End Enum

    Public Enum esriRasterEnvSettingEnum
        esriRasterEnvValue = 2
    End Enum

End Namespace

