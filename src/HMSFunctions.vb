Option Strict Off
Option Explicit On

Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ApFramework9

''' <summary>
''' GIS helpers shared by the commands.
''' </summary>
Public Class HMSFunctions

    Public Sub New()
    End Sub

    ''' <summary>
    ''' Turns the ten comma lists of layerSpec (tags, input flags, creation, layer type, geometry
    ''' type, feature type, filter, default names, captions, names), the six dialog values of
    ''' dialogSpec (title, help file, help topic, mode, map name, config) and the field specs
    ''' ("LayerTag,FIELDTAG, mustExist, type, length, precision, visible, FieldName, ...") into
    ''' ApLayers and the dialog collection, and shows the layer dialog. Short lists and rows of
    ''' 2-D arrays are accepted.
    ''' </summary>
    Public Function GetApLayersByWrapper(ByVal progMgr As ApProgWorkMgr, ByVal layerSpec As Object, ByVal dialogSpec As Object, _
                                         ByVal fieldSpecs As Microsoft.VisualBasic.Collection) As dCollection
        Try
            Dim procParams() As String = SpecRow(layerSpec, 10)
            Dim workParams() As String = SpecRow(dialogSpec, 6)

            Dim pApLayers As New ApLayers
            Dim tags() As String = Split(procParams(0), ",")
            For i As Integer = 0 To tags.Length - 1
                Dim tag As String = Trim(tags(i))
                If tag = "" Then Continue For
                Dim creation As String = SpecItem(procParams(2), i, "0")
                Dim layerType As ApLayerType = CType(Val(SpecItem(procParams(3), i, "0")), ApLayerType)
                If creation = "1" Then layerType = ApLayerType.apLtRaster
                If creation = "3" Then layerType = CType(10, ApLayerType)
                Dim layerName As String = SpecItem(procParams(7), i, tag)
                Dim pFields As New ApFields
                For Each fieldSpec As String In fieldSpecs
                    Dim tokens() As String = Split(fieldSpec, ",")
                    If tokens.Length < 2 OrElse StrComp(Trim(tokens(0)), tag, CompareMethod.Text) <> 0 Then Continue For
                    Dim mustExist As ApFieldMustExist = IIf(SpecItem(fieldSpec, 2, "1") = "0", ApFieldMustExist.CreateIfNotExist, ApFieldMustExist.MustExist)
                    Dim pField As ApField = pFields.Create(Trim(tokens(1)), mustExist, CType(Val(SpecItem(fieldSpec, 3, "3")), esriFieldType), _
                                                           Nothing, Nothing, Val(SpecItem(fieldSpec, 5, "0")), 0, Nothing, Val(SpecItem(fieldSpec, 4, "0")))
                    pField.Name = SpecItem(fieldSpec, 7, Trim(tokens(1)))
                    pFields.Add(pField, pField.TagName)
                Next
                Dim pApLayer As ApLayer = pApLayers.Create(tag, SpecItem(procParams(1), i, "1") <> "0", layerType, _
                                                           IIf(creation = "0", ApLayerCreation.ExistingLayer, ApLayerCreation.NewLayer), pFields, _
                                                           CType(Val(SpecItem(procParams(4), i, "7")), esriGeometryType), esriFeatureType.esriFTSimple, False, layerName)
                pApLayers.Add(pApLayer, tag)
            Next

            Dim dCol As New dCollection
            Dim keys() As Integer = {101, 136, 102, 105, 103, 132}
            For i As Integer = 0 To 5
                dCol.Add(workParams(i), progMgr.GetResString(keys(i)))
            Next
            Return progMgr.GetApLayersByCollection(pApLayers, dCol)
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' The values of a 1-D array, or of row 0 of a 2-D array, padded with "" to n values.
    ''' </summary>
    Private Function SpecRow(ByVal spec As Object, ByVal n As Integer) As String()
        Dim values(n - 1) As String
        Dim arr As System.Array = spec
        For i As Integer = 0 To n - 1
            values(i) = ""
            If arr.Rank = 2 Then
                If i <= arr.GetUpperBound(1) Then values(i) = CStr(IIf(arr.GetValue(0, i) Is Nothing, "", arr.GetValue(0, i)))
            ElseIf i <= arr.GetUpperBound(0) Then
                values(i) = CStr(IIf(arr.GetValue(i) Is Nothing, "", arr.GetValue(i)))
            End If
        Next
        Return values
    End Function

    ''' <summary>
    ''' Entry i of a comma list, trimmed; the default when the list is shorter or the entry empty.
    ''' </summary>
    Private Function SpecItem(ByVal list As String, ByVal i As Integer, ByVal dflt As String) As String
        Dim items() As String = Split(list, ",")
        If i < items.Length AndAlso Trim(items(i)) <> "" Then Return Trim(items(i))
        Return dflt
    End Function

    ''' <summary>
    ''' A non-recycling cursor over the layer's selection, or over all its features when nothing
    ''' is selected (then noUserSelection is True and selSet is a new set of all features).
    ''' Returns 0 on success.
    ''' </summary>
    Public Function GetSelectionFeatureLayer(ByVal layer As IFeatureLayer, ByRef cursor As IFeatureCursor, ByRef count As Long, _
                                             ByRef selSet As ISelectionSet, ByRef noUserSelection As Boolean) As Long
        Try
            Dim pFeatureSelection As IFeatureSelection = layer
            selSet = pFeatureSelection.SelectionSet
            noUserSelection = selSet Is Nothing OrElse selSet.Count = 0
            If noUserSelection Then
                Dim pDataset As IDataset = layer.FeatureClass
                selSet = layer.FeatureClass.Select(Nothing, esriSelectionType.esriSelectionTypeIDSet, esriSelectionOption.esriSelectionOptionNormal, pDataset.Workspace)
            End If
            Dim pCursor As ICursor = Nothing
            selSet.Search(Nothing, False, pCursor)
            cursor = pCursor
            count = selSet.Count
            Return 0
        Catch ex As Exception
            Return 1
        End Try
    End Function

    ''' <summary>
    ''' Gives the layer back the user's selection and redraws it.
    ''' </summary>
    Public Sub ReAssignSelectionSet(ByVal map As IMap, ByVal layer As IFeatureLayer, ByVal selSet As ISelectionSet)
        Dim pFeatureSelection As IFeatureSelection = layer
        pFeatureSelection.SelectionSet = selSet
        Dim pActiveView As IActiveView = map
        pActiveView.Refresh()
    End Sub

    ''' <summary>
    ''' A non-recycling cursor over the features that stand in the relation to geom; count is
    ''' their number.
    ''' </summary>
    Public Shared Function SpatialQuery(ByVal fc As IFeatureClass, ByVal geom As IGeometry, ByVal rel As esriSpatialRelEnum, _
                                        Optional ByRef count As Long = 0) As IFeatureCursor
        Dim pSpatialFilter As ISpatialFilter = New SpatialFilter
        pSpatialFilter.Geometry = geom
        pSpatialFilter.GeometryField = fc.ShapeFieldName
        pSpatialFilter.SpatialRel = rel
        count = fc.FeatureCount(pSpatialFilter)
        Return fc.Search(pSpatialFilter, False)
    End Function

    ''' <summary>
    ''' The code, as text, of the coded value with this name; "" when there is none.
    ''' </summary>
    Public Shared Function ReturnCodedValueDomainCode2(ByVal domain As ICodedValueDomain, ByVal name As String) As String
        If domain Is Nothing Then Return ""
        For i As Integer = 0 To domain.CodeCount - 1
            If domain.Name(i) = name Then Return CStr(domain.Value(i))
        Next
        Return ""
    End Function

    ''' <summary>
    ''' Lists the names of the domain's coded values.
    ''' </summary>
    Public Sub PopulateComboBoxFromDomain(ByVal domain As ICodedValueDomain, ByVal cbo As System.Windows.Forms.ComboBox)
        If domain Is Nothing Then Exit Sub
        For i As Integer = 0 To domain.CodeCount - 1
            cbo.Items.Add(domain.Name(i))
        Next
    End Sub

    ''' <summary>
    ''' The unit system of the HMS project: the field of the first row of the table, "" when the
    ''' table has no row or the value is null.
    ''' </summary>
    Public Function ReturnHMSUnit(ByVal ws As IWorkspace, ByVal tableName As String, ByVal fieldName As String) As String
        Dim pTable As ITable = CType(ws, IFeatureWorkspace).OpenTable(tableName)
        Dim pRow As IRow = pTable.Search(Nothing, False).NextRow
        If pRow Is Nothing Then Return ""
        Dim unit As Object = pRow.Value(pTable.FindField(fieldName))
        If IsDBNull(unit) Then Return ""
        Return CStr(unit)
    End Function

    ''' <summary>
    ''' A folder chosen by the user, without a trailing separator; "" when cancelled.
    ''' </summary>
    Public Function ReturnPath(ByVal initialPath As String, ByVal title As String) As String
        Using dlg As New System.Windows.Forms.FolderBrowserDialog
            dlg.Description = title
            If initialPath <> "" Then dlg.SelectedPath = initialPath
            If dlg.ShowDialog() <> System.Windows.Forms.DialogResult.OK Then Return ""
            Return dlg.SelectedPath.TrimEnd("\"c, "/"c)
        End Using
    End Function

End Class
