Imports System.Runtime.InteropServices
Imports ESRI.ArcGIS.SystemUI
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.CatalogUI
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.Geodatabase

<ComClass("3AEF329C-46F1-4252-B480-98D68B151126", _
   "3D379A2B-6D7E-40A7-A418-C9004731B08F", _
   "2D02C30D-6883-4078-A62B-256601D8AF4F")> _
Partial Public Class RiverProfileWin
    Implements ESRI.ArcGIS.Framework.IDockableWindowDef

#Region "Component Category Registration"
    ''' <summary>
    ''' Called when the assembly is registered for COM. Adding the class to the ArcMap dockable
    ''' window category is what lets the application find and create this window.
    ''' </summary>
    <ComRegisterFunction()> _
    <ComVisible(False)> _
    Public Shared Sub OnRegister(ByVal regKey As String)
        ESRI.ArcGIS.Utility.CATIDs.MxDockableWindows.Register(regKey)

    End Sub
    <ComUnregisterFunction()> _
    <ComVisible(False)> _
    Public Shared Sub OnUnRegister(ByVal regKey As String)
        ESRI.ArcGIS.Utility.CATIDs.MxDockableWindows.Unregister(regKey)
    End Sub

#End Region

#Region "IDockableWindowDef Members"
    ''' <summary>
    ''' COM needs a public constructor with no parameters. Setup waits for OnCreate, which receives
    ''' the hook.
    ''' </summary>
    Public Sub New()
    End Sub

    Public ReadOnly Property Caption() As String Implements _
            ESRI.ArcGIS.Framework.IDockableWindowDef.Caption
        Get
            Caption = "River Profile."
        End Get
    End Property

    ''' <summary>
    ''' Only valid after OnCreate has built the form. Reading Handle creates the form's window if it
    ''' does not exist yet.
    ''' </summary>
    Public ReadOnly Property ChildHWND() As Integer Implements _
            ESRI.ArcGIS.Framework.IDockableWindowDef.ChildHWND
        Get
            'Return the win fore's handle
            ChildHWND = m_dockWinForm.Handle.ToInt32
        End Get
    End Property

    Public ReadOnly Property Name() As String Implements ESRI.ArcGIS.Framework.IDockableWindowDef.Name
        Get

        End Get
    End Property

    Sub OnCreate(ByVal hook As Object) Implements ESRI.ArcGIS.Framework.IDockableWindowDef.OnCreate
        'Create a new instance of your WindowForm implementation
        m_dockWinForm = New frmProfileWin
        ' Any failure while hooking is swallowed, so the form stays in place without event
        ' tracking.
        Try
            ' Only an ArcMap application hook sets the document, map, layout and events. Any other
            ' hook leaves the window with just its form.
            If TypeOf hook Is ESRI.ArcGIS.ArcMapUI.IMxApplication Then
                'Get a reference to the hook object
                m_app = hook
                m_mxDoc = m_app.Document
                m_mxDocument = m_app.Document
                'Keep track of the current map
                m_map = m_mxDoc.FocusMap
                m_pageLayout = m_mxDoc.PageLayout
                'Setup the events handling
                SetupEvents()

            End If
        Catch ex As Exception
        End Try

    End Sub

    Sub OnDestroy() Implements ESRI.ArcGIS.Framework.IDockableWindowDef.OnDestroy

    End Sub

    Public ReadOnly Property UserData() As Object Implements ESRI.ArcGIS.Framework.IDockableWindowDef.UserData
        Get
            ' Hands out the form so code that holds the dockable window can reach its controls.
            UserData = m_dockWinForm
        End Get
    End Property

    ''' <summary>
    ''' Each handler is attached only when the tracked object has changed, and removed from the
    ''' object it replaces. Repeated calls therefore never sink the same event twice on one
    ''' document, map or layout.
    ''' </summary>
    Private Sub OnNewOpenDoc()
        'This procedure is called when the user either starts a new map or opens
        'an existing map.
        If Not m_mxDocument Is m_app.Document Then
            'Keep track of the active document
            RemoveHandler m_mxDocument.NewDocument, AddressOf DNewDocE
            RemoveHandler m_mxDocument.OpenDocument, AddressOf DOpenDocE
            RemoveHandler m_mxDocument.MapsChanged, AddressOf DMapsChangedE
            m_mxDocument = m_app.Document

            'Sink the new events
            AddHandler m_mxDocument.NewDocument, AddressOf DNewDocE
            AddHandler m_mxDocument.OpenDocument, AddressOf DOpenDocE
            AddHandler m_mxDocument.MapsChanged, AddressOf DMapsChangedE

        End If
        If Not m_map Is m_mxDoc.FocusMap Then
            'Keep track of the active map
            RemoveHandler m_map.SelectionChanged, AddressOf DSelChangedE
            m_map = m_mxDoc.FocusMap

            'Starting to listen for selection changed events on the new map
            AddHandler m_map.SelectionChanged, AddressOf DSelChangedE
        End If

        'Keep a reference to the PageLayout so that we can link the map edit events
        If Not m_pageLayout Is m_mxDoc.PageLayout Then
            RemoveHandler m_pageLayout.FocusMapChanged, AddressOf DFocusMapChangedE
            m_pageLayout = m_mxDoc.PageLayout

            'Setup focus map changed event
            AddHandler m_pageLayout.FocusMapChanged, AddressOf DFocusMapChangedE

        End If

        'Call the selection sub
        OnSelectionChanged()
    End Sub

    ''' <summary>
    ''' Runs when maps are added or removed. The identity check keeps one selection handler per map
    ''' instance.
    ''' </summary>
    Private Sub OnMapsChanged()
        If Not m_map Is m_mxDoc.FocusMap Then
            'Keep track of this map
            RemoveHandler m_map.SelectionChanged, AddressOf DSelChangedE
            m_map = m_mxDoc.FocusMap

            'Start listening for selection changed events
            AddHandler m_map.SelectionChanged, AddressOf DSelChangedE

        End If

        'Call the selection sub
        OnSelectionChanged()
    End Sub

    Private Sub OnSelectionChanged()

    End Sub

#End Region


End Class
