Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Framework

''' <summary>
''' The other half of the River Profile dockable window: the ArcMap objects it follows and the
''' handlers of their document and active-view events.
''' </summary>
Partial Class RiverProfileWin

    Private m_app As IApplication
    Private m_mxDoc As IMxDocument
    ''' <summary>
    ''' The document whose NewDocument, OpenDocument and MapsChanged events are sunk.
    ''' </summary>
    Private m_mxDocument As IDocumentEvents_Event
    ''' <summary>
    ''' The focus map whose SelectionChanged event is sunk.
    ''' </summary>
    Private m_map As IActiveViewEvents_Event
    ''' <summary>
    ''' The page layout whose FocusMapChanged event is sunk.
    ''' </summary>
    Private m_pageLayout As IActiveViewEvents_Event
    Private m_dockWinForm As frmProfileWin

    ''' <summary>
    ''' OnCreate stores the document, map and layout before calling this, so the five events are
    ''' hooked here at once; OnNewOpenDoc and OnMapsChanged hook again only when those change.
    ''' </summary>
    Private Sub SetupEvents()
        AddHandler m_mxDocument.NewDocument, AddressOf DNewDocE
        AddHandler m_mxDocument.OpenDocument, AddressOf DOpenDocE
        AddHandler m_mxDocument.MapsChanged, AddressOf DMapsChangedE
        AddHandler m_map.SelectionChanged, AddressOf DSelChangedE
        AddHandler m_pageLayout.FocusMapChanged, AddressOf DFocusMapChangedE
    End Sub

    Private Sub DNewDocE()
        OnNewOpenDoc()
    End Sub

    Private Sub DOpenDocE()
        OnNewOpenDoc()
    End Sub

    Private Sub DMapsChangedE()
        OnMapsChanged()
    End Sub

    ''' <summary>
    ''' A new focus map is followed like a change of the maps.
    ''' </summary>
    Private Sub DFocusMapChangedE()
        OnMapsChanged()
    End Sub

    Private Sub DSelChangedE()
        OnSelectionChanged()
    End Sub

End Class
