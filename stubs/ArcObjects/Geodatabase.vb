' Stand-in for ArcObjects: the in-memory geodatabase (workspaces, feature classes, tables, rows, cursors, filters, selections).
Imports System.Runtime.InteropServices
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Display
Imports ESRI.ArcGIS.CatalogUI
Imports ESRI.ArcGIS.Editor
Imports ESRI.ArcGIS.DataSourcesGDB
Imports ESRI.ArcGIS.DataSourcesRaster
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.SpatialAnalyst
Imports ESRI.ArcGIS.GeoAnalyst

Namespace ESRI.ArcGIS.Geodatabase
    Public Class FeatureClassDescriptorClass
        Implements FeatureClassDescriptor, IGeoDataset
        Public Sub Create(ByVal FeatureClass As IFeatureClass, ByVal QueryFilter As IQueryFilter, ByVal fieldName As String) Implements IFeatureClassDescriptor.Create
            Throw New NotImplementedException()
        End Sub
        Public Sub CreateFromSelectionSet(ByVal selSet As ISelectionSet, ByVal QueryFilter As IQueryFilter, ByVal fieldName As String) Implements IFeatureClassDescriptor.CreateFromSelectionSet
            Throw New NotImplementedException()
        End Sub
        Public ReadOnly Property Extent As IEnvelope Implements IGeoDataset.Extent
            Get
                Throw New NotImplementedException()
            End Get
        End Property
    End Class
End Namespace

Namespace ESRI.ArcGIS.Geodatabase
    Public Class QueryFilterClass
        Implements QueryFilter
        Public Property WhereClause As String Implements IQueryFilter.WhereClause
            Get
                Throw New NotImplementedException()
            End Get
            Set(ByVal value As String)
                Throw New NotImplementedException()
            End Set
        End Property
    End Class
End Namespace

Namespace ESRI.ArcGIS.Geodatabase
    Public Class SpatialFilterClass
        Implements SpatialFilter
        Public Property Geometry As IGeometry Implements ISpatialFilter.Geometry
            Get
                Throw New NotImplementedException()
            End Get
            Set(ByVal value As IGeometry)
                Throw New NotImplementedException()
            End Set
        End Property
        Public Property GeometryField As String Implements ISpatialFilter.GeometryField
            Get
                Throw New NotImplementedException()
            End Get
            Set(ByVal value As String)
                Throw New NotImplementedException()
            End Set
        End Property
        Public Property SpatialRel As esriSpatialRelEnum Implements ISpatialFilter.SpatialRel
            Get
                Throw New NotImplementedException()
            End Get
            Set(ByVal value As esriSpatialRelEnum)
                Throw New NotImplementedException()
            End Set
        End Property
        Public Property WhereClause As String Implements IQueryFilter.WhereClause
            Get
                Throw New NotImplementedException()
            End Get
            Set(ByVal value As String)
                Throw New NotImplementedException()
            End Set
        End Property
    End Class
End Namespace

Namespace ESRI.ArcGIS.Geodatabase
    Public Class FeatureClass
        Implements IFeatureClass, IDataset, IGeoDataset
        Public Function CreateFeature() As IFeature Implements IFeatureClass.CreateFeature
            Throw New NotImplementedException()
        End Function
        Public Function FeatureCount(ByVal QueryFilter As IQueryFilter) As Integer Implements IFeatureClass.FeatureCount
            Throw New NotImplementedException()
        End Function
        Public Function GetFeature(ByVal ID As Integer) As IFeature Implements IFeatureClass.GetFeature
            Throw New NotImplementedException()
        End Function
        Public ReadOnly Property OIDFieldName As String Implements IFeatureClass.OIDFieldName
            Get
                Throw New NotImplementedException()
            End Get
        End Property
        Public Function Search(ByVal filter As IQueryFilter, ByVal Recycling As Boolean) As IFeatureCursor Implements IFeatureClass.Search
            Throw New NotImplementedException()
        End Function
        Public Function [Select](ByVal QueryFilter As IQueryFilter, ByVal selType As esriSelectionType, ByVal selOption As esriSelectionOption, ByVal selectionContainer As IWorkspace) As ISelectionSet Implements IFeatureClass.Select
            Throw New NotImplementedException()
        End Function
        Public ReadOnly Property ShapeFieldName As String Implements IFeatureClass.ShapeFieldName
            Get
                Throw New NotImplementedException()
            End Get
        End Property
        Public ReadOnly Property ShapeType As esriGeometryType Implements IFeatureClass.ShapeType
            Get
                Throw New NotImplementedException()
            End Get
        End Property
        Public ReadOnly Property AliasName As String Implements IObjectClass.AliasName
            Get
                Throw New NotImplementedException()
            End Get
        End Property
        Public Function FindField(ByVal Name As String) As Integer Implements IClass.FindField
            Throw New NotImplementedException()
        End Function
        Public ReadOnly Property Fields As IFields Implements IClass.Fields
            Get
                Throw New NotImplementedException()
            End Get
        End Property
        Public Property BrowseName As String Implements IDataset.BrowseName
            Get
                Throw New NotImplementedException()
            End Get
            Set(ByVal value As String)
                Throw New NotImplementedException()
            End Set
        End Property
        Public Function CanDelete() As Boolean Implements IDataset.CanDelete
            Throw New NotImplementedException()
        End Function
        Public Sub Delete() Implements IDataset.Delete
            Throw New NotImplementedException()
        End Sub
        Public ReadOnly Property Name As String Implements IDataset.Name
            Get
                Throw New NotImplementedException()
            End Get
        End Property
        Public ReadOnly Property Workspace As IWorkspace Implements IDataset.Workspace
            Get
                Throw New NotImplementedException()
            End Get
        End Property
        Public ReadOnly Property Extent As IEnvelope Implements IGeoDataset.Extent
            Get
                Throw New NotImplementedException()
            End Get
        End Property
    End Class
End Namespace

Namespace ESRI.ArcGIS.Geodatabase
    Public Class Table
        Implements ITable, IDataset
        Public Function CreateRow() As IRow Implements ITable.CreateRow
            Throw New NotImplementedException()
        End Function
        Public Function Search(ByVal QueryFilter As IQueryFilter, ByVal Recycling As Boolean) As ICursor Implements ITable.Search
            Throw New NotImplementedException()
        End Function
        Public Function FindField(ByVal Name As String) As Integer Implements IClass.FindField
            Throw New NotImplementedException()
        End Function
        Public ReadOnly Property Fields As IFields Implements IClass.Fields
            Get
                Throw New NotImplementedException()
            End Get
        End Property
        Public Property BrowseName As String Implements IDataset.BrowseName
            Get
                Throw New NotImplementedException()
            End Get
            Set(ByVal value As String)
                Throw New NotImplementedException()
            End Set
        End Property
        Public Function CanDelete() As Boolean Implements IDataset.CanDelete
            Throw New NotImplementedException()
        End Function
        Public Sub Delete() Implements IDataset.Delete
            Throw New NotImplementedException()
        End Sub
        Public ReadOnly Property Name As String Implements IDataset.Name
            Get
                Throw New NotImplementedException()
            End Get
        End Property
        Public ReadOnly Property Workspace As IWorkspace Implements IDataset.Workspace
            Get
                Throw New NotImplementedException()
            End Get
        End Property
    End Class
End Namespace

Namespace ESRI.ArcGIS.Geodatabase
    Public Class Feature
        Implements IFeature, IObject
        Public ReadOnly Property Extent As IEnvelope Implements IFeature.Extent
            Get
                Throw New NotImplementedException()
            End Get
        End Property
        Public Property Shape As IGeometry Implements IFeature.Shape
            Get
                Throw New NotImplementedException()
            End Get
            Set(ByVal value As IGeometry)
                Throw New NotImplementedException()
            End Set
        End Property
        Public ReadOnly Property ShapeCopy As IGeometry Implements IFeature.ShapeCopy
            Get
                Throw New NotImplementedException()
            End Get
        End Property
        Public ReadOnly Property OID As Integer Implements IRow.OID
            Get
                Throw New NotImplementedException()
            End Get
        End Property
        Public Sub Store() Implements IRow.Store
            Throw New NotImplementedException()
        End Sub
        Public Property Value(ByVal Index As Integer) As Object Implements IRow.Value
            Get
                Throw New NotImplementedException()
            End Get
            Set(ByVal value As Object)
                Throw New NotImplementedException()
            End Set
        End Property
    End Class
End Namespace

Namespace ESRI.ArcGIS.Geodatabase
    Public Class Row
        Implements IRow
        Public ReadOnly Property OID As Integer Implements IRow.OID
            Get
                Throw New NotImplementedException()
            End Get
        End Property
        Public Sub Store() Implements IRow.Store
            Throw New NotImplementedException()
        End Sub
        Public Property Value(ByVal Index As Integer) As Object Implements IRow.Value
            Get
                Throw New NotImplementedException()
            End Get
            Set(ByVal value As Object)
                Throw New NotImplementedException()
            End Set
        End Property
    End Class
End Namespace

Namespace ESRI.ArcGIS.Geodatabase
    Public Class FeatureCursor
        Implements IFeatureCursor, ICursor
        Public Function NextFeature() As IFeature Implements IFeatureCursor.NextFeature
            Throw New NotImplementedException()
        End Function
        Public Function NextRow() As IRow Implements ICursor.NextRow
            Throw New NotImplementedException()
        End Function
    End Class
End Namespace

Namespace ESRI.ArcGIS.Geodatabase
    Public Class SelectionSet
        Implements ISelectionSet
        Public ReadOnly Property Count As Integer Implements ISelectionSet.Count
            Get
                Throw New NotImplementedException()
            End Get
        End Property
        Public Sub Search(ByVal QueryFilter As IQueryFilter, ByVal Recycling As Boolean, ByRef Cursor As ICursor) Implements ISelectionSet.Search
            Throw New NotImplementedException()
        End Sub
    End Class
End Namespace

Namespace ESRI.ArcGIS.Geodatabase
    Public Class Fields
        Implements IFields
        Public ReadOnly Property Field(ByVal Index As Integer) As IField Implements IFields.Field
            Get
                Throw New NotImplementedException()
            End Get
        End Property
        Public ReadOnly Property FieldCount As Integer Implements IFields.FieldCount
            Get
                Throw New NotImplementedException()
            End Get
        End Property
    End Class
End Namespace

Namespace ESRI.ArcGIS.Geodatabase
    Public Class Field
        Implements IField
        Public ReadOnly Property Domain As IDomain Implements IField.Domain
            Get
                Throw New NotImplementedException()
            End Get
        End Property
        Public ReadOnly Property Editable As Boolean Implements IField.Editable
            Get
                Throw New NotImplementedException()
            End Get
        End Property
        Public ReadOnly Property Name As String Implements IField.Name
            Get
                Throw New NotImplementedException()
            End Get
        End Property
        Public ReadOnly Property Type As esriFieldType Implements IField.Type
            Get
                Throw New NotImplementedException()
            End Get
        End Property
    End Class
End Namespace

Namespace ESRI.ArcGIS.Geodatabase
    Public Class CodedValueDomain
        Implements IDomain, ICodedValueDomain
    End Class
End Namespace

Namespace ESRI.ArcGIS.Geodatabase
    Public Class Workspace
        Implements IWorkspace, IWorkspaceEdit
        Public ReadOnly Property PathName As String Implements IWorkspace.PathName
            Get
                Throw New NotImplementedException()
            End Get
        End Property
    End Class
End Namespace

Namespace ESRI.ArcGIS.Geodatabase
    Public Class RelationshipClass
        Implements IRelationshipClass
        Public Function GetObjectsRelatedToObject(ByVal anObject As IObject) As ISet Implements IRelationshipClass.GetObjectsRelatedToObject
            Throw New NotImplementedException()
        End Function
    End Class
End Namespace
