' Stand-in for ArcObjects: the ArcMap host objects (application, document, map, layers, status bar, editor, UID, arrays).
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
    Public Class MouseCursorClass
        Implements MouseCursor
        Public Sub SetCursor(ByVal cursor As Object) Implements IMouseCursor.SetCursor
            Throw New NotImplementedException()
        End Sub
    End Class
End Namespace

Namespace ESRI.ArcGIS.Carto
    Public Class RasterLayerClass
        Implements RasterLayer, IIdentify, IDataset
        Public Sub CreateFromRaster(ByVal raster As IRaster) Implements IRasterLayer.CreateFromRaster
            Throw New NotImplementedException()
        End Sub
        Public ReadOnly Property Raster As IRaster Implements IRasterLayer.Raster
            Get
                Throw New NotImplementedException()
            End Get
        End Property
        Public Function Identify(ByVal pGeom As IGeometry) As IArray Implements IIdentify.Identify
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
    End Class
End Namespace

Namespace ESRI.ArcGIS.Carto
    Public Class TrackCancelClass
        Implements TrackCancel
        Public Function [Continue]() As Boolean Implements ITrackCancel.Continue
            Throw New NotImplementedException()
        End Function
    End Class
End Namespace

Namespace ESRI.ArcGIS.esriSystem
    Public Class AoInitializeClass
        Implements AoInitialize
        Public Function IsProductCodeAvailable(ByVal ProductCode As esriLicenseProductCode) As esriLicenseStatus Implements IAoInitialize.IsProductCodeAvailable
            Throw New NotImplementedException()
        End Function
    End Class
End Namespace

Namespace ESRI.ArcGIS.esriSystem
    Public Class UIDClass
        Implements UID
        Public Property Value As Object Implements IUID.Value
            Get
                Throw New NotImplementedException()
            End Get
            Set(ByVal value As Object)
                Throw New NotImplementedException()
            End Set
        End Property
    End Class
End Namespace

Namespace ESRI.ArcGIS.esriSystem
    Public Class VarArrayClass
        Implements VarArray
        Public Sub Add(ByVal element As Object) Implements IVariantArray.Add
            Throw New NotImplementedException()
        End Sub
    End Class
End Namespace

Namespace ESRI.ArcGIS.Display
    Public Class CancelTrackerClass
        Implements CancelTracker
        Public Function [Continue]() As Boolean Implements ITrackCancel.Continue
            Throw New NotImplementedException()
        End Function
    End Class
End Namespace

Namespace ESRI.ArcGIS.Framework
    Public Class Application
        Implements IApplication, IMxApplication
        Public ReadOnly Property Document As IDocument Implements IApplication.Document
            Get
                Throw New NotImplementedException()
            End Get
        End Property
        Public Function FindExtensionByCLSID(ByVal extensionCLSID As UID) As IExtension Implements IApplication.FindExtensionByCLSID
            Throw New NotImplementedException()
        End Function
        Public ReadOnly Property StatusBar As IStatusBar Implements IApplication.StatusBar
            Get
                Throw New NotImplementedException()
            End Get
        End Property
    End Class
End Namespace

Namespace ESRI.ArcGIS.Framework
    Public Class StatusBar
        Implements IStatusBar
        Public Property Message(ByVal pane As Integer) As String Implements IStatusBar.Message
            Get
                Throw New NotImplementedException()
            End Get
            Set(ByVal value As String)
                Throw New NotImplementedException()
            End Set
        End Property
        Public ReadOnly Property ProgressBar As IStepProgressor Implements IStatusBar.ProgressBar
            Get
                Throw New NotImplementedException()
            End Get
        End Property
    End Class
End Namespace

Namespace ESRI.ArcGIS.Framework
    Public Class StepProgressor
        Implements IStepProgressor
        Public Property MaxRange As Integer Implements IStepProgressor.MaxRange
            Get
                Throw New NotImplementedException()
            End Get
            Set(ByVal value As Integer)
                Throw New NotImplementedException()
            End Set
        End Property
        Public Property MinRange As Integer Implements IStepProgressor.MinRange
            Get
                Throw New NotImplementedException()
            End Get
            Set(ByVal value As Integer)
                Throw New NotImplementedException()
            End Set
        End Property
        Public Property Position As Integer Implements IStepProgressor.Position
            Get
                Throw New NotImplementedException()
            End Get
            Set(ByVal value As Integer)
                Throw New NotImplementedException()
            End Set
        End Property
        Public Property StepValue As Integer Implements IStepProgressor.StepValue
            Get
                Throw New NotImplementedException()
            End Get
            Set(ByVal value As Integer)
                Throw New NotImplementedException()
            End Set
        End Property
        Public Sub [Step]() Implements IProgressor.Step
            Throw New NotImplementedException()
        End Sub
        Public Property Message As String Implements IProgressor.Message
            Get
                Throw New NotImplementedException()
            End Get
            Set(ByVal value As String)
                Throw New NotImplementedException()
            End Set
        End Property
        Public Sub Show() Implements IProgressor.Show
            Throw New NotImplementedException()
        End Sub
        Public Sub Hide() Implements IProgressor.Hide
            Throw New NotImplementedException()
        End Sub
    End Class
End Namespace

Namespace ESRI.ArcGIS.Framework
    Public Class CommandBars
        Implements ICommandBars
        Public Function Find(ByVal identifier As Object, Optional ByVal noRecurse As Boolean = False, Optional ByVal noCreate As Boolean = False) As ICommandItem Implements ICommandBars.Find
            Throw New NotImplementedException()
        End Function
    End Class
End Namespace

Namespace ESRI.ArcGIS.Framework
    Public Class CommandItem
        Implements ICommandItem
        Public Sub Execute() Implements ICommandItem.Execute
            Throw New NotImplementedException()
        End Sub
    End Class
End Namespace

Namespace ESRI.ArcGIS.ArcMapUI
    Public Class MxDocument
        Implements IMxDocument, IDocumentEvents_Event
        Public Property FocusMap As IMap Implements IMxDocument.FocusMap
            Get
                Throw New NotImplementedException()
            End Get
            Set(ByVal value As IMap)
                Throw New NotImplementedException()
            End Set
        End Property
        Public Property PageLayout As IPageLayout Implements IMxDocument.PageLayout
            Get
                Throw New NotImplementedException()
            End Get
            Set(ByVal value As IPageLayout)
                Throw New NotImplementedException()
            End Set
        End Property
        Public Sub UpdateContents() Implements IMxDocument.UpdateContents
            Throw New NotImplementedException()
        End Sub
        Public ReadOnly Property CommandBars As ICommandBars Implements IDocument.CommandBars
            Get
                Throw New NotImplementedException()
            End Get
        End Property
        Public Event MapsChanged As IDocumentEvents_MapsChangedEventHandler Implements IDocumentEvents_Event.MapsChanged
        Public Event NewDocument As IDocumentEvents_NewDocumentEventHandler Implements IDocumentEvents_Event.NewDocument
        Public Event OpenDocument As IDocumentEvents_OpenDocumentEventHandler Implements IDocumentEvents_Event.OpenDocument
    End Class
End Namespace

Namespace ESRI.ArcGIS.Carto
    Public Class Map
        Implements IMap, IActiveView, IActiveViewEvents_Event
        Public Sub AddLayer(ByVal Layer As ILayer) Implements IMap.AddLayer
            Throw New NotImplementedException()
        End Sub
        Public ReadOnly Property Layer(ByVal Index As Integer) As ILayer Implements IMap.Layer
            Get
                Throw New NotImplementedException()
            End Get
        End Property
        Public ReadOnly Property LayerCount As Integer Implements IMap.LayerCount
            Get
                Throw New NotImplementedException()
            End Get
        End Property
        Public Property Name As String Implements IMap.Name
            Get
                Throw New NotImplementedException()
            End Get
            Set(ByVal value As String)
                Throw New NotImplementedException()
            End Set
        End Property
        Public Sub Refresh() Implements IActiveView.Refresh
            Throw New NotImplementedException()
        End Sub
        Public Event FocusMapChanged As IActiveViewEvents_FocusMapChangedEventHandler Implements IActiveViewEvents_Event.FocusMapChanged
        Public Event SelectionChanged As IActiveViewEvents_SelectionChangedEventHandler Implements IActiveViewEvents_Event.SelectionChanged
    End Class
End Namespace

Namespace ESRI.ArcGIS.Carto
    Public Class PageLayout
        Implements IPageLayout, IActiveViewEvents_Event
        Public Event FocusMapChanged As IActiveViewEvents_FocusMapChangedEventHandler Implements IActiveViewEvents_Event.FocusMapChanged
        Public Event SelectionChanged As IActiveViewEvents_SelectionChangedEventHandler Implements IActiveViewEvents_Event.SelectionChanged
    End Class
End Namespace

Namespace ESRI.ArcGIS.Carto
    Public Class FeatureLayer
        Implements IGeoFeatureLayer, IFeatureSelection, IDisplayTable
        Public Property FeatureClass As IFeatureClass Implements IFeatureLayer.FeatureClass
            Get
                Throw New NotImplementedException()
            End Get
            Set(ByVal value As IFeatureClass)
                Throw New NotImplementedException()
            End Set
        End Property
        Public Property SelectionSet As ISelectionSet Implements IFeatureSelection.SelectionSet
            Get
                Throw New NotImplementedException()
            End Get
            Set(ByVal value As ISelectionSet)
                Throw New NotImplementedException()
            End Set
        End Property
        Public ReadOnly Property DisplayTable As ITable Implements IDisplayTable.DisplayTable
            Get
                Throw New NotImplementedException()
            End Get
        End Property
    End Class
End Namespace

Namespace ESRI.ArcGIS.Carto
    Public Class RasterIdentifyObj
        Implements IRasterIdentifyObj
        Public ReadOnly Property MapTip As String Implements IRasterIdentifyObj.MapTip
            Get
                Throw New NotImplementedException()
            End Get
        End Property
    End Class
End Namespace

Namespace ESRI.ArcGIS.Editor
    Public Class Editor
        Implements IEditor
        Public ReadOnly Property EditState As esriEditState Implements IEditor.EditState
            Get
                Throw New NotImplementedException()
            End Get
        End Property
        Public Function FindExtension(ByVal extensionID As UID) As IExtension Implements IEditor.FindExtension
            Throw New NotImplementedException()
        End Function
        Public Sub StartEditing(ByVal workspace As IWorkspace) Implements IEditor.StartEditing
            Throw New NotImplementedException()
        End Sub
        Public Sub StartOperation() Implements IEditor.StartOperation
            Throw New NotImplementedException()
        End Sub
        Public Sub StopEditing(ByVal saveChanges As Boolean) Implements IEditor.StopEditing
            Throw New NotImplementedException()
        End Sub
        Public Sub StopOperation(ByVal menuText As String) Implements IEditor.StopOperation
            Throw New NotImplementedException()
        End Sub
    End Class
End Namespace

Namespace ESRI.ArcGIS.esriSystem
    Public Class ArrayClass
        Implements IArray
        Public ReadOnly Property Element(ByVal index As Integer) As Object Implements IArray.Element
            Get
                Throw New NotImplementedException()
            End Get
        End Property
    End Class
End Namespace

Namespace ESRI.ArcGIS.esriSystem
    Public Class SetClass
        Implements ISet
        Public ReadOnly Property Count As Integer Implements ISet.Count
            Get
                Throw New NotImplementedException()
            End Get
        End Property
        Public Function [Next]() As Object Implements ISet.Next
            Throw New NotImplementedException()
        End Function
        Public Sub Reset() Implements ISet.Reset
            Throw New NotImplementedException()
        End Sub
    End Class
End Namespace
