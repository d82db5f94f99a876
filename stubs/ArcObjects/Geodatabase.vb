' Stand-in for ArcObjects: the in-memory geodatabase (ESRI.ArcGIS.Geodatabase): workspaces keyed by
' folder path, feature classes, tables, fields, coded-value domains, rows, cursors, query and spatial
' filters, selection sets, relationship classes in memory; and (ESRI.ArcGIS.DataSourcesFile) the
' loading of shapefiles and dBASE tables.
Imports System.Globalization
Imports System.Text.RegularExpressions
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.esriSystem
Imports NG = NetTopologySuite.Geometries

Namespace ESRI.ArcGIS.Geodatabase

    ''' <summary>The datasets of one folder, kept in memory for as long as the program runs.</summary>
    Public Class Workspace
        Implements IWorkspace, IWorkspaceEdit, IFeatureWorkspace

        Private Shared ReadOnly s_workspaces As New Dictionary(Of String, Workspace)(StringComparer.OrdinalIgnoreCase)

        Private ReadOnly m_path As String
        Private ReadOnly m_datasets As New Dictionary(Of String, IDataset)(StringComparer.OrdinalIgnoreCase)
        ''' <summary>The stored rows of each table when the edit session started.</summary>
        Private m_snapshot As Dictionary(Of TableBase, SortedDictionary(Of Integer, Object()))

        Private Sub New(ByVal path As String)
            m_path = path
        End Sub

        ''' <summary>Stand-in only: the workspace of a folder (the same object for the same folder).</summary>
        Public Shared Function Open(ByVal path As String) As Workspace
            Dim key As String = Normalize(path)
            SyncLock s_workspaces
                Dim ws As Workspace = Nothing
                If Not s_workspaces.TryGetValue(key, ws) Then
                    ws = New Workspace(key)
                    s_workspaces(key) = ws
                End If
                Return ws
            End SyncLock
        End Function

        ''' <summary>A folder path made absolute, without a trailing separator.</summary>
        Private Shared Function Normalize(ByVal path As String) As String
            If IO.Path.DirectorySeparatorChar = "/"c Then path = path.Replace("\"c, "/"c)
            If Not IO.Path.IsPathRooted(path) Then path = IO.Path.GetFullPath(path)
            Dim trimmed As String = path.TrimEnd("\"c, "/"c)
            If trimmed = "" OrElse trimmed.EndsWith(":") Then Return path
            Return trimmed
        End Function

        Public ReadOnly Property PathName As String Implements IWorkspace.PathName
            Get
                Return m_path
            End Get
        End Property

        ''' <summary>Stand-in only: a new feature class with the fields OBJECTID and Shape.</summary>
        Public Function CreateFeatureClass(ByVal name As String, ByVal shapeType As esriGeometryType) As FeatureClass
            Dim fc As New FeatureClass(Me, name, shapeType)
            AddDataset(fc)
            Return fc
        End Function

        ''' <summary>Stand-in only: a new table with the field OBJECTID.</summary>
        Public Function CreateTable(ByVal name As String) As Table
            Dim t As New Table(Me, name)
            AddDataset(t)
            Return t
        End Function

        ''' <summary>Stand-in only: puts a dataset into the workspace under its name.</summary>
        Public Sub AddDataset(ByVal dataset As IDataset)
            If m_datasets.ContainsKey(dataset.Name) Then Throw New ArgumentException("The dataset " & dataset.Name & " already exists in " & m_path & ".")
            m_datasets(dataset.Name) = dataset
        End Sub

        ''' <summary>Stand-in only: the dataset of that name, or Nothing.</summary>
        Public Function OpenDataset(ByVal name As String) As IDataset
            Dim ds As IDataset = Nothing
            m_datasets.TryGetValue(name, ds)
            Return ds
        End Function

        ''' <summary>The table or feature class of this name; throws when there is none.</summary>
        Public Function OpenTable(ByVal name As String) As ITable Implements IFeatureWorkspace.OpenTable
            Dim table As ITable = TryCast(OpenDataset(name), ITable)
            ' A missing table throws an ArgumentException in this stub; ArcObjects throws a
            ' COMException when OpenTable cannot find the table.
            If table Is Nothing Then Throw New ArgumentException("The table " & name & " does not exist in " & PathName & ".")
            Return table
        End Function

        ''' <summary>Stand-in only: removes the dataset from the workspace and its layers from the map.</summary>
        Public Sub DeleteDataset(ByVal name As String)
            Dim ds As IDataset = OpenDataset(name)
            If ds Is Nothing Then Throw New ArgumentException("The dataset " & name & " does not exist in " & m_path & ".")
            m_datasets.Remove(name)
            Dim app As ESRI.ArcGIS.Framework.Application = ESRI.ArcGIS.Framework.Application.Current
            If app IsNot Nothing Then
                Dim map As Map = TryCast(CType(app.Document, ESRI.ArcGIS.ArcMapUI.IMxDocument).FocusMap, Map)
                If map IsNot Nothing Then map.RemoveDataset(ds)
            End If
        End Sub

        ''' <summary>Remembers every table's rows, so that an edit session can be thrown away.</summary>
        Friend Sub StartEditing()
            m_snapshot = New Dictionary(Of TableBase, SortedDictionary(Of Integer, Object()))
            For Each ds In m_datasets.Values
                Dim t As TableBase = TryCast(ds, TableBase)
                If t IsNot Nothing Then m_snapshot(t) = t.TakeSnapshot()
            Next
        End Sub

        ''' <summary>Stand-in only (as IWorkspaceEdit.IsBeingEdited): whether an edit session is open.</summary>
        Public Function IsBeingEdited() As Boolean
            Return m_snapshot IsNot Nothing
        End Function

        ''' <summary>Keeps the edits, or puts every table's rows back as they were at StartEditing.</summary>
        Friend Sub StopEditing(ByVal saveChanges As Boolean)
            If Not saveChanges Then
                For Each ds In m_datasets.Values
                    Dim t As TableBase = TryCast(ds, TableBase)
                    If t Is Nothing Then Continue For
                    If m_snapshot.ContainsKey(t) Then
                        t.Restore(m_snapshot(t))
                    Else
                        t.Restore(New SortedDictionary(Of Integer, Object()))
                    End If
                Next
            End If
            m_snapshot = Nothing
        End Sub

    End Class

    ''' <summary>What feature classes and tables share: fields, stored rows, searches and the dataset.</summary>
    ''' <summary>Stand-in only: a dataset stored under its name in a workspace.</summary>
    Public MustInherit Class DatasetBase
        Implements IDataset

        Protected ReadOnly m_workspace As Workspace
        Protected ReadOnly m_name As String
        Private m_browseName As String

        Protected Sub New(ByVal ws As Workspace, ByVal name As String)
            m_workspace = ws
            m_name = name
            m_browseName = name
        End Sub

        Public Property BrowseName As String Implements IDataset.BrowseName
            Get
                Return m_browseName
            End Get
            Set(ByVal value As String)
                m_browseName = value
            End Set
        End Property

        ''' <summary>
        ''' This stub always answers True; in ArcObjects, CanDelete reports whether the dataset can
        ''' be deleted at that moment.
        ''' </summary>
        Public Function CanDelete() As Boolean Implements IDataset.CanDelete
            Return True
        End Function

        Public Sub Delete() Implements IDataset.Delete
            ' Besides dropping the dataset from the in-memory workspace, DeleteDataset also takes
            ' its layers off the focus map. IDataset.Delete in ArcObjects deletes the data only
            ' and leaves any layers that point to it in the map.
            m_workspace.DeleteDataset(m_name)
        End Sub

        Public ReadOnly Property Name As String Implements IDataset.Name
            Get
                Return m_name
            End Get
        End Property

        Public ReadOnly Property Workspace As IWorkspace Implements IDataset.Workspace
            Get
                Return m_workspace
            End Get
        End Property

    End Class

    Public MustInherit Class TableBase
        Inherits DatasetBase
        Implements ITable
        Protected ReadOnly m_fields As New Fields
        ''' <summary>The stored rows: OID → values by field index.</summary>
        Private m_rows As New SortedDictionary(Of Integer, Object())
        Private m_nextOid As Integer = 1

        Protected Sub New(ByVal ws As Workspace, ByVal name As String)
            MyBase.New(ws, name)
            m_fields.Add(New Field("OBJECTID", esriFieldType.esriFieldTypeOID))
        End Sub

        ''' <summary>Adds a field; existing rows get a null value in it.</summary>
        Public Sub AddField(ByVal field As IField) Implements IClass.AddField
            If FindField(field.Name) >= 0 Then Throw New ArgumentException("The field " & field.Name & " already exists in " & m_name & ".")
            m_fields.Add(field)
            For Each key In m_rows.Keys.ToList()
                Dim values = m_rows(key)
                ReDim Preserve values(m_fields.FieldCount - 1)
                values(values.Length - 1) = DBNull.Value
                m_rows(key) = values
            Next
        End Sub

        Public ReadOnly Property Fields As IFields Implements IClass.Fields
            Get
                Return m_fields
            End Get
        End Property

        ''' <summary>The index of a field by name, ignoring case; -1 when there is none.</summary>
        Public Function FindField(ByVal Name As String) As Integer Implements IClass.FindField
            Return m_fields.IndexOf(Name)
        End Function

        Public Function CreateRow() As IRow Implements ITable.CreateRow
            Dim oid As Integer = m_nextOid
            m_nextOid += 1
            Dim values(m_fields.FieldCount - 1) As Object
            For i As Integer = 0 To values.Length - 1
                values(i) = DBNull.Value
            Next
            values(0) = oid
            m_rows(oid) = values
            Return GetRowObject(oid)
        End Function

        ''' <summary>
        ''' Recycling is ignored here. Each NextRow gives a new row object over a copy of the stored
        ''' values. In ArcObjects, a recycling cursor hands back one reused row object, so a row
        ''' kept from an earlier NextRow call changes under the caller.
        ''' </summary>
        Public Function Search(ByVal QueryFilter As IQueryFilter, ByVal Recycling As Boolean) As ICursor Implements ITable.Search
            Return New FeatureCursor(Me, MatchingOids(QueryFilter))
        End Function

        ''' <summary>A new row object (Row or Feature) over a copy of the stored values.</summary>
        Protected MustOverride Function NewRowObject(ByVal oid As Integer, ByVal values As Object()) As Row

        Friend Function GetRowObject(ByVal oid As Integer) As Row
            Dim stored = m_rows(oid)
            Dim values(m_fields.FieldCount - 1) As Object
            For i As Integer = 0 To values.Length - 1
                values(i) = If(i < stored.Length, CopyValue(stored(i)), DBNull.Value)
            Next
            Return NewRowObject(oid, values)
        End Function

        Private Shared Function CopyValue(ByVal value As Object) As Object
            If TypeOf value Is IGeometry Then Return NtsGeometry.Copy(CType(value, IGeometry))
            Return value
        End Function

        Friend Function RowExists(ByVal oid As Integer) As Boolean
            Return m_rows.ContainsKey(oid)
        End Function

        ''' <summary>The stored values of a row (not a copy), for reading.</summary>
        Friend Function StoredValues(ByVal oid As Integer) As Object()
            Return m_rows(oid)
        End Function

        ''' <summary>The OIDs of all stored rows, in order.</summary>
        Friend Function Oids() As List(Of Integer)
            Return m_rows.Keys.ToList()
        End Function

        Friend Overridable Sub StoreRow(ByVal oid As Integer, ByVal values As Object())
            If Not m_rows.ContainsKey(oid) Then Throw New InvalidOperationException("The row " & oid & " of " & m_name & " does not exist (it was deleted).")
            Dim stored(values.Length - 1) As Object
            For i As Integer = 0 To values.Length - 1
                stored(i) = CopyValue(values(i))
            Next
            stored(0) = oid
            m_rows(oid) = stored
        End Sub

        Friend Sub DeleteRow(ByVal oid As Integer)
            m_rows.Remove(oid)
        End Sub

        Friend Function TakeSnapshot() As SortedDictionary(Of Integer, Object())
            Dim copy As New SortedDictionary(Of Integer, Object())
            For Each kv In m_rows
                copy(kv.Key) = kv.Value.Select(Function(v) CopyValue(v)).ToArray()
            Next
            Return copy
        End Function

        ''' <summary>Puts back rows taken by TakeSnapshot (OIDs handed out since are not handed out again).</summary>
        Friend Sub Restore(ByVal snapshot As SortedDictionary(Of Integer, Object()))
            m_rows = New SortedDictionary(Of Integer, Object())
            For Each kv In snapshot
                Dim values = kv.Value.Select(Function(v) CopyValue(v)).ToList()
                While values.Count < m_fields.FieldCount
                    values.Add(DBNull.Value)
                End While
                m_rows(kv.Key) = values.ToArray()
            Next
        End Sub

        ''' <summary>The OIDs of the rows that pass the filter (all for Nothing), in OID order.</summary>
        Friend Function MatchingOids(ByVal filter As IQueryFilter) As List(Of Integer)
            Dim result As New List(Of Integer)
            Dim where As Func(Of Object(), Boolean) = Nothing
            If filter IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(filter.WhereClause) Then
                where = New WhereClause(filter.WhereClause, Me).Compile()
            End If
            Dim spatial As ISpatialFilter = TryCast(filter, ISpatialFilter)
            Dim query As NG.Geometry = Nothing
            Dim shapeIndex As Integer = -1
            If spatial IsNot Nothing AndAlso spatial.Geometry IsNot Nothing Then
                query = NtsGeometry.ToNts(spatial.Geometry)
                shapeIndex = FindField(If(String.IsNullOrEmpty(spatial.GeometryField), "Shape", spatial.GeometryField))
                If shapeIndex < 0 Then shapeIndex = FindField("Shape")
            End If
            For Each kv In m_rows
                If where IsNot Nothing AndAlso Not where(kv.Value) Then Continue For
                If query IsNot Nothing Then
                    Dim shape As IGeometry = TryCast(kv.Value(shapeIndex), IGeometry)
                    If shape Is Nothing OrElse Not Relates(query, NtsGeometry.ToNts(shape), spatial.SpatialRel) Then Continue For
                End If
                result.Add(kv.Key)
            Next
            Return result
        End Function

        ''' <summary>The spatial relation of the query geometry to a row's shape.</summary>
        Private Shared Function Relates(ByVal query As NG.Geometry, ByVal shape As NG.Geometry, ByVal rel As esriSpatialRelEnum) As Boolean
            Select Case rel
                Case esriSpatialRelEnum.esriSpatialRelContains : Return query.Contains(shape)
                Case esriSpatialRelEnum.esriSpatialRelWithin : Return query.Within(shape)
                Case esriSpatialRelEnum.esriSpatialRelTouches : Return query.Touches(shape)
                Case esriSpatialRelEnum.esriSpatialRelOverlaps : Return query.Overlaps(shape)
                Case esriSpatialRelEnum.esriSpatialRelCrosses : Return query.Crosses(shape)
                Case esriSpatialRelEnum.esriSpatialRelEnvelopeIntersects : Return query.EnvelopeInternal.Intersects(shape.EnvelopeInternal)
                ' Any other relation, esriSpatialRelIndexIntersects among them, is tested here as
                ' an exact intersection. ArcObjects answers IndexIntersects from the spatial index
                ' alone, so it can return rows whose shapes do not really intersect the query.
                Case Else : Return query.Intersects(shape)
            End Select
        End Function


    End Class

    Public Class Table
        Inherits TableBase

        Friend Sub New(ByVal ws As Workspace, ByVal name As String)
            MyBase.New(ws, name)
        End Sub

        Protected Overrides Function NewRowObject(ByVal oid As Integer, ByVal values As Object()) As Row
            Return New Row(Me, oid, values)
        End Function

    End Class

    Public Class FeatureClass
        Inherits TableBase
        Implements IFeatureClass, IGeoDataset

        Private ReadOnly m_shapeType As esriGeometryType
        Private m_alias As String

        Friend Sub New(ByVal ws As Workspace, ByVal name As String, ByVal shapeType As esriGeometryType)
            MyBase.New(ws, name)
            m_shapeType = shapeType
            m_alias = name
            m_fields.Add(New Field("Shape", esriFieldType.esriFieldTypeGeometry))
        End Sub

        ''' <summary>Stand-in only: the spatial reference of the shapes (Nothing when unknown).</summary>
        Public Property SpatialReference As ISpatialReference Implements IGeoDataset.SpatialReference

        Protected Overrides Function NewRowObject(ByVal oid As Integer, ByVal values As Object()) As Row
            Return New Feature(Me, oid, values)
        End Function

        ''' <summary>Stores a feature; its shape takes the feature class's spatial reference.</summary>
        Friend Overrides Sub StoreRow(ByVal oid As Integer, ByVal values As Object())
            Dim shape As GeometryBase = TryCast(values(1), GeometryBase)
            If shape IsNot Nothing AndAlso SpatialReference IsNot Nothing AndAlso shape.SpatialReference IsNot SpatialReference Then
                shape = CType(NtsGeometry.Copy(shape), GeometryBase)
                shape.Project(SpatialReference)
                values = CType(values.Clone(), Object())
                values(1) = shape
            End If
            MyBase.StoreRow(oid, values)
        End Sub

        Public Property AliasName As String Implements IObjectClass.AliasName
            Get
                Return m_alias
            End Get
            Set(ByVal value As String)
                m_alias = value
            End Set
        End Property

        Public Function CreateFeature() As IFeature Implements IFeatureClass.CreateFeature
            Return CType(CreateRow(), IFeature)
        End Function

        Public Function FeatureCount(ByVal QueryFilter As IQueryFilter) As Integer Implements IFeatureClass.FeatureCount
            Return MatchingOids(QueryFilter).Count
        End Function

        Public Function GetFeature(ByVal ID As Integer) As IFeature Implements IFeatureClass.GetFeature
            ' A missing OID throws an ArgumentException in this stub, where ArcObjects throws a
            ' COMException with this message.
            If Not RowExists(ID) Then Throw New ArgumentException("A requested row object could not be located: " & ID & " in " & Name & ".")
            Return CType(GetRowObject(ID), IFeature)
        End Function

        Public ReadOnly Property OIDFieldName As String Implements IFeatureClass.OIDFieldName
            Get
                Return m_fields.Field(0).Name
            End Get
        End Property

        Public ReadOnly Property ShapeFieldName As String Implements IFeatureClass.ShapeFieldName
            Get
                Return m_fields.Field(1).Name
            End Get
        End Property

        Public ReadOnly Property ShapeType As esriGeometryType Implements IFeatureClass.ShapeType
            Get
                Return m_shapeType
            End Get
        End Property

        ''' <summary>
        ''' As with ITable.Search, Recycling is ignored: every feature from this cursor is a
        ''' separate object over its own copy of the values.
        ''' </summary>
        Public Shadows Function Search(ByVal filter As IQueryFilter, ByVal Recycling As Boolean) As IFeatureCursor Implements IFeatureClass.Search
            Return New FeatureCursor(Me, MatchingOids(filter))
        End Function

        ''' <summary>
        ''' selType, selOption and selectionContainer are all ignored, and the result is always a
        ''' set of the matching OIDs. In ArcObjects, esriSelectionOptionEmpty gives an empty set and
        ''' esriSelectionOptionOnlyOne selects a single row; here both still select every matching
        ''' row.
        ''' </summary>
        Public Function [Select](ByVal QueryFilter As IQueryFilter, ByVal selType As esriSelectionType, ByVal selOption As esriSelectionOption, ByVal selectionContainer As IWorkspace) As ISelectionSet Implements IFeatureClass.Select
            Return New SelectionSet(Me, MatchingOids(QueryFilter))
        End Function

        ''' <summary>The envelope of all shapes.</summary>
        Public ReadOnly Property Extent As IEnvelope Implements IGeoDataset.Extent
            Get
                Dim env As New NG.Envelope()
                For Each oid In Oids()
                    Dim shape As IGeometry = TryCast(StoredValues(oid)(1), IGeometry)
                    If shape IsNot Nothing Then env.ExpandToInclude(NtsGeometry.ToNts(shape).EnvelopeInternal)
                Next
                Dim e As New Envelope(env)
                e.SpatialReference = SpatialReference
                Return e
            End Get
        End Property

    End Class

    Public Class Row
        Implements IRow

        Protected ReadOnly m_table As TableBase
        Private ReadOnly m_oid As Integer
        Protected ReadOnly m_values As Object()

        Friend Sub New(ByVal table As TableBase, ByVal oid As Integer, ByVal values As Object())
            m_table = table
            m_oid = oid
            m_values = values
        End Sub

        ''' <summary>The table or feature class of the row.</summary>
        Public ReadOnly Property Table As ITable
            Get
                Return m_table
            End Get
        End Property

        Public ReadOnly Property OID As Integer Implements IRow.OID
            Get
                Return m_oid
            End Get
        End Property

        ''' <summary>A field's value (DBNull when null); setting it converts to the field's type, Store keeps it.</summary>
        Public Property Value(ByVal Index As Integer) As Object Implements IRow.Value
            Get
                Return m_values(Index)
            End Get
            Set(ByVal value As Object)
                Dim f As Field = TryCast(m_table.Fields.Field(Index), Field)
                If f IsNot Nothing AndAlso f.Type = esriFieldType.esriFieldTypeOID Then Return
                m_values(Index) = If(f Is Nothing, value, f.Convert(value))
            End Set
        End Property

        Public Sub Store() Implements IRow.Store
            m_table.StoreRow(m_oid, m_values)
        End Sub

        Public Sub Delete() Implements IRow.Delete
            m_table.DeleteRow(m_oid)
        End Sub

    End Class

    Public Class Feature
        Inherits Row
        Implements IFeature, IObject

        Friend Sub New(ByVal table As TableBase, ByVal oid As Integer, ByVal values As Object())
            MyBase.New(table, oid, values)
        End Sub

        Public Property Shape As IGeometry Implements IFeature.Shape
            Get
                Return TryCast(m_values(1), IGeometry)
            End Get
            Set(ByVal value As IGeometry)
                m_values(1) = If(value Is Nothing, CObj(DBNull.Value), value)
            End Set
        End Property

        Public ReadOnly Property ShapeCopy As IGeometry Implements IFeature.ShapeCopy
            Get
                Return NtsGeometry.Copy(Shape)
            End Get
        End Property

        Public ReadOnly Property Extent As IEnvelope Implements IFeature.Extent
            Get
                Return Shape.Envelope
            End Get
        End Property

    End Class

    ''' <summary>A cursor over the rows whose OIDs were found when the search ran; deleted rows are skipped.</summary>
    Public Class FeatureCursor
        Implements IFeatureCursor, ICursor

        Private ReadOnly m_table As TableBase
        Private ReadOnly m_oids As List(Of Integer)
        Private m_position As Integer

        Friend Sub New(ByVal table As TableBase, ByVal oids As List(Of Integer))
            m_table = table
            m_oids = oids
        End Sub

        Public Function NextRow() As IRow Implements ICursor.NextRow
            While m_position < m_oids.Count
                Dim oid As Integer = m_oids(m_position)
                m_position += 1
                If m_table.RowExists(oid) Then Return m_table.GetRowObject(oid)
            End While
            Return Nothing
        End Function

        Public Function NextFeature() As IFeature Implements IFeatureCursor.NextFeature
            Return CType(NextRow(), IFeature)
        End Function

    End Class

    ''' <summary>A set of OIDs of one table or feature class.</summary>
    Public Class SelectionSet
        Implements ISelectionSet

        Private ReadOnly m_table As TableBase
        Private ReadOnly m_ids As New SortedSet(Of Integer)

        Public Sub New(ByVal table As ITable, ByVal oids As IEnumerable(Of Integer))
            m_table = CType(table, TableBase)
            For Each oid In oids
                m_ids.Add(oid)
            Next
        End Sub

        ''' <summary>Stand-in only: adds a row to the selection.</summary>
        Public Sub Add(ByVal OID As Integer)
            m_ids.Add(OID)
        End Sub

        ''' <summary>Stand-in only: the selected OIDs of rows that still exist, in order.</summary>
        Public ReadOnly Property IDs As Integer()
            Get
                Return m_ids.Where(Function(oid) m_table.RowExists(oid)).ToArray()
            End Get
        End Property

        Public ReadOnly Property Count As Integer Implements ISelectionSet.Count
            Get
                Return IDs.Length
            End Get
        End Property

        ''' <summary>A cursor (ICursor and IFeatureCursor) over the selected rows that pass the filter.</summary>
        Public Sub Search(ByVal QueryFilter As IQueryFilter, ByVal Recycling As Boolean, ByRef Cursor As ICursor) Implements ISelectionSet.Search
            ' Recycling is ignored here too. The cursor walks the selected OIDs that pass the
            ' filter in OID order, and it skips rows deleted after the search ran.
            Dim matching = m_table.MatchingOids(QueryFilter)
            Cursor = New FeatureCursor(m_table, matching.Where(Function(oid) m_ids.Contains(oid)).ToList())
        End Sub

    End Class

    Public Class Fields
        Implements IFields

        Private ReadOnly m_fields As New List(Of IField)

        ''' <summary>Stand-in only: adds a field at the end.</summary>
        Public Sub Add(ByVal field As IField)
            m_fields.Add(field)
        End Sub

        ''' <summary>Stand-in only: the position of the field with this name, ignoring case; -1 when there is none.</summary>
        Public Function IndexOf(ByVal name As String) As Integer
            Return m_fields.FindIndex(Function(f) String.Equals(f.Name, name, StringComparison.OrdinalIgnoreCase))
        End Function

        Public ReadOnly Property Field(ByVal Index As Integer) As IField Implements IFields.Field
            Get
                Return m_fields(Index)
            End Get
        End Property

        Public ReadOnly Property FieldCount As Integer Implements IFields.FieldCount
            Get
                Return m_fields.Count
            End Get
        End Property

    End Class

    Public Class Field
        Implements IField

        Protected m_name As String
        Protected m_type As esriFieldType

        ''' <summary>Stand-in only: a new field of a name and type, to add with AddField.</summary>
        Public Sub New(ByVal name As String, ByVal type As esriFieldType)
            m_name = name
            m_type = type
            AliasName = name
            If type = esriFieldType.esriFieldTypeString Then Length = 50
        End Sub

        Public Property AliasName As String
        Public Property Length As Integer
        Public Property Precision As Integer
        Public Property Scale As Integer
        Public Property Domain As IDomain Implements IField.Domain

        Public ReadOnly Property Name As String Implements IField.Name
            Get
                Return m_name
            End Get
        End Property

        Public ReadOnly Property Type As esriFieldType Implements IField.Type
            Get
                Return m_type
            End Get
        End Property

        Public ReadOnly Property Editable As Boolean Implements IField.Editable
            Get
                Return m_type <> esriFieldType.esriFieldTypeOID
            End Get
        End Property

        ''' <summary>A value converted to the field's type (Nothing and DBNull become DBNull).</summary>
        Friend Function Convert(ByVal value As Object) As Object
            If value Is Nothing OrElse IsDBNull(value) Then Return DBNull.Value
            Select Case m_type
                Case esriFieldType.esriFieldTypeDouble : Return CDbl(value)
                Case esriFieldType.esriFieldTypeSingle : Return CSng(value)
                Case esriFieldType.esriFieldTypeInteger, esriFieldType.esriFieldTypeOID : Return CInt(value)
                Case esriFieldType.esriFieldTypeSmallInteger : Return CShort(value)
                Case esriFieldType.esriFieldTypeString : Return CStr(value)
                Case esriFieldType.esriFieldTypeDate : Return CDate(value)
                Case Else : Return value
            End Select
        End Function

    End Class

    ''' <summary>A new field, a text field until its name, type and length are set through IFieldEdit.</summary>
    Public Class FieldClass
        Inherits Field
        Implements IFieldEdit

        Public Sub New()
            MyBase.New("", esriFieldType.esriFieldTypeString)
        End Sub

        Public WriteOnly Property Name_2 As String Implements IFieldEdit.Name_2
            Set(ByVal value As String)
                m_name = value
                AliasName = value
            End Set
        End Property

        Public WriteOnly Property Type_2 As esriFieldType Implements IFieldEdit.Type_2
            Set(ByVal value As esriFieldType)
                m_type = value
            End Set
        End Property

        Public WriteOnly Property Length_2 As Integer Implements IFieldEdit.Length_2
            Set(ByVal value As Integer)
                Length = value
            End Set
        End Property

    End Class

    Public Class CodedValueDomain
        Implements IDomain, ICodedValueDomain

        Private ReadOnly m_values As New List(Of Object)
        Private ReadOnly m_names As New List(Of String)

        ''' <summary>Stand-in only: adds a code and its description.</summary>
        Public Sub AddCode(ByVal value As Object, ByVal name As String)
            m_values.Add(value)
            m_names.Add(name)
        End Sub

        Public ReadOnly Property CodeCount As Integer Implements ICodedValueDomain.CodeCount
            Get
                Return m_values.Count
            End Get
        End Property

        Public ReadOnly Property Name(ByVal Index As Integer) As String Implements ICodedValueDomain.Name
            Get
                Return m_names(Index)
            End Get
        End Property

        Public ReadOnly Property Value(ByVal Index As Integer) As Object Implements ICodedValueDomain.Value
            Get
                Return m_values(Index)
            End Get
        End Property

    End Class

    Public Class QueryFilterClass
        Implements QueryFilter
        Public Property WhereClause As String Implements IQueryFilter.WhereClause
    End Class

    Public Class SpatialFilterClass
        Implements SpatialFilter
        Public Property Geometry As IGeometry Implements ISpatialFilter.Geometry
        Public Property GeometryField As String Implements ISpatialFilter.GeometryField
        Public Property SpatialRel As esriSpatialRelEnum = esriSpatialRelEnum.esriSpatialRelIntersects Implements ISpatialFilter.SpatialRel
        Public Property WhereClause As String Implements IQueryFilter.WhereClause
    End Class

    ''' <summary>
    ''' A where clause read into a test on a row's values: comparisons (= &lt;&gt; != &lt; &gt; &lt;= &gt;=),
    ''' IS [NOT] NULL, [NOT] IN (…), [NOT] LIKE, BETWEEN … AND …, NOT, AND, OR and parentheses; field
    ''' names plain, in double quotes or in brackets, ignoring case; text in single quotes.
    ''' </summary>
    Friend Class WhereClause

        Private ReadOnly m_text As String
        Private ReadOnly m_table As TableBase
        Private ReadOnly m_tokens As New List(Of String)
        Private m_pos As Integer

        Public Sub New(ByVal text As String, ByVal table As TableBase)
            m_text = text
            m_table = table
            Tokenize()
        End Sub

        Public Function Compile() As Func(Of Object(), Boolean)
            Dim test = ParseOr()
            If m_pos < m_tokens.Count Then Fail()
            Return test
        End Function

        Private Sub Fail()
            Throw New ArgumentException("An invalid SQL statement was used: " & m_text)
        End Sub

        Private Sub Tokenize()
            Dim s As String = m_text
            Dim i As Integer = 0
            While i < s.Length
                Dim c As Char = s(i)
                If Char.IsWhiteSpace(c) Then
                    i += 1
                ElseIf c = "'"c Then
                    Dim sb As New Text.StringBuilder("'")
                    i += 1
                    While True
                        If i >= s.Length Then Fail()
                        If s(i) = "'"c Then
                            If i + 1 < s.Length AndAlso s(i + 1) = "'"c Then
                                sb.Append("'"c)
                                i += 2
                                Continue While
                            End If
                            i += 1
                            Exit While
                        End If
                        sb.Append(s(i))
                        i += 1
                    End While
                    m_tokens.Add(sb.ToString())
                ElseIf c = """"c OrElse c = "["c Then
                    Dim close As Char = If(c = "["c, "]"c, """"c)
                    Dim j As Integer = s.IndexOf(close, i + 1)
                    If j < 0 Then Fail()
                    m_tokens.Add("""" & s.Substring(i + 1, j - i - 1))
                    i = j + 1
                ElseIf Char.IsDigit(c) OrElse (c = "."c AndAlso i + 1 < s.Length AndAlso Char.IsDigit(s(i + 1))) OrElse
                       (c = "-"c AndAlso i + 1 < s.Length AndAlso (Char.IsDigit(s(i + 1)) OrElse s(i + 1) = "."c) AndAlso
                        (m_tokens.Count = 0 OrElse IsOperatorToken(m_tokens(m_tokens.Count - 1)))) Then
                    Dim j As Integer = i + 1
                    While j < s.Length AndAlso (Char.IsDigit(s(j)) OrElse s(j) = "."c OrElse
                                                ((s(j) = "e"c OrElse s(j) = "E"c) AndAlso j + 1 < s.Length AndAlso (Char.IsDigit(s(j + 1)) OrElse s(j + 1) = "-"c OrElse s(j + 1) = "+"c)) OrElse
                                                ((s(j) = "-"c OrElse s(j) = "+"c) AndAlso (s(j - 1) = "e"c OrElse s(j - 1) = "E"c)))
                        j += 1
                    End While
                    m_tokens.Add("#" & s.Substring(i, j - i))
                    i = j
                ElseIf Char.IsLetter(c) OrElse c = "_"c Then
                    Dim j As Integer = i + 1
                    While j < s.Length AndAlso (Char.IsLetterOrDigit(s(j)) OrElse s(j) = "_"c OrElse s(j) = "."c)
                        j += 1
                    End While
                    m_tokens.Add(s.Substring(i, j - i))
                    i = j
                ElseIf (c = "<"c OrElse c = ">"c OrElse c = "!"c) AndAlso i + 1 < s.Length AndAlso (s(i + 1) = "="c OrElse (c = "<"c AndAlso s(i + 1) = ">"c)) Then
                    m_tokens.Add(s.Substring(i, 2))
                    i += 2
                ElseIf "=<>(),".IndexOf(c) >= 0 Then
                    m_tokens.Add(c.ToString())
                    i += 1
                Else
                    Fail()
                End If
            End While
        End Sub

        Private Shared Function IsOperatorToken(ByVal t As String) As Boolean
            Return t = "=" OrElse t = "<" OrElse t = ">" OrElse t = "<=" OrElse t = ">=" OrElse t = "<>" OrElse t = "!=" OrElse t = "(" OrElse t = "," OrElse
                   t.Equals("AND", StringComparison.OrdinalIgnoreCase) OrElse t.Equals("OR", StringComparison.OrdinalIgnoreCase) OrElse
                   t.Equals("NOT", StringComparison.OrdinalIgnoreCase) OrElse t.Equals("BETWEEN", StringComparison.OrdinalIgnoreCase)
        End Function

        Private Function Peek() As String
            Return If(m_pos < m_tokens.Count, m_tokens(m_pos), "")
        End Function

        Private Function IsWord(ByVal word As String) As Boolean
            Return Peek().Equals(word, StringComparison.OrdinalIgnoreCase)
        End Function

        Private Sub Expect(ByVal token As String)
            If Not Peek().Equals(token, StringComparison.OrdinalIgnoreCase) Then Fail()
            m_pos += 1
        End Sub

        Private Function ParseOr() As Func(Of Object(), Boolean)
            Dim left = ParseAnd()
            While IsWord("OR")
                m_pos += 1
                Dim a = left, b = ParseAnd()
                left = Function(v) a(v) OrElse b(v)
            End While
            Return left
        End Function

        Private Function ParseAnd() As Func(Of Object(), Boolean)
            Dim left = ParseNot()
            While IsWord("AND")
                m_pos += 1
                Dim a = left, b = ParseNot()
                left = Function(v) a(v) AndAlso b(v)
            End While
            Return left
        End Function

        Private Function ParseNot() As Func(Of Object(), Boolean)
            If IsWord("NOT") Then
                m_pos += 1
                Dim a = ParseNot()
                Return Function(v) Not a(v)
            End If
            Return ParsePredicate()
        End Function

        Private Function ParsePredicate() As Func(Of Object(), Boolean)
            If Peek() = "(" Then
                m_pos += 1
                Dim inner = ParseOr()
                Expect(")")
                Return inner
            End If
            Dim left = ParseOperand()
            If IsWord("IS") Then
                m_pos += 1
                Dim negate As Boolean = IsWord("NOT")
                If negate Then m_pos += 1
                Expect("NULL")
                Return Function(v) IsNull(left(v)) <> negate
            End If
            Dim notWord As Boolean = IsWord("NOT")
            If notWord Then m_pos += 1
            If IsWord("IN") Then
                m_pos += 1
                Expect("(")
                Dim items As New List(Of Func(Of Object(), Object))
                items.Add(ParseOperand())
                While Peek() = ","
                    m_pos += 1
                    items.Add(ParseOperand())
                End While
                Expect(")")
                Return Function(v)
                           Dim a = left(v)
                           If IsNull(a) Then Return False
                           Return items.Any(Function(item) Compare(a, item(v)) = 0) <> notWord
                       End Function
            ElseIf IsWord("LIKE") Then
                m_pos += 1
                Dim pattern = ParseOperand()
                Return Function(v)
                           Dim a = left(v), p = pattern(v)
                           If IsNull(a) OrElse IsNull(p) Then Return False
                           Dim rx As String = "^" & Regex.Escape(CStr(p)).Replace("%", ".*").Replace("_", ".") & "$"
                           Return Regex.IsMatch(CStr(a), rx, RegexOptions.Singleline) <> notWord
                       End Function
            ElseIf IsWord("BETWEEN") Then
                m_pos += 1
                Dim low = ParseOperand()
                Expect("AND")
                Dim high = ParseOperand()
                Return Function(v)
                           Dim a = left(v), l = low(v), h = high(v)
                           If IsNull(a) OrElse IsNull(l) OrElse IsNull(h) Then Return False
                           Return (Compare(a, l) >= 0 AndAlso Compare(a, h) <= 0) <> notWord
                       End Function
            End If
            If notWord Then Fail()
            Dim op As String = Peek()
            If Not (op = "=" OrElse op = "<>" OrElse op = "!=" OrElse op = "<" OrElse op = ">" OrElse op = "<=" OrElse op = ">=") Then Fail()
            m_pos += 1
            Dim right = ParseOperand()
            Return Function(v)
                       Dim a = left(v), b = right(v)
                       If IsNull(a) OrElse IsNull(b) Then Return False
                       Dim c As Integer = Compare(a, b)
                       Select Case op
                           Case "=" : Return c = 0
                           Case "<>", "!=" : Return c <> 0
                           Case "<" : Return c < 0
                           Case ">" : Return c > 0
                           Case "<=" : Return c <= 0
                           Case Else : Return c >= 0
                       End Select
                   End Function
        End Function

        ''' <summary>A literal (text, number, NULL) or a field's value.</summary>
        Private Function ParseOperand() As Func(Of Object(), Object)
            Dim t As String = Peek()
            If t = "" Then Fail()
            m_pos += 1
            If t.StartsWith("'") Then
                Dim text As String = t.Substring(1)
                Return Function(v) text
            ElseIf t.StartsWith("#") Then
                Dim number As Double
                If Not Double.TryParse(t.Substring(1), NumberStyles.Float, CultureInfo.InvariantCulture, number) Then Fail()
                Return Function(v) number
            ElseIf t.Equals("NULL", StringComparison.OrdinalIgnoreCase) Then
                Return Function(v) Nothing
            End If
            Dim name As String = If(t.StartsWith(""""), t.Substring(1), t)
            Dim index As Integer = m_table.FindField(name)
            If index < 0 AndAlso name.Contains(".") Then index = m_table.FindField(name.Substring(name.LastIndexOf("."c) + 1))
            If index < 0 Then Fail()
            Return Function(v) If(index < v.Length, v(index), Nothing)
        End Function

        Private Shared Function IsNull(ByVal value As Object) As Boolean
            Return value Is Nothing OrElse IsDBNull(value)
        End Function

        Private Shared Function IsNumber(ByVal value As Object) As Boolean
            Return TypeOf value Is Double OrElse TypeOf value Is Single OrElse TypeOf value Is Integer OrElse TypeOf value Is Short OrElse
                   TypeOf value Is Long OrElse TypeOf value Is Decimal OrElse TypeOf value Is Byte
        End Function

        ''' <summary>Numbers compare as numbers (text that reads as a number too), anything else as text.</summary>
        Private Shared Function Compare(ByVal a As Object, ByVal b As Object) As Integer
            If IsNumber(a) OrElse IsNumber(b) Then
                Dim x, y As Double
                If ToNumber(a, x) AndAlso ToNumber(b, y) Then Return x.CompareTo(y)
            End If
            If TypeOf a Is Date AndAlso TypeOf b Is Date Then Return CDate(a).CompareTo(CDate(b))
            Return String.CompareOrdinal(System.Convert.ToString(a, CultureInfo.InvariantCulture), System.Convert.ToString(b, CultureInfo.InvariantCulture))
        End Function

        Private Shared Function ToNumber(ByVal value As Object, ByRef result As Double) As Boolean
            If IsNumber(value) Then
                result = System.Convert.ToDouble(value, CultureInfo.InvariantCulture)
                Return True
            End If
            Return Double.TryParse(System.Convert.ToString(value, CultureInfo.InvariantCulture), NumberStyles.Float, CultureInfo.InvariantCulture, result)
        End Function

    End Class

    ''' <summary>Describes the features of a feature class (or of a selection) and the field that gives their values.</summary>
    Public Class FeatureClassDescriptorClass
        Implements FeatureClassDescriptor, IGeoDataset

        Private m_featureClass As FeatureClass
        Private m_filter As IQueryFilter
        Private m_fieldName As String
        Private m_selection As ISelectionSet

        Public Sub Create(ByVal FeatureClass As IFeatureClass, ByVal QueryFilter As IQueryFilter, ByVal fieldName As String) Implements IFeatureClassDescriptor.Create
            m_featureClass = CType(FeatureClass, ESRI.ArcGIS.Geodatabase.FeatureClass)
            m_filter = QueryFilter
            m_fieldName = fieldName
            m_selection = Nothing
        End Sub

        Public Sub CreateFromSelectionSet(ByVal selSet As ISelectionSet, ByVal QueryFilter As IQueryFilter, ByVal fieldName As String) Implements IFeatureClassDescriptor.CreateFromSelectionSet
            Dim cursor As ICursor = Nothing
            selSet.Search(Nothing, False, cursor)
            Dim row As IRow = cursor.NextRow()
            m_featureClass = If(row Is Nothing, Nothing, CType(CType(row, Row).Table, ESRI.ArcGIS.Geodatabase.FeatureClass))
            If m_featureClass Is Nothing Then Throw New ArgumentException("The selection set has no features.")
            m_selection = selSet
            m_filter = QueryFilter
            m_fieldName = fieldName
        End Sub

        ''' <summary>The feature class described.</summary>
        Public ReadOnly Property DescribedClass As FeatureClass
            Get
                Return m_featureClass
            End Get
        End Property

        ''' <summary>The field whose values the features carry.</summary>
        Public ReadOnly Property FieldName As String
            Get
                Return m_fieldName
            End Get
        End Property

        ''' <summary>The features described: those of the selection (or all) that pass the filter.</summary>
        Public Function Features() As List(Of IFeature)
            Dim list As New List(Of IFeature)
            Dim cursor As ICursor
            If m_selection IsNot Nothing Then
                cursor = Nothing
                m_selection.Search(m_filter, False, cursor)
            Else
                cursor = m_featureClass.Search(m_filter, False)
            End If
            Dim row As IRow = cursor.NextRow()
            While row IsNot Nothing
                list.Add(CType(row, IFeature))
                row = cursor.NextRow()
            End While
            Return list
        End Function

        Public ReadOnly Property Extent As IEnvelope Implements IGeoDataset.Extent
            Get
                Return m_featureClass.Extent
            End Get
        End Property

        Public ReadOnly Property SpatialReference As ISpatialReference Implements IGeoDataset.SpatialReference
            Get
                Return m_featureClass.SpatialReference
            End Get
        End Property

    End Class

    ''' <summary>
    ''' Relates the rows of two classes whose key values are equal (compared as text); the
    ''' cardinality is not enforced, so a row may have many related rows.
    ''' </summary>
    Public Class RelationshipClass
        Implements IRelationshipClass

        Private ReadOnly m_origin As TableBase
        Private ReadOnly m_destination As TableBase
        Private ReadOnly m_originKey As String
        Private ReadOnly m_destinationKey As String

        ''' <summary>Stand-in only: the relationship origin.originKey = destination.destinationKey.</summary>
        Public Sub New(ByVal origin As IObjectClass, ByVal destination As IObjectClass, ByVal originKey As String, ByVal destinationKey As String)
            m_origin = CType(origin, TableBase)
            m_destination = CType(destination, TableBase)
            m_originKey = originKey
            m_destinationKey = destinationKey
        End Sub

        ''' <summary>The rows of the other class whose key equals this row's key (none for a null key).</summary>
        Public Function GetObjectsRelatedToObject(ByVal anObject As IObject) As ISet Implements IRelationshipClass.GetObjectsRelatedToObject
            Dim fromOrigin As Boolean = CType(anObject, Row).Table Is m_origin
            Dim other As TableBase = If(fromOrigin, m_destination, m_origin)
            Dim key As Object = anObject.Value(CType(anObject, Row).Table.FindField(If(fromOrigin, m_originKey, m_destinationKey)))
            Dim otherKey As Integer = other.FindField(If(fromOrigin, m_destinationKey, m_originKey))
            Dim related As New SetClass
            If IsDBNull(key) Then Return related
            For Each oid In other.Oids()
                Dim value As Object = other.StoredValues(oid)(otherKey)
                If Not IsDBNull(value) AndAlso CStr(value) = CStr(key) Then related.Add(other.GetRowObject(oid))
            Next
            Return related
        End Function

    End Class

End Namespace

Namespace ESRI.ArcGIS.DataSourcesFile

    ''' <summary>Stand-in only: reads shapefiles and dBASE tables into the workspace of their folder.</summary>
    Public NotInheritable Class DataLoader

        Private Sub New()
        End Sub

        ''' <summary>
        ''' The feature class of a shapefile (.shp with its .dbf and .prj), named like the file, in the
        ''' workspace of the file's folder; read once, later calls give the same feature class.
        ''' </summary>
        Public Shared Function LoadShapefile(ByVal path As String) As FeatureClass
            Dim ws As Workspace = Workspace.Open(IO.Path.GetDirectoryName(IO.Path.GetFullPath(path)))
            Dim name As String = IO.Path.GetFileNameWithoutExtension(path)
            Dim existing As FeatureClass = TryCast(ws.OpenDataset(name), FeatureClass)
            If existing IsNot Nothing Then Return existing
            Using reader = NetTopologySuite.IO.Esri.Shapefile.OpenRead(path)
                Dim shapeType As esriGeometryType
                Select Case CInt(reader.ShapeType) Mod 10
                    Case 1 : shapeType = esriGeometryType.esriGeometryPoint
                    Case 3 : shapeType = esriGeometryType.esriGeometryPolyline
                    Case 5 : shapeType = esriGeometryType.esriGeometryPolygon
                    Case 8 : shapeType = esriGeometryType.esriGeometryMultipoint
                    Case Else : Throw New ArgumentException("Unsupported shape type " & reader.ShapeType.ToString() & " in " & path)
                End Select
                Dim fc As New FeatureClass(ws, name, shapeType)
                If Not String.IsNullOrWhiteSpace(reader.Projection) Then fc.SpatialReference = SpatialReference.FromWkt(reader.Projection)
                Dim columns = AddFields(fc, reader.Fields)
                Dim deleted As Boolean
                While reader.Read(deleted)
                    If deleted Then Continue While
                    Dim feature As IFeature = fc.CreateFeature()
                    If reader.Geometry IsNot Nothing Then
                        Dim shape As IGeometry = NtsGeometry.FromNts(reader.Geometry)
                        CType(shape, GeometryBase).SpatialReference = fc.SpatialReference
                        feature.Shape = shape
                    End If
                    SetValues(feature, reader.Fields, columns)
                    feature.Store()
                End While
                ws.AddDataset(fc)
                Return fc
            End Using
        End Function

        ''' <summary>The table of a dBASE file, named like the file, in the workspace of its folder.</summary>
        Public Shared Function LoadDbf(ByVal path As String) As ITable
            Dim ws As Workspace = Workspace.Open(IO.Path.GetDirectoryName(IO.Path.GetFullPath(path)))
            Dim name As String = IO.Path.GetFileNameWithoutExtension(path)
            Dim existing As ITable = TryCast(ws.OpenDataset(name), ITable)
            If existing IsNot Nothing Then Return existing
            Using reader As New NetTopologySuite.IO.Esri.Dbf.DbfReader(path, Nothing)
                Dim t As New Table(ws, name)
                Dim columns = AddFields(t, reader.Fields)
                Dim deleted As Boolean
                While reader.Read(deleted)
                    If deleted Then Continue While
                    Dim row As IRow = t.CreateRow()
                    SetValues(row, reader.Fields, columns)
                    row.Store()
                End While
                ws.AddDataset(t)
                Return t
            End Using
        End Function

        ''' <summary>Adds a field for each dBASE field; gives the table's field index of each (-1: skipped).</summary>
        Private Shared Function AddFields(ByVal table As TableBase, ByVal dbfFields As IEnumerable(Of NetTopologySuite.IO.Esri.Dbf.Fields.DbfField)) As List(Of Integer)
            Dim columns As New List(Of Integer)
            For Each f In dbfFields
                If table.FindField(f.Name) >= 0 Then
                    columns.Add(-1)
                    Continue For
                End If
                Dim type As esriFieldType
                Select Case f.FieldType
                    Case NetTopologySuite.IO.Esri.Dbf.DbfType.Numeric, NetTopologySuite.IO.Esri.Dbf.DbfType.Float
                        ' Whole numbers that fit 32 bits are integers, any other number a double.
                        type = If(TypeOf f Is NetTopologySuite.IO.Esri.Dbf.Fields.DbfNumericInt32Field, esriFieldType.esriFieldTypeInteger, esriFieldType.esriFieldTypeDouble)
                    Case NetTopologySuite.IO.Esri.Dbf.DbfType.Date
                        type = esriFieldType.esriFieldTypeDate
                    Case Else
                        type = esriFieldType.esriFieldTypeString
                End Select
                Dim field As New Field(f.Name, type)
                field.Length = f.Length
                field.Precision = f.Length
                field.Scale = f.NumericScale
                table.AddField(field)
                columns.Add(table.FindField(f.Name))
            Next
            Return columns
        End Function

        Private Shared Sub SetValues(ByVal row As IRow, ByVal dbfFields As IReadOnlyList(Of NetTopologySuite.IO.Esri.Dbf.Fields.DbfField), ByVal columns As List(Of Integer))
            For i As Integer = 0 To columns.Count - 1
                If columns(i) < 0 Then Continue For
                Dim value As Object = dbfFields(i).Value
                If TypeOf value Is Boolean Then value = If(CBool(value), "T", "F")
                row.Value(columns(i)) = value
            Next
        End Sub

    End Class

End Namespace
