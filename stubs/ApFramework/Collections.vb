' Stand-in for the collection types of the Ap framework library (ApFramework9): dCollection (a keyed
' collection of values), ApError, and the layer and field requests ApLayers/ApLayer and
' ApFields/ApField that the layer dialog (ApProgWorkMgr.GetApLayersByCollection) resolves.
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry

Namespace ApFramework9

    ''' <summary>
    ''' Values kept under string keys. A key is compared as text, so 0 and "0" are the same key.
    ''' </summary>
    Public Class dCollection
        Private ReadOnly m_values As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)

        ''' <summary>Stores Value under the key Index (replacing what was there).</summary>
        Public Sub Add(ByVal Value As Object, ByVal Index As String)
            m_values(CStr(Index)) = Value
        End Sub

        ''' <summary>The value kept under key, or Nothing.</summary>
        Public Function GetValue(ByVal key As Object) As Object
            Dim found As Object = Nothing
            If key Is Nothing Then Return Nothing
            If m_values.TryGetValue(CStr(key), found) Then Return found
            Return Nothing
        End Function

        Default Public ReadOnly Property Value(ByVal key As Object) As Object
            Get
                Return GetValue(key)
            End Get
        End Property

        ''' <summary>The value kept under key as text ("" when there is none).</summary>
        Public Function GetValueString(ByVal key As String) As String
            Dim found As Object = GetValue(key)
            If found Is Nothing OrElse IsDBNull(found) Then Return ""
            Return CStr(found)
        End Function
    End Class

    Public Class dCollectionClass
        Inherits dCollection
    End Class

    ''' <summary>An error of the layer dialog: 20000 = cancelled by the user.</summary>
    Public Class ApError
        Private ReadOnly m_number As Integer
        Private ReadOnly m_description As String

        Public Sub New(ByVal number As Integer, ByVal description As String)
            m_number = number
            m_description = description
        End Sub

        Public ReadOnly Property Number As Integer
            Get
                Return m_number
            End Get
        End Property

        Public ReadOnly Property Description As String
            Get
                Return m_description
            End Get
        End Property

        Public Overrides Function ToString() As String
            Return m_description
        End Function
    End Class

    ''' <summary>Items kept under their tags, in the order they were added; a tag added again replaces its item.</summary>
    Public MustInherit Class TagList(Of T As Class)
        Implements IEnumerable

        Protected ReadOnly m_items As New List(Of T)
        Private ReadOnly m_byTag As New Dictionary(Of String, T)(StringComparer.OrdinalIgnoreCase)

        Protected Sub AddItem(ByVal item As T, ByVal key As String)
            Dim old As T = Nothing
            If m_byTag.TryGetValue(key, old) Then m_items.Remove(old)
            m_byTag(key) = item
            m_items.Add(item)
        End Sub

        ''' <summary>The item added under tag, or Nothing.</summary>
        Protected Function ItemByTag(ByVal tag As String) As T
            Dim found As T = Nothing
            If tag IsNot Nothing Then m_byTag.TryGetValue(tag, found)
            Return found
        End Function

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return m_items.GetEnumerator()
        End Function
    End Class

    ''' <summary>
    ''' The layers a command asks for, keyed by tag and kept in the order they were added.
    ''' </summary>
    Public Class ApLayers
        Inherits TagList(Of ApLayer)

        ''' <summary>
        ''' A new layer request (not yet added). bGISLayer True = an input layer, False = an output
        ''' that the dialog creates. LayerType: 0 feature, 1 raster, 2 parameter grid (may stay
        ''' unset), 10 table. LayerCreation: 0 input, 1 new raster, 2 new feature class, 3 new table.
        ''' GeometryType is the geometry of a new feature class; basMapLayerName the default name
        ''' shown for the layer. The arguments after basMapLayerName are not used.
        ''' </summary>
        Public Function Create(ByVal LayerName As String, _
                               Optional ByVal bGISLayer As Boolean = True, _
                               Optional ByVal LayerType As ApLayerType = ApLayerType.FeatureLayer, _
                               Optional ByVal LayerCreation As ApLayerCreation = ApLayerCreation.[Input], _
                               Optional ByVal Fields As ApFields = Nothing, _
                               Optional ByVal GeometryType As esriGeometryType = Nothing, _
                               Optional ByVal FeatureType As esriFeatureType = Nothing, _
                               Optional ByVal hasZ As Boolean = False, _
                               Optional ByVal basMapLayerName As String = "", _
                               Optional ByVal LayerFile As String = "", _
                               Optional ByVal layFileInResourceDir As String = "", _
                               Optional ByVal htmHelpFile As String = "", _
                               Optional ByVal p13 As ApHas = ApHas.No, _
                               Optional ByVal p14 As ApHas = ApHas.No, _
                               Optional ByVal p15 As String = "", _
                               Optional ByVal p16 As Boolean = True) As ApLayer
            Dim layer As New ApLayer(LayerName)
            layer.ForInput = bGISLayer
            layer.LayerType = LayerType
            layer.LayerCreation = LayerCreation
            If Fields IsNot Nothing Then layer.Fields = Fields
            layer.GeometryType = GeometryType
            layer.basMapLayerName = If(basMapLayerName, "")
            Return layer
        End Function

        ''' <summary>Adds layer under key (its tag).</summary>
        Public Sub Add(ByVal layer As ApLayer, ByVal key As String)
            If layer IsNot Nothing Then AddItem(layer, If(key, layer.TagName))
        End Sub

        ''' <summary>The layer added under tag, or Nothing.</summary>
        Public Function GetApLayerByTagName(ByVal tag As String) As ApLayer
            Return ItemByTag(tag)
        End Function

        Public ReadOnly Property Count As Integer
            Get
                Return m_items.Count
            End Get
        End Property
    End Class

    Public Class ApLayersClass
        Inherits ApLayers
    End Class

    ''' <summary>
    ''' One requested layer: what the command asked for, and what the dialog bound to it.
    ''' </summary>
    Public Class ApLayer
        Private ReadOnly m_tagName As String
        Private ReadOnly m_tagValues As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)

        Friend Sub New(ByVal tagName As String)
            m_tagName = If(tagName, "")
            Fields = New ApFields
            Name = ""
            [Alias] = ""
            TargetLocation = ""
            TargetDatasets = ""
        End Sub

        ''' <summary>The logical tag ("Subbasin", "River", ...).</summary>
        Public ReadOnly Property TagName As String
            Get
                Return m_tagName
            End Get
        End Property

        ''' <summary>The requested fields.</summary>
        Public Property Fields As ApFields

        ''' <summary>True for an input (an existing layer), False for an output the dialog creates.</summary>
        Public Property ForInput As Boolean

        ''' <summary>True when the layer may be left unbound.</summary>
        Public Property AllowNull As Boolean

        Friend Property LayerType As ApLayerType
        Friend Property LayerCreation As ApLayerCreation
        Friend Property GeometryType As esriGeometryType
        Friend Property basMapLayerName As String

        ''' <summary>The bound map layer (feature or raster layer), or Nothing.</summary>
        Public Property pLayer As ILayer

        ''' <summary>The bound table, or Nothing.</summary>
        Public Property pTable As ITable

        ''' <summary>The dataset name.</summary>
        Public Property Name As String

        ''' <summary>The layer name in the map.</summary>
        Public Property [Alias] As String

        ''' <summary>The folder of the dataset's workspace.</summary>
        Public Property TargetLocation As String

        ''' <summary>The feature dataset inside the workspace ("" for none).</summary>
        Public Property TargetDatasets As String

        ''' <summary>Records a tag value on the layer (e.g. the Subbasin layer an output came from).</summary>
        Public Sub SetTagValue(ByVal tag As String, ByVal value As String)
            m_tagValues(If(tag, "")) = value
        End Sub
    End Class

    ''' <summary>The fields requested on one layer, keyed by tag and kept in the order they were added.</summary>
    Public Class ApFields
        Inherits TagList(Of ApField)

        ''' <summary>
        ''' A new field request (not yet added). FieldName is the field's name in the dataset
        ''' (the tag when not given); a field that is not a must-exist one is added to the dataset
        ''' when missing, with FieldType and FieldLength.
        ''' </summary>
        Public Function Create(ByVal TagName As String, _
                               Optional ByVal FieldMustExist As ApFieldMustExist = ApFieldMustExist.MustExist, _
                               Optional ByVal FieldType As esriFieldType = esriFieldType.esriFieldTypeString, _
                               Optional ByVal FieldName As String = Nothing, _
                               Optional ByVal AliasName As String = Nothing, _
                               Optional ByVal FieldPrecision As Integer = 0, _
                               Optional ByVal FieldScale As Integer = 0, _
                               Optional ByVal p8 As Object = Nothing, _
                               Optional ByVal FieldLength As Integer = 0) As ApField
            Dim field As New ApField(TagName)
            field.FieldMustExist = FieldMustExist
            field.FieldType = FieldType
            If FieldName IsNot Nothing AndAlso FieldName.Trim() <> "" Then field.Name = FieldName.Trim()
            If AliasName IsNot Nothing AndAlso AliasName.Trim() <> "" Then field.AliasName = AliasName.Trim()
            field.FieldPrecision = FieldPrecision
            field.FieldScale = FieldScale
            field.FieldLength = FieldLength
            Return field
        End Function

        ''' <summary>Adds field under key (its tag).</summary>
        Public Sub Add(ByVal field As ApField, ByVal key As String)
            If field IsNot Nothing Then AddItem(field, If(key, field.TagName))
        End Sub

        ''' <summary>The field added under tag, or Nothing.</summary>
        Public Function GetApFieldByTagName(ByVal tag As String) As ApField
            Return ItemByTag(tag)
        End Function

        ''' <summary>Sets index (and the actual Name) of every field from the feature class.</summary>
        Public Sub UpdateFieldsIndex(ByVal fc As IFeatureClass)
            UpdateIndexes(fc)
        End Sub

        ''' <summary>Sets index (and the actual Name) of every field from the table.</summary>
        Public Sub UpdateFieldsIndex2(ByVal table As ITable)
            UpdateIndexes(table)
        End Sub

        Friend Sub UpdateIndexes(ByVal cls As IClass)
            For Each field As ApField In m_items
                field.Resolve(cls)
            Next
        End Sub
    End Class

    ''' <summary>One requested field: its tag, its name in the dataset and its index there.</summary>
    Public Class ApField
        Private ReadOnly m_tagName As String
        Private ReadOnly m_additionalParams As New dCollection

        Friend Sub New(ByVal tagName As String)
            m_tagName = If(tagName, "")
            Name = m_tagName
            AliasName = m_tagName
            index = -1
        End Sub

        Public ReadOnly Property TagName As String
            Get
                Return m_tagName
            End Get
        End Property

        ''' <summary>The field name in the dataset.</summary>
        Public Property Name As String

        ''' <summary>The position of the field in the dataset (-1 when not found).</summary>
        Public Property index As Integer

        Friend Property AliasName As String
        Friend Property FieldMustExist As ApFieldMustExist
        Friend Property FieldType As esriFieldType
        Friend Property FieldPrecision As Integer
        Friend Property FieldScale As Integer
        Friend Property FieldLength As Integer

        ''' <summary>The other attributes of the field's definition in the config.</summary>
        Public Function GetAdditionalParams() As dCollection
            Return m_additionalParams
        End Function

        ''' <summary>Finds the field by name (case-insensitive) and takes its actual name and index.</summary>
        Friend Sub Resolve(ByVal cls As IClass)
            index = -1
            If cls Is Nothing Then Exit Sub
            index = cls.FindField(Name)
            If index >= 0 Then Name = cls.Fields.Field(index).Name
        End Sub
    End Class

End Namespace
