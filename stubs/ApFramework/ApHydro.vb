' Stand-in for ESRI.APWR.ApHydro (the Arc Hydro helper library): RasterHelper and GDBHelper, the
' raster and join helpers the extension calls (joins of a table to a layer, relationships in memory).
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.GeoAnalyst
Imports ESRI.ArcGIS.DataSourcesRaster

Namespace ESRI.APWR.ApHydro

    ''' <summary>Raster helpers.</summary>
    Public Class RasterHelper

        Public Sub New()
        End Sub

        ''' <summary>
        ''' Makes a raster analysis environment from the raster (cell size, extent) and sets it as the
        ''' default. msg is "" on success, the error text on failure.
        ''' </summary>
        Public Shared Function SetNewDefaultEnvironment(ByVal ras As IGeoDataset, ByRef msg As String) As IRasterAnalysisEnvironment
            Try
                msg = ""
                Return New ApFramework9.ApUtilsGen().SetAnalysisEnvironment(ras, Nothing)
            Catch ex As Exception
                msg = ex.Message
                Return Nothing
            End Try
        End Function

        ''' <summary>The mean cell size of the raster. msg is "" on success.</summary>
        Public Shared Function GetMeanCellSize(ByVal raster As IRaster, ByRef msg As String) As Double
            Try
                msg = ""
                Return CType(raster, IRasterProps).MeanCellSize.X
            Catch ex As Exception
                msg = ex.Message
                Return 0
            End Try
        End Function

        ''' <summary>The value of the raster layer's cell under pt. msg is "" on success.</summary>
        Public Shared Function GetCellValue(ByVal pt As IPoint, ByVal rasterLayer As IRasterLayer, ByRef msg As String) As Double
            Dim v As Double = CType(rasterLayer.Raster, Raster).ValueAt(pt)
            msg = If(Double.IsNaN(v), "No data at " & pt.X & ", " & pt.Y & " in " & rasterLayer.Name & ".", "")
            Return If(Double.IsNaN(v), 0, v)
        End Function

        ''' <summary>
        ''' Zonal statistics of the grid at valueRasterFullPath ("folder\name") over the zones fc/zoneField,
        ''' NoData cells left out, written to the table outTablePath ("folder\name"): VALUE (the zone)
        ''' and the statistics COUNT, AREA, MIN, MAX, RANGE, MEAN, STD, SUM. errorMsg is "" on success.
        ''' flag is not used.
        ''' </summary>
        Public Shared Function ZonalStatsAsTableGP(ByVal fc As IFeatureClass, ByVal zoneField As String, ByVal valueRasterFullPath As String, ByVal outTablePath As String, ByRef errorMsg As String, ByVal flag As Boolean) As ITable
            errorMsg = ""
            Try
                Dim name As String = Nothing
                Dim grid As RasterDataset = TryCast(PathWorkspace(valueRasterFullPath, name).OpenDataset(name), RasterDataset)
                If grid Is Nothing Then
                    errorMsg = "ERROR 000865: Input value raster: " & valueRasterFullPath & " does not exist."
                    Return Nothing
                End If
                Dim zones As New FeatureClassDescriptorClass
                zones.Create(fc, Nothing, zoneField)
                Dim ws As Workspace = PathWorkspace(outTablePath, name)
                Return ESRI.ArcGIS.SpatialAnalyst.RasterZonalOpClass.ZonalStatisticsTable(zones, grid, True, ws, name)
            Catch ex As Exception
                errorMsg = ex.Message
                Return Nothing
            End Try
        End Function

        ''' <summary>The workspace of the folder of a path "folder\name", and the name.</summary>
        Private Shared Function PathWorkspace(ByVal path As String, ByRef name As String) As Workspace
            Dim local As String = path.Replace("\"c, IO.Path.DirectorySeparatorChar).TrimEnd(IO.Path.DirectorySeparatorChar)
            name = IO.Path.GetFileName(local)
            Return Workspace.Open(IO.Path.GetDirectoryName(local))
        End Function

    End Class

    ''' <summary>Join helpers.</summary>
    Public Class GDBHelper

        ''' <summary>
        ''' Joins table to the layer on layerField = tableField: the layer's display table then has
        ''' the fields of table as "BrowseName:FIELD" (see JoinedTable). err is "" on success.
        ''' </summary>
        Public Shared Sub JoinTableToLayer(ByVal layer As IGeoFeatureLayer, ByVal table As ITable, ByVal layerField As String, ByVal tableField As String, ByRef err As String)
            err = ""
            Dim shown As FeatureLayer = CType(layer, FeatureLayer)
            Dim baseTable As ITable = shown.DisplayTable
            If baseTable.FindField(layerField) < 0 OrElse table.FindField(tableField) < 0 Then
                err = "Cannot join on " & layerField & " = " & tableField & ": a field is missing."
                Exit Sub
            End If
            shown.JoinedTable = New JoinedTable(baseTable, table, layerField, tableField)
        End Sub

        ''' <summary>Removes every join from the layer. err is "" on success.</summary>
        Public Shared Sub RemoveAllJoinsLayer(ByVal layer As IFeatureLayer, ByRef err As String)
            err = ""
            CType(layer, FeatureLayer).JoinedTable = Nothing
        End Sub

        ''' <summary>A relationship class in memory between origin and destination on the two keys.</summary>
        Public Shared Function JoinObjectClassesInMemory(ByVal origin As IObjectClass, ByVal destination As IObjectClass, ByVal cardinality As esriRelCardinality, ByVal originKey As String, ByVal destinationKey As String, ByVal relName As String) As IRelationshipClass
            Return New RelationshipClass(origin, destination, originKey, destinationKey)
        End Function

    End Class

    ''' <summary>
    ''' A table joined to another: the rows (and OIDs) of the base table, each with the values of
    ''' the first row of the joined table whose key equals its key (compared as text; nulls when
    ''' there is none), read when searched. The joined fields are named "BrowseName:FIELD".
    ''' </summary>
    Friend Class JoinedTable
        Implements ITable

        Private ReadOnly m_base As ITable
        Private ReadOnly m_joined As ITable
        Private ReadOnly m_baseKey As Integer
        Private ReadOnly m_joinedKey As Integer
        Private ReadOnly m_fields As New Fields

        Friend Sub New(ByVal base As ITable, ByVal joined As ITable, ByVal baseField As String, ByVal joinedField As String)
            m_base = base
            m_joined = joined
            m_baseKey = base.FindField(baseField)
            m_joinedKey = joined.FindField(joinedField)
            For i As Integer = 0 To base.Fields.FieldCount - 1
                m_fields.Add(base.Fields.Field(i))
            Next
            For i As Integer = 0 To joined.Fields.FieldCount - 1
                m_fields.Add(New Field(CType(joined, IDataset).BrowseName & ":" & joined.Fields.Field(i).Name, joined.Fields.Field(i).Type))
            Next
        End Sub

        Public ReadOnly Property Fields As IFields Implements IClass.Fields
            Get
                Return m_fields
            End Get
        End Property

        Public Function FindField(ByVal Name As String) As Integer Implements IClass.FindField
            Return m_fields.IndexOf(Name)
        End Function

        Public Sub AddField(ByVal Field As IField) Implements IClass.AddField
            Throw New NotSupportedException("Fields cannot be added to a joined table.")
        End Sub

        Public Function CreateRow() As IRow Implements ITable.CreateRow
            Throw New NotSupportedException("Rows cannot be added to a joined table.")
        End Function

        ''' <summary>The base rows that pass the filter, joined.</summary>
        Public Function Search(ByVal QueryFilter As IQueryFilter, ByVal Recycling As Boolean) As ICursor Implements ITable.Search
            Dim joinedRows As New Dictionary(Of String, IRow)
            Dim cursor As ICursor = m_joined.Search(Nothing, False)
            Dim row As IRow = cursor.NextRow()
            While row IsNot Nothing
                If Not IsDBNull(row.Value(m_joinedKey)) AndAlso Not joinedRows.ContainsKey(CStr(row.Value(m_joinedKey))) Then joinedRows(CStr(row.Value(m_joinedKey))) = row
                row = cursor.NextRow()
            End While
            Dim rows As New Queue(Of IRow)
            cursor = m_base.Search(QueryFilter, False)
            row = cursor.NextRow()
            While row IsNot Nothing
                Dim values(m_fields.FieldCount - 1) As Object
                For i As Integer = 0 To values.Length - 1
                    values(i) = DBNull.Value
                Next
                For i As Integer = 0 To m_base.Fields.FieldCount - 1
                    values(i) = row.Value(i)
                Next
                Dim match As IRow = Nothing
                If Not IsDBNull(row.Value(m_baseKey)) AndAlso joinedRows.TryGetValue(CStr(row.Value(m_baseKey)), match) Then
                    For i As Integer = 0 To m_joined.Fields.FieldCount - 1
                        values(m_base.Fields.FieldCount + i) = match.Value(i)
                    Next
                End If
                rows.Enqueue(New JoinedRow(row.OID, values))
                row = cursor.NextRow()
            End While
            Return New JoinedCursor(rows)
        End Function

    End Class

    ''' <summary>A row of a joined table: its values can be read, not stored.</summary>
    Friend Class JoinedRow
        Implements IRow

        Private ReadOnly m_oid As Integer
        Private ReadOnly m_values As Object()

        Friend Sub New(ByVal oid As Integer, ByVal values As Object())
            m_oid = oid
            m_values = values
        End Sub

        Public ReadOnly Property OID As Integer Implements IRow.OID
            Get
                Return m_oid
            End Get
        End Property

        Public Property Value(ByVal Index As Integer) As Object Implements IRow.Value
            Get
                Return m_values(Index)
            End Get
            Set(ByVal value As Object)
                m_values(Index) = value
            End Set
        End Property

        Public Sub Store() Implements IRow.Store
            Throw New NotSupportedException("A row of a joined table cannot be stored.")
        End Sub

        Public Sub Delete() Implements IRow.Delete
            Throw New NotSupportedException("A row of a joined table cannot be deleted.")
        End Sub

    End Class

    Friend Class JoinedCursor
        Implements ICursor

        Private ReadOnly m_rows As Queue(Of IRow)

        Friend Sub New(ByVal rows As Queue(Of IRow))
            m_rows = rows
        End Sub

        Public Function NextRow() As IRow Implements ICursor.NextRow
            If m_rows.Count = 0 Then Return Nothing
            Return m_rows.Dequeue()
        End Function

    End Class

End Namespace
