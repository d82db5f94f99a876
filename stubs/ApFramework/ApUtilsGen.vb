' Stand-in for ApFramework9.ApUtilsGen (the Ap framework's utility object): document check, help
' window, raster and dataset openers, field value by name.
Imports System.IO
Imports System.Text.RegularExpressions
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.GeoAnalyst
Imports ESRI.ArcGIS.DataSourcesRaster

Namespace ApFramework9

    Public Class ApUtilsGen

        ''' <summary>
        ''' True when the document is saved. The stand-in host keeps its document as it is, so the
        ''' document always counts as saved.
        ''' </summary>
        Public Function IsDocumentSaved(ByVal app As IApplication, ByVal msg As String, ByVal title As String, Optional ByVal flag As Boolean = False) As Boolean
            Return True
        End Function

        ''' <summary>Registers an enterprise dataset as versioned; the stand-in has none, so nothing to do.</summary>
        Public Sub Try2RegisterAsVersioned(ByVal ds As IDataset, ByVal flag As Boolean)
        End Sub

        ''' <summary>Adds the raster to the focus map as a layer named name.</summary>
        Public Sub AddRasterLayer(ByVal app As IApplication, ByVal raster As Object, ByVal name As String, ByVal visible As Boolean, ByVal refresh As Boolean)
            Dim layer As IRasterLayer = New RasterLayer
            layer.CreateFromRaster(CType(raster, IRaster))
            layer.Name = name
            CType(app.Document, IMxDocument).FocusMap.AddLayer(layer)
        End Sub

        ''' <summary>Makes (and sets as default) a raster analysis environment from the raster, with the extent given or the raster's.</summary>
        Public Function SetAnalysisEnvironment(ByVal ras As IGeoDataset, ByVal extent As IEnvelope) As IRasterAnalysisEnvironment
            Dim env As IRasterAnalysisEnvironment = New RasterAnalysis
            env.SetCellSize(esriRasterEnvSettingEnum.esriRasterEnvValue, ras)
            env.SetExtent(esriRasterEnvSettingEnum.esriRasterEnvValue, If(extent, ras.Extent), ras)
            Dim ds As IDataset = CType(ras, IRaster2).RasterDataset
            If ds IsNot Nothing Then env.OutWorkspace = ds.Workspace
            env.SetAsNewDefaultEnvironment()
            Return env
        End Function

        ''' <summary>Opens the raster workspace (folder) at path.</summary>
        Public Function OpenRasterWorkspace(ByVal path As String) As IWorkspace
            Return GdbAccess.OpenWorkspace(path)
        End Function

        ''' <summary>Opens the grid name in folder path, or Nothing when it does not exist.</summary>
        Public Function OpenRasterDataset(ByVal name As String, ByVal path As String, ByVal x As Object) As Object
            Return TryCast(GdbAccess.OpenDataset(GdbAccess.OpenWorkspace(path), name), IRasterDataset)
        End Function

        ''' <summary>Opens the feature class name in the workspace, or Nothing when it does not exist.</summary>
        Public Function OpenFeatureClass(ByVal ws As IWorkspace, ByVal name As String) As IFeatureClass
            If ws Is Nothing Then Return Nothing
            Return TryCast(GdbAccess.OpenDataset(ws, name), IFeatureClass)
        End Function

        ''' <summary>The value of the row's field fieldName.</summary>
        Public Function GetValue(ByVal row As IRow, ByVal fieldName As String) As Object
            Return row.Value(GdbAccess.RowTable(row).FindField(fieldName))
        End Function

        ''' <summary>
        ''' Shows the help file: the part of path before "::", in a window with its text, scrolled to
        ''' the anchor (the part of path after "#", or topic when one is given).
        ''' </summary>
        Public Sub OpenHelpFile(ByVal kind As esriHelpContentEnum, ByVal path As String, ByVal topic As String)
            Dim file As String = If(path, "")
            Dim anchor As String = ""
            Dim hash As Integer = file.IndexOf("#"c)
            If hash >= 0 Then
                anchor = file.Substring(hash + 1)
                file = file.Substring(0, hash)
            End If
            Dim page As Integer = file.IndexOf("::", StringComparison.Ordinal)
            If page >= 0 Then file = file.Substring(0, page)
            If topic IsNot Nothing AndAlso topic.Trim() <> "" Then anchor = topic.Trim()
            file = file.Replace("\"c, IO.Path.DirectorySeparatorChar)

            Dim text As String
            Dim position As Integer = 0
            If file <> "" AndAlso IO.File.Exists(file) Then
                Dim content As String = IO.File.ReadAllText(file)
                Dim anchorAt As Integer = FindAnchor(content, anchor)
                If anchorAt > 0 Then position = HtmlToText(content.Substring(0, anchorAt)).Length
                text = HtmlToText(content)
            Else
                text = "The help file " & file & " was not found."
            End If
            Using window As New TextWindow("Help", text, position)
                window.ShowDialog()
            End Using
        End Sub

        ''' <summary>Where the element with the anchor as name or id starts in the HTML, or -1.</summary>
        Private Shared Function FindAnchor(ByVal html As String, ByVal anchor As String) As Integer
            If anchor = "" Then Return -1
            Dim pattern As String = "<[^>]*\b(name|id)\s*=\s*[""']?" & Regex.Escape(anchor) & "[""'\s>]"
            Dim found As Match = Regex.Match(html, pattern, RegexOptions.IgnoreCase)
            If found.Success Then Return found.Index
            Return -1
        End Function

        ''' <summary>The text of HTML: tags removed, block ends as line breaks, entities decoded.</summary>
        Private Shared Function HtmlToText(ByVal html As String) As String
            Dim text As String = Regex.Replace(html, "<(script|style)[^>]*>.*?</\1\s*>", "", RegexOptions.IgnoreCase Or RegexOptions.Singleline)
            text = Regex.Replace(text, "\s+", " ")
            text = Regex.Replace(text, "<(br|/p|/h[1-6]|/li|/tr|/div|/title)\b[^>]*>", vbCrLf, RegexOptions.IgnoreCase)
            text = Regex.Replace(text, "<[^>]*>", "")
            text = Net.WebUtility.HtmlDecode(text)
            text = Regex.Replace(text, " *\r\n *", vbCrLf)
            text = Regex.Replace(text, "(\r\n){3,}", vbCrLf & vbCrLf)
            Return text.TrimStart()
        End Function

        ''' <summary>Removes temporary files; the stand-in leaves none, and this never throws.</summary>
        Public Sub try2RemoveTempFiles(Optional ByVal folder As String = "", Optional ByVal prefix As String = "")
        End Sub

        ''' <summary>The base name for output files of the map: the map name.</summary>
        Public Function GetMapElementName(ByVal doc As IMxDocument, ByVal mapName As String, ByVal x As Object) As String
            Return mapName
        End Function

    End Class

    Public Class ApUtilsGenClass
        Inherits ApUtilsGen
    End Class

End Namespace
