Option Strict Off
Option Explicit On

Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Geodatabase

''' <summary>
''' Per-command settings: the tools category and the active HMS project.
''' </summary>
Public Class HMSConfig
    Public Const C_JUNCTION As String = "Junction"
    Public Const C_SINK As String = "Sink"
    Public Const C_SOURCE As String = "Source"

    Private m_projectID As Long = 999

    ''' <summary>
    ''' The project is the configured GenerateProject/ActiveProjectID, 999 when none is set.
    ''' </summary>
    Public Sub New(ByVal app As IApplication, Optional ByVal b As Boolean = True, Optional ByVal key As String = "hms")
        Dim progMgr As ApFramework9.ApProgWorkMgr = ApConfig.apProgMgr
        If progMgr Is Nothing Then Exit Sub
        Dim activeProjectID As String = progMgr.GetFunctionParam(ApConfig.configNodeName, "GenerateProject", "ActiveProjectID", "")
        If IsNumeric(activeProjectID) Then m_projectID = CLng(activeProjectID)
    End Sub

    Public ReadOnly Property ToolsCategory() As String
        Get
            Return "GARNEMEX-HMS"
        End Get
    End Property

    Public Property ProjectID() As Long
        Get
            Return m_projectID
        End Get
        Set(ByVal value As Long)
            m_projectID = value
        End Set
    End Property

    ''' <summary>
    ''' The tool's messages, one per line; never empty, because callers take "" for success.
    ''' </summary>
    Public Shared Function ReturnGPMessages(ByVal result As ESRI.ArcGIS.Geoprocessing.IGeoProcessorResult) As String
        Dim sMsg As String = ""
        If Not result Is Nothing Then
            For i As Integer = 0 To result.MessageCount - 1
                sMsg = sMsg & result.GetMessage(i) & vbCrLf
            Next
        End If
        If Trim(sMsg) = "" Then sMsg = "Geoprocessing failed."
        Return sMsg
    End Function

    ''' <summary>
    ''' The first feature layer of the map whose feature class has this alias or dataset name.
    ''' </summary>
    Public Shared Function ReturnFeatureLayerByDatabaseName(ByVal map As IMap, ByVal name As String) As IFeatureLayer
        For i As Integer = 0 To map.LayerCount - 1
            If TypeOf map.Layer(i) Is IFeatureLayer Then
                Dim pFeatureLayer As IFeatureLayer = map.Layer(i)
                If Not pFeatureLayer.FeatureClass Is Nothing Then
                    Dim pDataset As IDataset = pFeatureLayer.FeatureClass
                    If StrComp(pFeatureLayer.FeatureClass.AliasName, name, CompareMethod.Text) = 0 OrElse _
                       StrComp(pDataset.Name, name, CompareMethod.Text) = 0 Then
                        Return pFeatureLayer
                    End If
                End If
            End If
        Next
        Return Nothing
    End Function
End Class
