''' <summary>
''' The example: does ArcMap's part for the extension. It adds the files named on its command
''' line as layers, shows the two toolbars with their menus, a Customize list of every command
''' by category, the map's layers and the attribute table of the chosen layer.
''' </summary>
Public Class Program

    ''' <summary>
    ''' Windows Forms needs a single-threaded apartment for its dialogs and for COM calls made from
    ''' the UI thread.
    ''' </summary>
    <STAThread()>
    Public Shared Sub Main(ByVal args As String())
        Application.EnableVisualStyles()
        ' The Host constructor loads the work manager with the configuration beside the extension
        ' assembly and registers the extension's types, so it must run before AddData and before
        ' the form asks for toolbars.
        Dim host As New Host
        For Each path In args
            ' A failing or unsupported path shows a message box from AddData, and the loop goes on
            ' with the next path.
            host.AddData(path)
        Next
        Application.Run(New MainForm(host))
    End Sub

End Class

''' <summary>
''' The main window shows a toolbar strip per toolbar definition and a File, Customize and Windows
''' menu strip, with the layer list on the left and the attribute grid filling the rest; ShowTable
''' and SelectFeatures keep the grid's selected rows and the layer's selection in step.
''' </summary>
Public Class MainForm
    Inherits Form

    Private ReadOnly m_host As Host
    Private ReadOnly m_layers As New ListBox With {.Dock = DockStyle.Left, .Width = 220}
    Private ReadOnly m_table As New DataGridView With {.Dock = DockStyle.Fill, .ReadOnly = True, .AllowUserToAddRows = False, .SelectionMode = DataGridViewSelectionMode.FullRowSelect}
    ''' <summary>
    ''' True while ShowTable fills the grid, so the SelectionChanged events that filling raises do
    ''' not reach SelectFeatures and overwrite the layer's selection.
    ''' </summary>
    Private m_showing As Boolean

    Public Sub New(ByVal host As Host)
        m_host = host
        Text = "ArcMap - " & host.Map.Name
        Width = 1000
        Height = 600
        ' Windows Forms docks the controls added later first, so the Fill grid goes in first and
        ' takes whatever the list and strips leave.
        Controls.Add(m_table)
        Controls.Add(m_layers)
        For Each def In host.Toolbars()
            Dim strip As New ToolStrip With {.Text = def.Caption}
            strip.Items.Add(New ToolStripLabel(def.Caption & ":"))
            For Each e In host.BuildItems(def)
                ' Unlike AddMenuItems, a group flag here always adds a separator, even on the
                ' first entry, where it falls right after the caption label.
                If e.Group Then strip.Items.Add(New ToolStripSeparator)
                If e.Menu Is Nothing Then
                    strip.Items.Add(CommandItem(e))
                Else
                    Dim button As New ToolStripDropDownButton(e.Caption)
                    AddMenuItems(button.DropDownItems, e.Items)
                    strip.Items.Add(button)
                End If
            Next
            ' Added after the grid and list, each strip takes the top edge before them; the menu
            ' strip, added last, ends up above all the toolbars.
            Controls.Add(strip)
        Next
        Dim customize As New MenuStrip
        Dim commands As New ToolStripMenuItem("Customize")
        For Each category In host.Categories()
            ' Categories() is sorted by name; a command whose Category is Nothing lands under the
            ' empty key, shown as "(none)".
            Dim sub1 As New ToolStripMenuItem(If(category.Key = "", "(none)", category.Key))
            AddMenuItems(sub1.DropDownItems, category.Value)
            commands.DropDownItems.Add(sub1)
        Next
        customize.Items.Add(commands)
        ' Insert at index 0 puts File left of Customize, while Windows is appended after it.
        customize.Items.Insert(0, FileMenu())
        customize.Items.Add(WindowsMenu())
        Controls.Add(customize)
        MainMenuStrip = customize
        AddHandler m_layers.SelectedIndexChanged, Sub() ShowTable()
        AddHandler Shown, Sub() ShowLayers()
        ' Reloading on every activation makes layers added through a command's own dialog show up
        ' when focus comes back.
        AddHandler Activated, Sub() ShowLayers()
        AddHandler m_table.SelectionChanged, Sub() SelectFeatures()
    End Sub

    Private Sub AddMenuItems(ByVal items As ToolStripItemCollection, ByVal entries As List(Of Host.Entry))
        For Each e In entries
            ' A separator is added only once the collection has items, so a group flag on a menu's
            ' first entry adds none.
            If e.Group AndAlso items.Count > 0 Then items.Add(New ToolStripSeparator)
            If e.Menu Is Nothing Then
                items.Add(CommandItem(e))
            Else
                Dim menu As New ToolStripMenuItem(e.Caption)
                AddMenuItems(menu.DropDownItems, e.Items)
                items.Add(menu)
            End If
        Next
    End Sub

    Private Function CommandItem(ByVal e As Host.Entry) As ToolStripItem
        ' Enabled and the tooltip are read once, when the item is built; later changes to the
        ' command's state do not reach this item.
        Dim item As New ToolStripMenuItem(e.Caption) With {.Enabled = e.Command.Enabled, .ToolTipText = e.Command.Tooltip}
        AddHandler item.Click, Sub()
                                   e.Command.OnClick()
                                   ' Under Mono a dialog that hides itself on OK leaves this window disabled.
                                   Enabled = False
                                   Enabled = True
                                   ' The command may have added layers or changed a selection, so
                                   ' the list and grid are rebuilt after it.
                                   ShowLayers()
                               End Sub
        Return item
    End Function

    ''' <summary>File: New (an empty map) and Open (data files as the layers of a new map).</summary>
    Private Function FileMenu() As ToolStripMenuItem
        Dim file As New ToolStripMenuItem("File")
        file.DropDownItems.Add("New", Nothing, Sub()
                                                   ' The focus map is replaced by an empty one; without
                                                   ' ShowLayers the list would still show the old map's
                                                   ' layers.
                                                   m_host.NewDocument()
                                                   ShowLayers()
                                               End Sub)
        file.DropDownItems.Add("Open...", Nothing, Sub()
                                                       ' The filter offers only the three extensions
                                                       ' AddData handles; all chosen files become layers of
                                                       ' one new map.
                                                       Using dlg As New OpenFileDialog With {.Multiselect = True, .Filter = "Data (*.asc;*.shp;*.dbf)|*.asc;*.shp;*.dbf"}
                                                           If dlg.ShowDialog(Me) = DialogResult.OK Then m_host.NewDocument(dlg.FileNames)
                                                       End Using
                                                       ShowLayers()
                                                   End Sub)
        Return file
    End Function

    ''' <summary>Windows: each dockable window, shown with the control its definition hands over; closing hides it.</summary>
    Private Function WindowsMenu() As ToolStripMenuItem
        Dim windows As New ToolStripMenuItem("Windows")
        For Each def In m_host.DockableWindows()
            Dim window As Form = Nothing
            windows.DropDownItems.Add(def.Caption, Nothing, Sub()
                                                                If window Is Nothing Then
                                                                    ' The control comes from the definition's window
                                                                    ' handle when that maps to a .NET control, otherwise
                                                                    ' from UserData.
                                                                    Dim child = If(Control.FromHandle(New IntPtr(def.ChildHWND)), CType(def.UserData, Control))
                                                                    child.Dock = DockStyle.Fill
                                                                    window = New Form With {.Text = def.Caption, .Owner = Me, .Width = 400, .Height = 300}
                                                                    window.Controls.Add(child)
                                                                    AddHandler window.FormClosing, Sub(s, e)
                                                                                                       ' A user close is cancelled and the form only
                                                                                                       ' hidden, so the next click shows the same form and
                                                                                                       ' control; other close reasons, such as the owner
                                                                                                       ' closing, go through.
                                                                                                       e.Cancel = e.CloseReason = CloseReason.UserClosing
                                                                                                       window.Hide()
                                                                                                   End Sub
                                                                End If
                                                                window.Show()
                                                            End Sub)
        Next
        Return windows
    End Function

    ''' <summary>The map's layers, top first, then its standalone tables.</summary>
    Private Sub ShowLayers()
        ' The choice is kept by position, so after a rebuild the same index is chosen again, which
        ' may be another layer, and it is dropped when out of range.
        Dim chosen = m_layers.SelectedIndex
        m_layers.Items.Clear()
        Dim map = CType(m_host.Map, ESRI.ArcGIS.Carto.Map)
        ' Layers first in the map's order, then standalone tables, all wrapped the same way for
        ' ShowTable.
        For i As Integer = 0 To map.LayerCount - 1
            m_layers.Items.Add(New LayerItem With {.Layer = map.Layer(i)})
        Next
        For i As Integer = 0 To map.StandaloneTableCount - 1
            m_layers.Items.Add(New LayerItem With {.Layer = map.StandaloneTable(i)})
        Next
        If chosen >= 0 AndAlso chosen < m_layers.Items.Count Then m_layers.SelectedIndex = chosen
        ShowTable()
    End Sub

    ''' <summary>
    ''' Wraps a layer or table so the ListBox shows its Name while keeping the object itself.
    ''' </summary>
    Private Class LayerItem
        Public Layer As ESRI.ArcGIS.Carto.ILayer
        Public Overrides Function ToString() As String
            Return Layer.Name
        End Function
    End Class

    ''' <summary>The attribute table of the chosen layer; its selected rows are the layer's selection.</summary>
    Private Sub ShowTable()
        m_showing = True
        ' Cleared first so the old table's columns go even when Table returns Nothing for the new
        ' layer.
        m_table.DataSource = Nothing
        If m_layers.SelectedIndex >= 0 Then
            Dim layer = CType(m_layers.SelectedItem, LayerItem).Layer
            m_table.DataSource = m_host.Table(layer)
            m_table.ClearSelection()
            If TypeOf layer Is ESRI.ArcGIS.Carto.IFeatureSelection Then
                Dim selected = CType(CType(layer, ESRI.ArcGIS.Carto.IFeatureSelection).SelectionSet, ESRI.ArcGIS.Geodatabase.SelectionSet).IDs
                For Each row As DataGridViewRow In m_table.Rows
                    ' Column 0 is taken as the OBJECTID: with a selection set of IDs 2 and 5,
                    ' exactly the rows whose first cell is 2 or 5 are selected.
                    row.Selected = selected.Contains(CInt(row.Cells(0).Value))
                Next
            End If
        End If
        m_showing = False
    End Sub

    ''' <summary>Selecting rows in the table selects those features of the layer.</summary>
    Private Sub SelectFeatures()
        If m_showing OrElse m_layers.SelectedIndex < 0 Then Return
        Dim layer = TryCast(CType(m_layers.SelectedItem, LayerItem).Layer, ESRI.ArcGIS.Carto.IFeatureLayer)
        ' Only feature layers take a selection here; tables and raster layers keep theirs.
        If layer Is Nothing Then Return
        Dim oids = m_table.SelectedRows.Cast(Of DataGridViewRow).Select(Function(r) CInt(r.Cells(0).Value))
        ' The layer's previous selection is replaced by a set built from the OBJECTIDs in the
        ' first cell of each selected row.
        CType(layer, ESRI.ArcGIS.Carto.IFeatureSelection).SelectionSet = New ESRI.ArcGIS.Geodatabase.SelectionSet(layer.FeatureClass, oids)
    End Sub

End Class
