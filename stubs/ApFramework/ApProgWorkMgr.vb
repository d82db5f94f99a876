' Stand-in for ApFramework9.ApProgWorkMgr (the Ap framework's work manager, an ArcMap extension):
' reads the config XML file, maps key ids to key strings, shows the layer dialog and gives the
' document, the focus map and the utility object.
'
' The config file (BrinoDor.xml in the extension's folder) is read in this layout: one ApFunction
' element per function, anywhere below the root; a function's parameters are Param elements; the
' nodes that GetFunctionParamNode selects are other child elements of the function.
'
'   <ApFunctions>
'     <ApFunction Name="BasinCentroid">
'       <Param Name="HelpTopic">Basin Centroid</Param>
'     </ApFunction>
'     <ApFunction Name="HMSModel">
'       <Param Name="HMSVersion">3.2.0</Param>
'     </ApFunction>
'     <ApFunction Name="TerrainPrepro">
'       <PreproMethods>
'         <Method Label="Fill Sinks" Tool="Fill"/>
'       </PreproMethods>
'     </ApFunction>
'     <ApFunction Name="WshParams">
'       <ApFields TagName="ApFields">
'         <ApField TagName="BASINSLOPE" APLAYER="Slope" COMPMETHOD="MEAN"/>
'       </ApFields>
'     </ApFunction>
'     <ApFunction Name="DataManagementMainView">
'       <ApLayers TagName="CONTROLLAYERS">
'         <ApLayer TagName="Subbasin"/>
'       </ApLayers>
'     </ApFunction>
'   </ApFunctions>
Imports System.IO
Imports System.Xml
Imports System.Windows.Forms
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Geodatabase

Namespace ApFramework9

    Partial Public Class ApProgWorkMgr
        Implements IExtension

        ''' <summary>The ProgID under which the manager is registered with the application.</summary>
        Private Const ProgId As String = "ApFramework9.ApProgWorkMgr"

        Private ReadOnly m_app As IApplication
        Private ReadOnly m_configFile As String
        Private ReadOnly m_utils As New ApUtilsGen
        ''' <summary>The layer or table bound to each tag by the last dialog that had the tag.</summary>
        Private ReadOnly m_bindings As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)

        Private Sub New(ByVal app As IApplication, ByVal configFile As String)
            m_app = app
            m_configFile = configFile
        End Sub

        ''' <summary>
        ''' Creates the manager for the application, reading its config from configFile (the full
        ''' path of BrinoDor.xml), and registers it so that FindExtensionByCLSID with the UID value
        ''' "ApFramework9.ApProgWorkMgr" finds it. Call once when the application starts.
        ''' </summary>
        Public Shared Function Load(ByVal app As IApplication, ByVal configFile As String) As ApProgWorkMgr
            Dim manager As New ApProgWorkMgr(app, configFile)
            CType(app, ESRI.ArcGIS.Framework.Application).AddExtension(ProgId, manager)
            Return manager
        End Function

#Region "Config"

        ''' <summary>
        ''' The key string of a key id: the dialog collection keys (101 title, 136 help file, 102 help
        ''' topic, 105 mode, 103 map name, 132 config) and the param name of help topics (102).
        ''' </summary>
        Public Function GetResString(ByVal id As ApKeyConstants) As String
            Select Case CInt(id)
                Case 101 : Return "Title"
                Case 136 : Return "HelpFile"
                Case 102 : Return "HelpTopic"
                Case 105 : Return "Mode"
                Case 103 : Return "MapName"
                Case 132 : Return "ConfigFile"
                Case Else : Return CStr(CInt(id))
            End Select
        End Function

        ''' <summary>The value of param paramName of function functionName in the config, or defaultValue.</summary>
        Public Function GetFunctionParam(ByVal cfg As String, ByVal functionName As String, ByVal paramName As String, Optional ByVal defaultValue As String = "") As String
            Dim fn As XmlNode = FindFunction(cfg, functionName)
            If fn Is Nothing Then Return defaultValue
            For Each child As XmlNode In fn.ChildNodes
                If child.NodeType = XmlNodeType.Element AndAlso child.Name = "Param" AndAlso _
                   String.Equals(AttributeText(child, "Name"), paramName, StringComparison.OrdinalIgnoreCase) Then
                    Return child.InnerText.Trim()
                End If
            Next
            Return defaultValue
        End Function

        ''' <summary>The node that xpath selects below function functionName in the config, or Nothing.</summary>
        Public Function GetFunctionParamNode(ByVal cfg As String, ByVal functionName As String, ByVal xpath As String, Optional ByVal defaultValue As String = "") As MSXML2.IXMLDOMNode
            Dim fn As XmlNode = FindFunction(cfg, functionName)
            If fn Is Nothing Then Return Nothing
            Dim node As XmlNode = fn.SelectSingleNode(xpath)
            If node Is Nothing Then Return Nothing
            Return New MSXML2.IXMLDOMNode(node)
        End Function

        ''' <summary>
        ''' ApFields from the ApField children of node: the tag from attribute TagName (else the
        ''' first attribute), every attribute kept in GetAdditionalParams.
        ''' </summary>
        Public Function GetApFields(ByVal node As MSXML2.IXMLDOMNode) As ApFields
            Dim fields As New ApFields
            If node Is Nothing Then Return fields
            For Each child As XmlNode In node.Node.ChildNodes
                If child.NodeType <> XmlNodeType.Element OrElse child.Attributes.Count = 0 Then Continue For
                Dim tag As String = AttributeText(child, "TagName")
                If tag = "" Then tag = child.Attributes(0).Value
                Dim field As ApField = fields.Create(tag, ApFieldMustExist.CreateIfNotExist, esriFieldType.esriFieldTypeDouble)
                For Each attr As XmlAttribute In child.Attributes
                    field.GetAdditionalParams().Add(attr.Value, attr.Name)
                Next
                fields.Add(field, field.TagName)
            Next
            Return fields
        End Function

        ''' <summary>ApLayers from the ApLayer children of node, each tagged by its attribute keyAttr.</summary>
        Public Function GetApLayers(ByVal node As MSXML2.IXMLDOMNode, ByVal keyAttr As String) As ApLayers
            Dim layers As New ApLayers
            If node Is Nothing Then Return layers
            For Each child As XmlNode In node.Node.ChildNodes
                If child.NodeType <> XmlNodeType.Element Then Continue For
                Dim tag As String = AttributeText(child, keyAttr)
                If tag = "" Then Continue For
                Dim layer As ApLayer = layers.Create(tag, True)
                layers.Add(layer, layer.TagName)
            Next
            Return layers
        End Function

        ''' <summary>The config file that cfg names: a path, a file name in the config's folder, or the config itself.</summary>
        Private Function ConfigPath(ByVal cfg As String) As String
            If cfg IsNot Nothing AndAlso cfg.Trim() <> "" Then
                Dim candidate As String = cfg.Trim().Replace("\"c, Path.DirectorySeparatorChar)
                If File.Exists(candidate) Then Return candidate
                If m_configFile IsNot Nothing Then
                    candidate = Path.Combine(Path.GetDirectoryName(m_configFile), Path.GetFileName(candidate))
                    If File.Exists(candidate) Then Return candidate
                End If
            End If
            Return m_configFile
        End Function

        ''' <summary>
        ''' The coded values the config gives for a field name (Domains/Domain[@FieldName]/Code with
        ''' Value and Name), or Nothing.
        ''' </summary>
        Friend Function ConfigDomain(ByVal fieldName As String) As CodedValueDomain
            If m_configFile Is Nothing OrElse Not File.Exists(m_configFile) Then Return Nothing
            Dim doc As New XmlDocument
            doc.Load(m_configFile)
            For Each node As XmlNode In doc.GetElementsByTagName("Domain")
                If Not String.Equals(AttributeText(node, "FieldName"), fieldName, StringComparison.OrdinalIgnoreCase) Then Continue For
                Dim domain As New CodedValueDomain
                For Each code As XmlNode In node.ChildNodes
                    If code.NodeType = XmlNodeType.Element Then domain.AddCode(AttributeText(code, "Value"), AttributeText(code, "Name"))
                Next
                Return domain
            Next
            Return Nothing
        End Function

        Private Function FindFunction(ByVal cfg As String, ByVal functionName As String) As XmlNode
            Dim configFile As String = ConfigPath(cfg)
            If configFile Is Nothing OrElse Not File.Exists(configFile) Then Return Nothing
            Dim doc As New XmlDocument
            doc.Load(configFile)
            For Each fn As XmlNode In doc.GetElementsByTagName("ApFunction")
                If String.Equals(AttributeText(fn, "Name"), functionName, StringComparison.OrdinalIgnoreCase) Then Return fn
            Next
            Return Nothing
        End Function

        Private Shared Function AttributeText(ByVal node As XmlNode, ByVal name As String) As String
            If node.Attributes Is Nothing OrElse name Is Nothing Then Return ""
            For Each attr As XmlAttribute In node.Attributes
                If String.Equals(attr.Name, name, StringComparison.OrdinalIgnoreCase) Then Return attr.Value
            Next
            Return ""
        End Function

#End Region

#Region "Document"

        Public ReadOnly Property pMxDoc As IMxDocument
            Get
                Return TryCast(m_app.Document, IMxDocument)
            End Get
        End Property

        Public ReadOnly Property pMap As IMap
            Get
                Dim doc As IMxDocument = pMxDoc
                If doc Is Nothing Then Return Nothing
                Return doc.FocusMap
            End Get
        End Property

        Public ReadOnly Property pUtils As ApUtilsGen
            Get
                Return m_utils
            End Get
        End Property

        ''' <summary>The debug level: 0, no intermediate layers.</summary>
        Public ReadOnly Property iProgDebug As Integer
            Get
                Return 0
            End Get
        End Property

        ''' <summary>The value of the dialog's mode flag.</summary>
        Public ReadOnly Property Form_Default_Reserved As Integer
            Get
                Return 1
            End Get
        End Property

        ''' <summary>The name of the map (data frame).</summary>
        Public Function GetElementName(ByVal map As IMap) As String
            If map Is Nothing Then Return ""
            Return map.Name
        End Function

        ''' <summary>
        ''' The work folder of the map: the folder of the first layer's dataset, or the current
        ''' directory; without a trailing separator.
        ''' </summary>
        Public Function GetRasterLocation(ByVal cfg As String, ByVal mapName As String) As String
            Dim map As IMap = pMap
            If map IsNot Nothing Then
                For i As Integer = 0 To map.LayerCount - 1
                    Dim folder As String = LayerFolder(map.Layer(i))
                    If folder <> "" Then Return folder
                Next
            End If
            Return TrimSeparator(Directory.GetCurrentDirectory())
        End Function

        ''' <summary>The workspace folder of the layer's dataset, or "".</summary>
        Friend Shared Function LayerFolder(ByVal layer As Object) As String
            Dim ds As IDataset = LayerDataset(layer)
            If ds Is Nothing Then Return ""
            Dim ws As IWorkspace = ds.Workspace
            If ws Is Nothing OrElse ws.PathName Is Nothing OrElse ws.PathName = "" Then Return ""
            Return TrimSeparator(ws.PathName)
        End Function

        ''' <summary>The dataset behind a feature layer, raster layer or standalone table.</summary>
        Friend Shared Function LayerDataset(ByVal layer As Object) As IDataset
            If layer Is Nothing Then Return Nothing
            Dim shownTable As StandaloneTable = TryCast(layer, StandaloneTable)
            If shownTable IsNot Nothing Then Return TryCast(shownTable.Table, IDataset)
            Dim featureLayer As IFeatureLayer = TryCast(layer, IFeatureLayer)
            If featureLayer IsNot Nothing Then Return TryCast(featureLayer.FeatureClass, IDataset)
            Return TryCast(layer, IDataset)
        End Function

        Friend Shared Function TrimSeparator(ByVal folder As String) As String
            If folder.Length > 1 Then folder = folder.TrimEnd("\"c, "/"c)
            Return folder
        End Function

#End Region

#Region "Dialogs"

        ''' <summary>Shows text in a window with a read-only box, modal for vbModal.</summary>
        Public Sub ShowMsgBox(ByVal text As String, ByVal title As String, ByVal owner As Object, ByVal mode As VBRUN.FormShowConstants)
            Dim window As New TextWindow(title, text, 0)
            If mode = VBRUN.FormShowConstants.vbModal Then
                window.ShowDialog()
                window.Dispose()
            Else
                window.Show()
            End If
        End Sub

#End Region

    End Class

End Namespace
