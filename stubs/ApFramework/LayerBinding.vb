' Part of the stand-in for ApFramework9.ApProgWorkMgr (the Ap framework's work manager): the layer
' dialog call GetApLayersByCollection, which shows LayerDialog, binds each requested input to the
' chosen map layer or table, creates each requested output and resolves the requested fields.
Imports System.Windows.Forms
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry

Namespace ApFramework9

    Partial Public Class ApProgWorkMgr

        ''' <summary>Error number of a dialog that could not bind the layers.</summary>
        Private Const ErrorFailed As Integer = ApKeyConstants.apCreateMetfileError

        ''' <summary>
        ''' Shows the layer dialog for the requested layers. htLayers holds the title, help file,
        ''' help topic, mode, map name and config under the keys GetResString(101, 136, 102, 105,
        ''' 103, 132). Returns key "0" = the same layers, bound, and key "1" = Nothing; on Cancel
        ''' "0" = Nothing and "1" = ApError 20000; on a failure "0" = Nothing and "1" = ApError
        ''' with the reason. Nothing when ApLayers is Nothing.
        ''' </summary>
        Public Function GetApLayersByCollection(ByVal ApLayers As ApLayers, ByVal htLayers As dCollection) As dCollection
            If ApLayers Is Nothing Then Return Nothing
            If htLayers Is Nothing Then htLayers = New dCollection
            Dim result As New dCollection
            Dim failure As ApError
            Try
                failure = ShowLayerDialog(ApLayers, htLayers)
            Catch ex As Exception
                failure = New ApError(ErrorFailed, ex.Message)
            End Try
            If failure Is Nothing Then
                result.Add(ApLayers, CStr(ApKeyConstants.apKeyLayers))
                result.Add(Nothing, CStr(ApKeyConstants.apKeyError))
            Else
                result.Add(Nothing, CStr(ApKeyConstants.apKeyLayers))
                result.Add(failure, CStr(ApKeyConstants.apKeyError))
            End If
            Return result
        End Function

        ''' <summary>Shows the dialog and binds the layers; returns Nothing, or the error (20000 = cancelled).</summary>
        Private Function ShowLayerDialog(ByVal layers As ApLayers, ByVal htLayers As dCollection) As ApError
            If layers.Count = 0 Then Return Nothing
            Dim map As IMap = pMap
            Dim dialog As New LayerDialog(htLayers.GetValueString(GetResString(ApKeyConstants.apDlgTitle)), _
                                          htLayers.GetValueString(GetResString(ApKeyConstants.apDlgIntHelpFile)), _
                                          htLayers.GetValueString(GetResString(ApKeyConstants.apDlgMessage)))
            Try
                Dim mapLayers As List(Of LayerChoice) = MapLayerChoices(map)
                Dim mapTables As List(Of LayerChoice) = MapTableChoices(map)
                For Each layer As ApLayer In layers
                    If layer.ForInput Then
                        Dim choices As New List(Of LayerChoice)(mapLayers)
                        If IsTable(layer) Then choices.AddRange(mapTables)
                        dialog.AddInput(layer, choices, Preselect(layer, choices))
                    Else
                        dialog.AddOutput(layer, DefaultOutputName(layer))
                    End If
                Next

                If dialog.ShowDialog() <> DialogResult.OK Then
                    Return New ApError(ApKeyConstants.apOperationCancelledError, "Operation cancelled by the user.")
                End If

                ' Inputs first: the outputs are created in the workspace of the first input.
                Dim shown As New Dictionary(Of ApLayer, Object)
                Dim workFolder As String = ""
                For Each layer As ApLayer In layers
                    If Not layer.ForInput Then Continue For
                    Dim item As Object = dialog.ChosenItem(layer)
                    If item Is Nothing Then
                        If layer.AllowNull OrElse layer.LayerType = ApLayerType.ApParameterLayer Then Continue For
                        Return New ApError(ErrorFailed, "No layer was chosen for " & layer.TagName & ".")
                    End If
                    Dim failure As ApError = BindInput(layer, item)
                    If failure IsNot Nothing Then Return failure
                    shown(layer) = item
                    If workFolder = "" Then workFolder = layer.TargetLocation
                Next
                If workFolder = "" Then workFolder = GetRasterLocation("", GetElementName(map))
                ' Mode 0 asks for new outputs; otherwise an output that exists is written again.
                Dim keepOutputs As Boolean = htLayers.GetValueString(GetResString(ApKeyConstants.apDlgLayerCount)) <> "0"

                For Each layer As ApLayer In layers
                    If layer.ForInput Then Continue For
                    Dim name As String = dialog.ChosenName(layer)
                    If name = "" Then Return New ApError(ErrorFailed, "No name was given for " & layer.TagName & ".")
                    Dim item As Object = Nothing
                    Dim failure As ApError = CreateOutput(layer, name, workFolder, map, keepOutputs, item)
                    If failure IsNot Nothing Then Return failure
                    If item IsNot Nothing Then shown(layer) = item
                Next

                ' The bindings preselect the same layers in the next dialog with these tags.
                For Each entry As KeyValuePair(Of ApLayer, Object) In shown
                    m_bindings(entry.Key.TagName) = entry.Value
                Next
                Return Nothing
            Finally
                dialog.Dispose()
            End Try
        End Function

        ''' <summary>The feature and raster layers of the map.</summary>
        Private Shared Function MapLayerChoices(ByVal map As IMap) As List(Of LayerChoice)
            Dim choices As New List(Of LayerChoice)
            If map Is Nothing Then Return choices
            For i As Integer = 0 To map.LayerCount - 1
                Dim layer As ILayer = map.Layer(i)
                If TypeOf layer Is IFeatureLayer OrElse TypeOf layer Is IRasterLayer Then
                    choices.Add(New LayerChoice(layer.Name, layer))
                End If
            Next
            Return choices
        End Function

        ''' <summary>The standalone tables of the map.</summary>
        Private Shared Function MapTableChoices(ByVal map As IMap) As List(Of LayerChoice)
            Dim choices As New List(Of LayerChoice)
            For Each table As StandaloneTable In GdbAccess.MapTables(map)
                choices.Add(New LayerChoice(table.Name, table))
            Next
            Return choices
        End Function

        ''' <summary>
        ''' The layer preselected for an input: the one bound to the tag before, else the one named
        ''' like the tag, else the one named like the layer's default name.
        ''' </summary>
        Private Function Preselect(ByVal layer As ApLayer, ByVal choices As List(Of LayerChoice)) As LayerChoice
            Dim bound As Object = Nothing
            If m_bindings.TryGetValue(layer.TagName, bound) Then
                For Each choice As LayerChoice In choices
                    If choice.Item Is bound Then Return choice
                Next
            End If
            For Each name As String In New String() {layer.TagName, layer.basMapLayerName}
                If name = "" Then Continue For
                For Each choice As LayerChoice In choices
                    If String.Equals(choice.Name, name, StringComparison.OrdinalIgnoreCase) Then Return choice
                Next
            Next
            Return Nothing
        End Function

        Private Shared Function DefaultOutputName(ByVal layer As ApLayer) As String
            If layer.basMapLayerName <> "" Then Return layer.basMapLayerName
            Return layer.TagName
        End Function

        ''' <summary>A table: layer type 10 or creation 3.</summary>
        Private Shared Function IsTable(ByVal layer As ApLayer) As Boolean
            Return CInt(layer.LayerType) = 10 OrElse CInt(layer.LayerCreation) = 3
        End Function

        ''' <summary>A raster: layer type 1 or 2 (parameter grid), or creation 1.</summary>
        Private Shared Function IsRaster(ByVal layer As ApLayer) As Boolean
            Return layer.LayerType = ApLayerType.apLtRaster OrElse layer.LayerType = ApLayerType.ApParameterLayer OrElse CInt(layer.LayerCreation) = 1
        End Function

        ''' <summary>Binds an input to the chosen map layer or standalone table and resolves its fields.</summary>
        Private Function BindInput(ByVal layer As ApLayer, ByVal item As Object) As ApError
            Dim table As ITable
            Dim shownTable As StandaloneTable = TryCast(item, StandaloneTable)
            If shownTable IsNot Nothing Then
                table = shownTable.Table
                layer.pTable = table
                layer.Alias = shownTable.Name
            Else
                Dim mapLayer As ILayer = CType(item, ILayer)
                layer.pLayer = mapLayer
                layer.Alias = mapLayer.Name
                table = Nothing
                If TypeOf mapLayer Is IFeatureLayer Then table = CType(CType(mapLayer, IFeatureLayer).FeatureClass, ITable)
            End If
            Dim ds As IDataset = LayerDataset(item)
            layer.Name = If(ds IsNot Nothing, ds.Name, layer.Alias)
            layer.TargetLocation = LayerFolder(item)
            layer.TargetDatasets = ""
            If table Is Nothing Then Return Nothing
            Return ResolveFields(layer, table, False)
        End Function

        ''' <summary>
        ''' Creates an output in the work folder: a feature class of the layer's geometry type (a
        ''' polygon class when none is given) shown as a new layer of the map, or a table shown as a
        ''' standalone table. An existing feature class is kept (or reported in mode 0), another dataset
        ''' of the same name is replaced. A raster output is only named:
        ''' the command writes the grid. shown is the new layer or table.
        ''' </summary>
        Private Function CreateOutput(ByVal layer As ApLayer, ByVal name As String, ByVal workFolder As String, ByVal map As IMap, ByVal keepOutputs As Boolean, ByRef shown As Object) As ApError
            layer.Name = name
            layer.Alias = name
            layer.TargetLocation = workFolder
            layer.TargetDatasets = ""
            If IsRaster(layer) Then Return Nothing

            Dim ws As Workspace = GdbAccess.OpenWorkspace(workFolder)
            Dim existing As FeatureClass = TryCast(ws.OpenDataset(name), FeatureClass)
            If existing IsNot Nothing AndAlso Not IsTable(layer) Then
                ' An existing feature class output keeps its features, or is reported in mode 0.
                If Not keepOutputs Then Return New ApError(ApReturnCode.eData_Already_Exists, name & " already exists.")
                Dim failure As ApError = ResolveFields(layer, existing, True)
                If failure IsNot Nothing Then Return failure
                For i As Integer = 0 To map.LayerCount - 1
                    If TypeOf map.Layer(i) Is IFeatureLayer AndAlso CType(map.Layer(i), IFeatureLayer).FeatureClass Is existing Then layer.pLayer = map.Layer(i)
                Next
                If layer.pLayer Is Nothing Then layer.pLayer = GdbAccess.AddFeatureLayer(map, existing, name)
                shown = layer.pLayer
                Return Nothing
            End If
            GdbAccess.DeleteDataset(ws, name)
            If IsTable(layer) Then
                Dim table As ITable = ws.CreateTable(name)
                layer.pTable = table
                Dim failure As ApError = ResolveFields(layer, table, True)
                If failure Is Nothing Then shown = GdbAccess.AddTable(map, table)
                Return failure
            End If

            Dim shapeType As esriGeometryType = layer.GeometryType
            If CInt(shapeType) = 0 OrElse CInt(shapeType) = 7 Then shapeType = esriGeometryType.esriGeometryPolygon
            Dim fc As FeatureClass = ws.CreateFeatureClass(name, shapeType)
            Dim failed As ApError = ResolveFields(layer, fc, True)
            If failed IsNot Nothing Then Return failed
            layer.pLayer = GdbAccess.AddFeatureLayer(map, fc, name)
            shown = layer.pLayer
            Return Nothing
        End Function

        ''' <summary>
        ''' Finds each requested field by name (ignoring case) and sets its name and index. A missing
        ''' field is added (text fields 50 long when no longer length is asked), unless it is a
        ''' must-exist field of an existing dataset: that is an error. A field that the config gives a
        ''' domain gets it when it has none, as one read from a file.
        ''' </summary>
        Private Function ResolveFields(ByVal layer As ApLayer, ByVal table As ITable, ByVal isNew As Boolean) As ApError
            For Each field As ApField In layer.Fields
                field.Resolve(table)
                Dim existing As Field = If(field.index >= 0, TryCast(table.Fields.Field(field.index), Field), Nothing)
                If existing IsNot Nothing AndAlso existing.Domain Is Nothing Then existing.Domain = ConfigDomain(field.Name)
                If field.index >= 0 Then Continue For
                If field.FieldMustExist = ApFieldMustExist.MustExist AndAlso Not isNew Then
                    Return New ApError(ErrorFailed, "Field " & field.Name & " is missing from " & layer.Name & ".")
                End If
                Dim length As Integer = field.FieldLength
                If length <= 1 Then length = 50
                GdbAccess.AddField(table, field.Name, field.FieldType, length, ConfigDomain(field.Name))
                field.Resolve(table)
            Next
            Return Nothing
        End Function

    End Class

End Namespace
