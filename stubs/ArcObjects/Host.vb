' Stand-in for ArcObjects: the ArcMap host objects (ESRI.ArcGIS.Framework, ArcMapUI, Carto, Editor,
' esriSystem, Display): the application with its extensions, document, map, layers, status bar and
' progress bar, command bars, mouse cursor, the editor, UIDs, arrays, sets and the licence check.
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Display
Imports ESRI.ArcGIS.Editor

Namespace ESRI.ArcGIS.Framework

    ''' <summary>The ArcMap application: one document, a status bar, the editor and the extensions.</summary>
    Public Class Application
        Implements IApplication, IMxApplication

        Private Shared s_current As Application
        Private ReadOnly m_document As New MxDocument
        Private ReadOnly m_statusBar As New StatusBar
        Private ReadOnly m_extensions As New Dictionary(Of String, IExtension)(StringComparer.OrdinalIgnoreCase)
        Private ReadOnly m_editor As ESRI.ArcGIS.Editor.Editor

        Public Sub New()
            m_editor = New ESRI.ArcGIS.Editor.Editor(Me)
            m_extensions("esriEditor.Editor") = m_editor
            s_current = Me
        End Sub

        ''' <summary>Stand-in only: the application created last.</summary>
        Public Shared ReadOnly Property Current As Application
            Get
                Return s_current
            End Get
        End Property

        ''' <summary>Stand-in only: registers an extension under its ProgID, for FindExtensionByCLSID.</summary>
        Public Sub AddExtension(ByVal progId As String, ByVal ext As IExtension)
            m_extensions(progId) = ext
        End Sub

        Public ReadOnly Property Document As IDocument Implements IApplication.Document
            Get
                Return m_document
            End Get
        End Property

        ''' <summary>The extension registered under uid.Value, or Nothing.</summary>
        Public Function FindExtensionByCLSID(ByVal extensionCLSID As UID) As IExtension Implements IApplication.FindExtensionByCLSID
            Dim ext As IExtension = Nothing
            m_extensions.TryGetValue(CStr(extensionCLSID.Value), ext)
            Return ext
        End Function

        Public ReadOnly Property StatusBar As IStatusBar Implements IApplication.StatusBar
            Get
                Return m_statusBar
            End Get
        End Property

    End Class

    ''' <summary>AppRef: the running application; each member is the current application's.</summary>
    Public Class AppRefClass
        Implements IApplication

        Public ReadOnly Property Document As IDocument Implements IApplication.Document
            Get
                Return Application.Current.Document
            End Get
        End Property

        Public Function FindExtensionByCLSID(ByVal extensionCLSID As UID) As IExtension Implements IApplication.FindExtensionByCLSID
            Return Application.Current.FindExtensionByCLSID(extensionCLSID)
        End Function

        Public ReadOnly Property StatusBar As IStatusBar Implements IApplication.StatusBar
            Get
                Return Application.Current.StatusBar
            End Get
        End Property
    End Class

    Public Class StatusBar
        Implements IStatusBar

        Private ReadOnly m_messages As New Dictionary(Of Integer, String)
        Private ReadOnly m_progressBar As New StepProgressor

        Public Property Message(ByVal pane As Integer) As String Implements IStatusBar.Message
            Get
                Dim text As String = Nothing
                m_messages.TryGetValue(pane, text)
                Return If(text, "")
            End Get
            Set(ByVal value As String)
                m_messages(pane) = value
            End Set
        End Property

        Public ReadOnly Property ProgressBar As IStepProgressor Implements IStatusBar.ProgressBar
            Get
                Return m_progressBar
            End Get
        End Property

    End Class

    Public Class StepProgressor
        Implements IStepProgressor

        Public Property MaxRange As Integer = 100 Implements IStepProgressor.MaxRange
        Public Property MinRange As Integer Implements IStepProgressor.MinRange
        Public Property Position As Integer Implements IStepProgressor.Position
        Public Property StepValue As Integer = 1 Implements IStepProgressor.StepValue
        Public Property Message As String = "" Implements IProgressor.Message

        ''' <summary>Stand-in only: whether the progress bar is shown.</summary>
        Public ReadOnly Property Visible As Boolean
            Get
                Return m_visible
            End Get
        End Property
        Private m_visible As Boolean

        ''' <summary>Moves the position on by StepValue, not past MaxRange.</summary>
        Public Sub [Step]() Implements IProgressor.Step
            Position = Math.Min(MaxRange, Position + StepValue)
        End Sub

        Public Sub Show() Implements IProgressor.Show
            m_visible = True
        End Sub

        Public Sub Hide() Implements IProgressor.Hide
            m_visible = False
        End Sub

    End Class

    ''' <summary>The command bars: Find knows the commands of ArcMap that the extension runs.</summary>
    Public Class CommandBars
        Implements ICommandBars

        ''' <summary>The ArcMap commands there are (their UID values).</summary>
        Private Shared ReadOnly s_commands As String() = {"esriGeoprocessingUI.GPCommandLineCmd"}

        ''' <summary>The command item of a UID (or UID value), or Nothing when ArcMap has no such command.</summary>
        Public Function Find(ByVal identifier As Object, Optional ByVal noRecurse As Boolean = False, Optional ByVal noCreate As Boolean = False) As ICommandItem Implements ICommandBars.Find
            Dim id As String = If(TypeOf identifier Is IUID, CStr(CType(identifier, IUID).Value), CStr(identifier))
            If s_commands.Contains(id, StringComparer.OrdinalIgnoreCase) Then Return New CommandItem(id)
            Return Nothing
        End Function

    End Class

    ''' <summary>An ArcMap command; the geoprocessing command line window has nothing to show here.</summary>
    Public Class CommandItem
        Implements ICommandItem

        Private ReadOnly m_id As String

        Public Sub New(ByVal id As String)
            m_id = id
        End Sub

        Public Sub Execute() Implements ICommandItem.Execute
        End Sub

    End Class

    ''' <summary>The mouse cursor: the hourglass is not shown.</summary>
    Public Class MouseCursorClass
        Implements MouseCursor
        Public Sub SetCursor(ByVal cursor As Object) Implements IMouseCursor.SetCursor
        End Sub
    End Class

End Namespace

Namespace ESRI.ArcGIS.ArcMapUI

    Public Class MxDocument
        Implements IMxDocument, IDocumentEvents_Event

        Private ReadOnly m_commandBars As New CommandBars

        Private m_focusMap As IMap = New Map
        Public Property PageLayout As IPageLayout = New PageLayout Implements IMxDocument.PageLayout

        ''' <summary>The map in focus; another map raises MapsChanged, then the layout's FocusMapChanged.</summary>
        Public Property FocusMap As IMap Implements IMxDocument.FocusMap
            Get
                Return m_focusMap
            End Get
            Set(ByVal value As IMap)
                If value Is m_focusMap Then Return
                m_focusMap = value
                RaiseEvent MapsChanged()
                If TypeOf PageLayout Is PageLayout Then CType(PageLayout, PageLayout).OnFocusMapChanged()
            End Set
        End Property

        ''' <summary>Stand-in only: ArcMap's File > New (opened False) or File > Open (True) is done; raises NewDocument or OpenDocument.</summary>
        Public Sub DocumentStarted(ByVal opened As Boolean)
            If opened Then RaiseEvent OpenDocument() Else RaiseEvent NewDocument()
        End Sub

        ''' <summary>The table of contents is the host's to draw; nothing to do here.</summary>
        Public Sub UpdateContents() Implements IMxDocument.UpdateContents
        End Sub

        Public ReadOnly Property CommandBars As ICommandBars Implements IDocument.CommandBars
            Get
                Return m_commandBars
            End Get
        End Property

        Public Event MapsChanged As IDocumentEvents_MapsChangedEventHandler Implements IDocumentEvents_Event.MapsChanged
        Public Event NewDocument As IDocumentEvents_NewDocumentEventHandler Implements IDocumentEvents_Event.NewDocument
        Public Event OpenDocument As IDocumentEvents_OpenDocumentEventHandler Implements IDocumentEvents_Event.OpenDocument

    End Class

End Namespace

Namespace ESRI.ArcGIS.Carto

    ''' <summary>The map: layers (top first) and standalone tables.</summary>
    Public Class Map
        Implements IMap, IActiveView, IActiveViewEvents_Event

        Private ReadOnly m_layers As New List(Of ILayer)
        Private ReadOnly m_tables As New List(Of StandaloneTable)

        Public Property Name As String = "Layers" Implements IMap.Name

        ''' <summary>The coordinate system set, else that of the first layer added that has one.</summary>
        Public Property SpatialReference As ISpatialReference Implements IMap.SpatialReference
            Get
                If m_spatialReference IsNot Nothing Then Return m_spatialReference
                For i As Integer = m_layers.Count - 1 To 0 Step -1
                    Dim geo As IGeoDataset = If(TypeOf m_layers(i) Is IRasterLayer, TryCast(CType(m_layers(i), IRasterLayer).Raster, IGeoDataset), TryCast(TryCast(m_layers(i), IFeatureLayer)?.FeatureClass, IGeoDataset))
                    If geo IsNot Nothing AndAlso geo.SpatialReference IsNot Nothing Then Return geo.SpatialReference
                Next
                Return Nothing
            End Get
            Set(ByVal value As ISpatialReference)
                m_spatialReference = value
            End Set
        End Property
        Private m_spatialReference As ISpatialReference

        ''' <summary>Puts the layer on top; a feature layer tells this map when its selection changes.</summary>
        Public Sub AddLayer(ByVal Layer As ILayer) Implements IMap.AddLayer
            m_layers.Insert(0, Layer)
            If TypeOf Layer Is FeatureLayer Then CType(Layer, FeatureLayer).Map = Me
        End Sub

        ''' <summary>Raises SelectionChanged: the selection of a layer of this map was replaced.</summary>
        Friend Sub OnSelectionChanged()
            RaiseEvent SelectionChanged()
        End Sub

        ''' <summary>Stand-in only (ArcObjects' IMap.DeleteLayer): takes a layer off the map.</summary>
        Public Sub DeleteLayer(ByVal Layer As ILayer)
            m_layers.Remove(Layer)
        End Sub

        Public ReadOnly Property Layer(ByVal Index As Integer) As ILayer Implements IMap.Layer
            Get
                Return m_layers(Index)
            End Get
        End Property

        Public ReadOnly Property LayerCount As Integer Implements IMap.LayerCount
            Get
                Return m_layers.Count
            End Get
        End Property

        ''' <summary>Stand-in only (ArcObjects' IStandaloneTableCollection): adds a table to the map.</summary>
        Public Sub AddStandaloneTable(ByVal table As StandaloneTable)
            m_tables.Add(table)
        End Sub

        ''' <summary>Stand-in only: takes a table off the map.</summary>
        Public Sub RemoveStandaloneTable(ByVal table As StandaloneTable)
            m_tables.Remove(table)
        End Sub

        ''' <summary>Stand-in only: the number of standalone tables.</summary>
        Public ReadOnly Property StandaloneTableCount As Integer
            Get
                Return m_tables.Count
            End Get
        End Property

        ''' <summary>Stand-in only: a standalone table.</summary>
        Public ReadOnly Property StandaloneTable(ByVal Index As Integer) As StandaloneTable
            Get
                Return m_tables(Index)
            End Get
        End Property

        ''' <summary>Takes off the map the layers and tables of a dataset that was deleted.</summary>
        Friend Sub RemoveDataset(ByVal dataset As IDataset)
            m_layers.RemoveAll(Function(l) TypeOf l Is IFeatureLayer AndAlso CType(l, IFeatureLayer).FeatureClass Is dataset)
            m_layers.RemoveAll(Function(l) TypeOf l Is IRasterLayer AndAlso TryCast(CType(l, IRasterLayer).Raster, ESRI.ArcGIS.DataSourcesRaster.Raster)?.Dataset Is dataset)
            m_tables.RemoveAll(Function(t) t.Table Is dataset)
        End Sub

        ''' <summary>The host draws the map from its layers; nothing to redraw here.</summary>
        Public Sub Refresh() Implements IActiveView.Refresh
        End Sub

        Public Event FocusMapChanged As IActiveViewEvents_FocusMapChangedEventHandler Implements IActiveViewEvents_Event.FocusMapChanged
        Public Event SelectionChanged As IActiveViewEvents_SelectionChangedEventHandler Implements IActiveViewEvents_Event.SelectionChanged

    End Class

    Public Class PageLayout
        Implements IPageLayout, IActiveViewEvents_Event

        ''' <summary>Raises FocusMapChanged: the document's focus map is another map.</summary>
        Friend Sub OnFocusMapChanged()
            RaiseEvent FocusMapChanged()
        End Sub

        Public Event FocusMapChanged As IActiveViewEvents_FocusMapChangedEventHandler Implements IActiveViewEvents_Event.FocusMapChanged
        Public Event SelectionChanged As IActiveViewEvents_SelectionChangedEventHandler Implements IActiveViewEvents_Event.SelectionChanged
    End Class

    ''' <summary>A layer that draws a feature class; its selection is a selection set of the class.</summary>
    Public Class FeatureLayer
        Implements IGeoFeatureLayer, IFeatureSelection, IDisplayTable

        Private m_name As String
        Private m_featureClass As IFeatureClass
        Private m_selection As ISelectionSet

        ''' <summary>The map the layer was added to, told of selection changes.</summary>
        Friend Map As Map

        Public Property Name As String Implements ILayer.Name
            Get
                If m_name Is Nothing AndAlso m_featureClass IsNot Nothing Then Return CType(m_featureClass, IDataset).Name
                Return m_name
            End Get
            Set(ByVal value As String)
                m_name = value
            End Set
        End Property

        Public Property FeatureClass As IFeatureClass Implements IFeatureLayer.FeatureClass
            Get
                Return m_featureClass
            End Get
            Set(ByVal value As IFeatureClass)
                m_featureClass = value
                m_selection = Nothing
            End Set
        End Property

        ''' <summary>The selected features (an empty set when nothing is selected).</summary>
        Public Property SelectionSet As ISelectionSet Implements IFeatureSelection.SelectionSet
            Get
                If m_selection Is Nothing Then m_selection = New SelectionSet(CType(m_featureClass, ITable), New Integer() {})
                Return m_selection
            End Get
            Set(ByVal value As ISelectionSet)
                m_selection = value
                If Map IsNot Nothing Then Map.OnSelectionChanged()
            End Set
        End Property

        ''' <summary>Stand-in only: the feature class with the tables joined to the layer (Nothing: no join).</summary>
        Public Property JoinedTable As ITable

        ''' <summary>The feature class, or with a join the joined table.</summary>
        Public ReadOnly Property DisplayTable As ITable Implements IDisplayTable.DisplayTable
            Get
                If JoinedTable IsNot Nothing Then Return JoinedTable
                Return CType(m_featureClass, ITable)
            End Get
        End Property

    End Class

    ''' <summary>Stand-in only (ArcObjects' StandaloneTable): a table shown in the map, by name.</summary>
    Public Class StandaloneTable
        Implements ILayer, IDisplayTable

        Public Sub New(ByVal table As ITable)
            Me.Table = table
            Name = CType(table, IDataset).Name
        End Sub

        Public Property Name As String Implements ILayer.Name

        Public Property Table As ITable

        Public ReadOnly Property DisplayTable As ITable Implements IDisplayTable.DisplayTable
            Get
                Return Table
            End Get
        End Property

    End Class

    ''' <summary>Nobody cancels: Continue is always True.</summary>
    Public Class TrackCancelClass
        Implements TrackCancel
        Public Function [Continue]() As Boolean Implements ITrackCancel.Continue
            Return True
        End Function
    End Class

End Namespace

Namespace ESRI.ArcGIS.Display

    ''' <summary>Nobody cancels: Continue is always True.</summary>
    Public Class CancelTrackerClass
        Implements CancelTracker
        Public Function [Continue]() As Boolean Implements ITrackCancel.Continue
            Return True
        End Function
    End Class

End Namespace

Namespace ESRI.ArcGIS.Editor

    ''' <summary>
    ''' The editor: one edit session on one workspace at a time. StopEditing(False) throws away every
    ''' change made to the workspace's tables since StartEditing.
    ''' </summary>
    Public Class Editor
        Implements IEditor, IExtension

        Private ReadOnly m_app As ESRI.ArcGIS.Framework.Application
        Private m_workspace As Workspace
        Private m_inOperation As Boolean

        Public Sub New(ByVal app As ESRI.ArcGIS.Framework.Application)
            m_app = app
        End Sub

        Public ReadOnly Property EditState As esriEditState Implements IEditor.EditState
            Get
                Return If(m_workspace Is Nothing, esriEditState.esriStateNotEditing, esriEditState.esriStateEditing)
            End Get
        End Property

        ''' <summary>The extension registered with the application under extensionID.Value.</summary>
        Public Function FindExtension(ByVal extensionID As UID) As IExtension Implements IEditor.FindExtension
            Return m_app.FindExtensionByCLSID(extensionID)
        End Function

        Public Sub StartEditing(ByVal workspace As IWorkspace) Implements IEditor.StartEditing
            If m_workspace IsNot Nothing Then Throw New InvalidOperationException("The editor is already editing " & m_workspace.PathName & ".")
            m_workspace = CType(workspace, Workspace)
            m_workspace.StartEditing()
            m_inOperation = False
        End Sub

        Public Sub StartOperation() Implements IEditor.StartOperation
            If m_workspace Is Nothing Then Throw New InvalidOperationException("The editor is not editing.")
            m_inOperation = True
        End Sub

        Public Sub StopOperation(ByVal menuText As String) Implements IEditor.StopOperation
            m_inOperation = False
        End Sub

        Public Sub StopEditing(ByVal saveChanges As Boolean) Implements IEditor.StopEditing
            If m_workspace Is Nothing Then Throw New InvalidOperationException("The editor is not editing.")
            Dim ws As Workspace = m_workspace
            m_workspace = Nothing
            m_inOperation = False
            ws.StopEditing(saveChanges)
        End Sub

    End Class

End Namespace

Namespace ESRI.ArcGIS.esriSystem

    ''' <summary>There is no ArcGIS licence here: no product code is ever available.</summary>
    Public Class AoInitializeClass
        Implements AoInitialize
        Public Function IsProductCodeAvailable(ByVal ProductCode As esriLicenseProductCode) As esriLicenseStatus Implements IAoInitialize.IsProductCodeAvailable
            Return esriLicenseStatus.esriLicenseNotLicensed
        End Function
    End Class

    Public Class UIDClass
        Implements UID
        Public Property Value As Object Implements IUID.Value
    End Class

    Public Class VarArrayClass
        Implements VarArray

        Private ReadOnly m_items As New List(Of Object)

        Public Sub Add(ByVal element As Object) Implements IVariantArray.Add
            m_items.Add(element)
        End Sub

        ''' <summary>Stand-in only: the number of elements.</summary>
        Public ReadOnly Property Count As Integer
            Get
                Return m_items.Count
            End Get
        End Property

        ''' <summary>Stand-in only: an element.</summary>
        Public ReadOnly Property Element(ByVal index As Integer) As Object
            Get
                Return m_items(index)
            End Get
        End Property

    End Class

    Public Class ArrayClass
        Implements IArray

        Private ReadOnly m_items As New List(Of Object)

        ''' <summary>Stand-in only: adds an element.</summary>
        Public Sub Add(ByVal unk As Object)
            m_items.Add(unk)
        End Sub

        ''' <summary>Stand-in only: the number of elements.</summary>
        Public ReadOnly Property Count As Integer
            Get
                Return m_items.Count
            End Get
        End Property

        Public ReadOnly Property Element(ByVal index As Integer) As Object Implements IArray.Element
            Get
                Return m_items(index)
            End Get
        End Property

    End Class

    Public Class SetClass
        Implements ISet

        Private ReadOnly m_items As New List(Of Object)
        Private m_position As Integer

        ''' <summary>Stand-in only: adds an element.</summary>
        Public Sub Add(ByVal unk As Object)
            m_items.Add(unk)
        End Sub

        Public ReadOnly Property Count As Integer Implements ISet.Count
            Get
                Return m_items.Count
            End Get
        End Property

        ''' <summary>The next element, or Nothing after the last.</summary>
        Public Function [Next]() As Object Implements ISet.Next
            If m_position >= m_items.Count Then Return Nothing
            m_position += 1
            Return m_items(m_position - 1)
        End Function

        Public Sub Reset() Implements ISet.Reset
            m_position = 0
        End Sub

    End Class

    ''' <summary>Degrees, minutes and seconds of a decimal angle.</summary>
    Public Class LatLonFormatClass
        Implements ILatLonFormat
        Public Sub GetDMS(ByVal dec As Double, ByRef degrees As Integer, ByRef minutes As Integer, ByRef seconds As Double) Implements ILatLonFormat.GetDMS
            Dim a As Double = Math.Abs(dec)
            degrees = CInt(Math.Floor(a))
            Dim m As Double = (a - degrees) * 60
            minutes = CInt(Math.Floor(m))
            seconds = (m - minutes) * 60
            If dec < 0 Then degrees = -degrees
        End Sub
    End Class

End Namespace
