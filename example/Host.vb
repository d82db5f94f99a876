Imports ESRI.ArcGIS.SystemUI

''' <summary>
''' ArcMap's part: finds the extension's classes by ProgID, builds the toolbars and menus from
''' their definitions, and creates each command once with OnCreate(app).
''' </summary>
Public Class Host

    ''' <summary>One entry of a toolbar or menu: a command, or a menu with its own entries.</summary>
    Public Class Entry
        Public ID As String
        Public Group As Boolean
        Public Command As ICommand
        Public Menu As IMenuDef
        Public Items As New List(Of Entry)
        Public ReadOnly Property Caption() As String
            Get
                If Menu IsNot Nothing Then Return Menu.Caption
                Return Command.Caption
            End Get
        End Property
    End Class

    Private Class ItemDef
        Implements IItemDef
        Public Property ID() As String Implements IItemDef.ID
        Public Property Group() As Boolean Implements IItemDef.Group
    End Class

    Public ReadOnly App As New ESRI.ArcGIS.Framework.Application
    Private ReadOnly m_types As New Dictionary(Of String, Type)(StringComparer.OrdinalIgnoreCase)
    Private ReadOnly m_objects As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)

    ''' <summary>The document's focus map.</summary>
    Public ReadOnly Property Map() As ESRI.ArcGIS.Carto.IMap
        Get
            Return CType(App.Document, ESRI.ArcGIS.ArcMapUI.IMxDocument).FocusMap
        End Get
    End Property

    ''' <summary>Starts ArcMap's part: the extensions loaded, the extension's classes found.</summary>
    Public Sub New()
        Dim extension = GetType(QuareVik.ToolBar).Assembly
        ApFramework9.ApProgWorkMgr.Load(App, IO.Path.Combine(IO.Path.GetDirectoryName(extension.Location), "BrinoDor.xml"))
        App.AddExtension("ApUniqueIDMgrExt.UniqueIDMgr", New ApUniqueIDMgrExt.UniqueIDMgr)
        For Each t As Type In extension.GetExportedTypes()
            If t.IsAbstract OrElse t.GetConstructor(Type.EmptyTypes) Is Nothing Then Continue For
            Dim progId = CType(Attribute.GetCustomAttribute(t, GetType(Runtime.InteropServices.ProgIdAttribute)), Runtime.InteropServices.ProgIdAttribute)
            m_types(If(progId Is Nothing, t.FullName, progId.Value)) = t
        Next
    End Sub

    ''' <summary>The object of a ProgID, created once (commands and dockable windows get OnCreate(app)); Nothing when no class has it.</summary>
    Public Function GetObject(ByVal progId As String) As Object
        If m_objects.ContainsKey(progId) Then Return m_objects(progId)
        If Not m_types.ContainsKey(progId) Then Return Nothing
        Dim o = Activator.CreateInstance(m_types(progId))
        m_objects(progId) = o
        If TypeOf o Is ICommand Then CType(o, ICommand).OnCreate(App)
        If TypeOf o Is ESRI.ArcGIS.Framework.IDockableWindowDef Then CType(o, ESRI.ArcGIS.Framework.IDockableWindowDef).OnCreate(App)
        Return o
    End Function

    ''' <summary>The entries of a toolbar or menu definition; unset positions and unknown IDs are skipped.</summary>
    Public Function BuildItems(ByVal def As Object) As List(Of Entry)
        Dim list As New List(Of Entry)
        For pos As Integer = 0 To def.ItemCount - 1
            Dim item As New ItemDef
            def.GetItemInfo(pos, item)
            If String.IsNullOrEmpty(item.ID) Then Continue For
            Dim o = GetObject(item.ID)
            Dim e As New Entry With {.ID = item.ID, .Group = item.Group}
            If TypeOf o Is IMenuDef Then
                e.Menu = o
                e.Items = BuildItems(o)
            ElseIf TypeOf o Is ICommand Then
                e.Command = o
            Else
                Continue For
            End If
            list.Add(e)
        Next
        Return list
    End Function

    ''' <summary>The toolbars ArcMap shows, by their definition classes.</summary>
    Public Function Toolbars() As List(Of IToolBarDef)
        Return Definitions(Of IToolBarDef)()
    End Function

    ''' <summary>The dockable windows ArcMap creates, by their definition classes.</summary>
    Public Function DockableWindows() As List(Of ESRI.ArcGIS.Framework.IDockableWindowDef)
        Return Definitions(Of ESRI.ArcGIS.Framework.IDockableWindowDef)()
    End Function

    ''' <summary>The objects of every class of the extension that implements TDef, by class name.</summary>
    Private Function Definitions(Of TDef)() As List(Of TDef)
        Return m_types.Values.Where(Function(c) GetType(TDef).IsAssignableFrom(c)).OrderBy(Function(c) c.Name).Select(Function(c) CType(GetObject(c.FullName), TDef)).ToList()
    End Function

    ''' <summary>File > New (no files) or File > Open of data files: a new map in focus, with the files as layers.</summary>
    Public Sub NewDocument(ByVal ParamArray paths As String())
        Dim doc = CType(App.Document, ESRI.ArcGIS.ArcMapUI.MxDocument)
        doc.FocusMap = New ESRI.ArcGIS.Carto.Map
        For Each path In paths
            AddData(path)
        Next
        doc.DocumentStarted(paths.Length > 0)
    End Sub

    ''' <summary>Like the Customize dialog: every command and menu class, by category.</summary>
    Public Function Categories() As SortedDictionary(Of String, List(Of Entry))
        Dim result As New SortedDictionary(Of String, List(Of Entry))
        For Each progId In m_types.Keys.OrderBy(Function(k) k)
            Dim o = GetObject(progId)
            Dim e As New Entry With {.ID = progId}
            Dim category As String
            If TypeOf o Is ICommand Then
                e.Command = o
                category = If(e.Command.Category, "")
            ElseIf TypeOf o Is IMenuDef Then
                e.Menu = o
                e.Items = BuildItems(o)
                category = "Menus"
            Else
                Continue For
            End If
            If Not result.ContainsKey(category) Then result(category) = New List(Of Entry)
            result(category).Add(e)
        Next
        Return result
    End Function

    ''' <summary>Add Data: an .asc grid, a .shp shapefile or a .dbf table becomes a layer of the map.</summary>
    Public Sub AddData(ByVal path As String)
        Try
            Select Case IO.Path.GetExtension(path).ToLowerInvariant()
                Case ".asc"
                    Dim layer As New ESRI.ArcGIS.Carto.RasterLayerClass
                    layer.CreateFromRaster(ESRI.ArcGIS.DataSourcesRaster.RasterDataset.LoadAscii(path).CreateDefaultRaster())
                    Map.AddLayer(layer)
                Case ".shp"
                    Dim layer As New ESRI.ArcGIS.Carto.FeatureLayer
                    layer.FeatureClass = ESRI.ArcGIS.DataSourcesFile.DataLoader.LoadShapefile(path)
                    Map.AddLayer(layer)
                Case ".dbf"
                    Dim table As New ESRI.ArcGIS.Carto.StandaloneTable(ESRI.ArcGIS.DataSourcesFile.DataLoader.LoadDbf(path))
                    CType(Map, ESRI.ArcGIS.Carto.Map).AddStandaloneTable(table)
                Case Else
                    MsgBox("Cannot add " & path & ": no layer of this kind.", MsgBoxStyle.Exclamation, "Add Data")
            End Select
        Catch ex As Exception
            MsgBox("Cannot add " & path & ": " & ex.Message, MsgBoxStyle.Exclamation, "Add Data")
        End Try
    End Sub

    ''' <summary>The attribute table of a layer or table (of a raster layer, its value attribute table), for the grid: OBJECTID, the fields, the shape type.</summary>
    Public Function Table(ByVal layer As ESRI.ArcGIS.Carto.ILayer) As Data.DataTable
        Dim source As ESRI.ArcGIS.Geodatabase.ITable
        If TypeOf layer Is ESRI.ArcGIS.Carto.IRasterLayer Then
            source = CType(CType(layer, ESRI.ArcGIS.Carto.IRasterLayer).Raster, ESRI.ArcGIS.Geodatabase.IRasterBandCollection).Item(0)
        ElseIf TypeOf layer Is ESRI.ArcGIS.Carto.IDisplayTable Then
            source = CType(layer, ESRI.ArcGIS.Carto.IDisplayTable).DisplayTable
        Else
            Return Nothing
        End If
        Dim shapeName As String = ""
        If TypeOf source Is ESRI.ArcGIS.Geodatabase.IFeatureClass Then
            shapeName = CType(source, ESRI.ArcGIS.Geodatabase.IFeatureClass).ShapeType.ToString().Replace("esriGeometry", "")
        End If
        Dim result As New Data.DataTable(layer.Name)
        For i As Integer = 0 To source.Fields.FieldCount - 1
            result.Columns.Add(source.Fields.Field(i).Name, GetType(Object))
        Next
        Dim cursor = source.Search(Nothing, False)
        Dim row = cursor.NextRow()
        While row IsNot Nothing
            Dim values(source.Fields.FieldCount - 1) As Object
            For i As Integer = 0 To values.Length - 1
                values(i) = row.Value(i)
                If TypeOf values(i) Is ESRI.ArcGIS.Geometry.IGeometry Then values(i) = shapeName
            Next
            result.Rows.Add(values)
            row = cursor.NextRow()
        End While
        Return result
    End Function

End Class
