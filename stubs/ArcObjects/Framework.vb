' Stand-in for ArcObjects (ESRI.ArcGIS.Framework, ESRI.ArcGIS.ArcMapUI): the ArcMap application
' object that the host hands to each command's OnCreate, with its document and focus map.
Namespace ESRI.ArcGIS.Framework

    Public Interface IDocument
    End Interface

    Public Interface IApplication
        ReadOnly Property Document() As IDocument
    End Interface

    ''' <summary>The running application: one document with one map.</summary>
    Public Class Application
        Implements IApplication

        Private m_document As New ESRI.ArcGIS.ArcMapUI.MxDocument

        Public ReadOnly Property Document() As IDocument Implements IApplication.Document
            Get
                Return m_document
            End Get
        End Property
    End Class

End Namespace

Namespace ESRI.ArcGIS.ArcMapUI

    Public Interface IMxDocument
        Inherits ESRI.ArcGIS.Framework.IDocument
        Property FocusMap() As ESRI.ArcGIS.Carto.IMap
    End Interface

    Public Class MxDocument
        Implements IMxDocument

        Private m_map As ESRI.ArcGIS.Carto.IMap = New ESRI.ArcGIS.Carto.Map

        Public Property FocusMap() As ESRI.ArcGIS.Carto.IMap Implements IMxDocument.FocusMap
            Get
                Return m_map
            End Get
            Set(ByVal value As ESRI.ArcGIS.Carto.IMap)
                m_map = value
            End Set
        End Property
    End Class

End Namespace

Namespace ESRI.ArcGIS.Carto

    Public Interface ILayer
        Property Name() As String
    End Interface

    Public Interface IMap
        Property Name() As String
        ReadOnly Property LayerCount() As Integer
        ReadOnly Property Layer(ByVal index As Integer) As ILayer
        Sub AddLayer(ByVal layer As ILayer)
    End Interface

    Public Class Map
        Implements IMap

        Private m_name As String = "Layers"
        Private m_layers As New List(Of ILayer)

        Public Property Name() As String Implements IMap.Name
            Get
                Return m_name
            End Get
            Set(ByVal value As String)
                m_name = value
            End Set
        End Property

        Public ReadOnly Property LayerCount() As Integer Implements IMap.LayerCount
            Get
                Return m_layers.Count
            End Get
        End Property

        Public ReadOnly Property Layer(ByVal index As Integer) As ILayer Implements IMap.Layer
            Get
                Return m_layers(index)
            End Get
        End Property

        Public Sub AddLayer(ByVal layer As ILayer) Implements IMap.AddLayer
            m_layers.Insert(0, layer)
        End Sub
    End Class

End Namespace
