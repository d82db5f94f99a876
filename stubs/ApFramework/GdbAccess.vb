' Part of the stand-in for the Ap framework library (ApFramework9): the few geodatabase and map
' operations the layer dialog and ApUtilsGen need from the ArcObjects stand-in (open a workspace,
' create, delete and open datasets, add fields, show a dataset in the map, list the map's tables).
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry

Namespace ApFramework9

    Friend Module GdbAccess

        ''' <summary>The workspace of the folder at path.</summary>
        Friend Function OpenWorkspace(ByVal path As String) As Workspace
            Return Workspace.Open(path)
        End Function

        ''' <summary>The dataset name in the workspace, or Nothing when there is none.</summary>
        Friend Function OpenDataset(ByVal ws As IWorkspace, ByVal name As String) As IDataset
            Dim stand As Workspace = TryCast(ws, Workspace)
            If stand Is Nothing Then Return Nothing
            Return stand.OpenDataset(name)
        End Function

        ''' <summary>Deletes the dataset name from the workspace (and its layers from the map) when it is there.</summary>
        Friend Sub DeleteDataset(ByVal ws As Workspace, ByVal name As String)
            If ws.OpenDataset(name) IsNot Nothing Then ws.DeleteDataset(name)
        End Sub

        ''' <summary>Adds a field of the type (and length, for text, and domain) to the feature class or table.</summary>
        Friend Sub AddField(ByVal table As ITable, ByVal name As String, ByVal type As esriFieldType, ByVal length As Integer, Optional ByVal domain As IDomain = Nothing)
            Dim field As New Field(name, type)
            If type = esriFieldType.esriFieldTypeString Then field.Length = length
            field.Domain = domain
            CType(table, TableBase).AddField(field)
        End Sub

        ''' <summary>Shows the feature class in the map as a new layer named name.</summary>
        Friend Function AddFeatureLayer(ByVal map As IMap, ByVal fc As IFeatureClass, ByVal name As String) As IFeatureLayer
            Dim layer As New FeatureLayer
            layer.FeatureClass = fc
            layer.Name = name
            If map IsNot Nothing Then map.AddLayer(layer)
            Return layer
        End Function

        ''' <summary>Shows the table in the map as a standalone table.</summary>
        Friend Function AddTable(ByVal map As IMap, ByVal table As ITable) As StandaloneTable
            Dim shown As New StandaloneTable(table)
            Dim standMap As Map = TryCast(map, Map)
            If standMap IsNot Nothing Then standMap.AddStandaloneTable(shown)
            Return shown
        End Function

        ''' <summary>The standalone tables of the map.</summary>
        Friend Function MapTables(ByVal map As IMap) As List(Of StandaloneTable)
            Dim tables As New List(Of StandaloneTable)
            Dim standMap As Map = TryCast(map, Map)
            If standMap Is Nothing Then Return tables
            For i As Integer = 0 To standMap.StandaloneTableCount - 1
                tables.Add(standMap.StandaloneTable(i))
            Next
            Return tables
        End Function

        ''' <summary>The table a row belongs to.</summary>
        Friend Function RowTable(ByVal row As IRow) As ITable
            Return CType(row, Row).Table
        End Function

    End Module

End Namespace
