Imports Example

Public Class MenuTests

    <Fact>
    Public Sub ProjectToolbarHasItsFiveMenusWithTheItemsTheyName()
        Dim host As New Host
        ' Toolbars are picked by display name, and BuildItems expands a toolbar into its entries
        ' in order; an entry whose Menu is set is a sub-menu.
        Dim project = host.Toolbars().Single(Function(t) t.Name = "BrinoDor Project View")
        Dim items = host.BuildItems(project)
        ' Only entries with a Menu are kept, so this checks which top-level entries are sub-menus
        ' and also their order.
        Assert.Equal({"Basin Processing", "Basin Characteristics", "Hydrologic Parameters", "HMS", "Utility"},
                     items.Where(Function(e) e.Menu IsNot Nothing).Select(Function(e) e.Caption).ToArray())
        Assert.Equal({"River Slope", "Basin Slope", "Longest Flow Path", "Basin Centroid", "Centroid Elevation", "Centroidal Flow Path"},
                     items.Single(Function(e) e.Caption = "Basin Characteristics").Items.Select(Function(e) e.Caption).ToArray())
        ' The HMS menu holds its legend sub-menu; IDs that no class has are left out.
        Dim hms = items.Single(Function(e) e.Caption = "HMS")
        ' The legend must appear as a nested sub-menu inside HMS, not as a plain command.
        Assert.Contains(hms.Items, Function(e) e.ID = "QuareVik.MenuHMSLegend" AndAlso e.Menu IsNot Nothing)
        Assert.DoesNotContain(hms.Items, Function(e) e.ID = "QuareVik.MapToHMSUnits")
        Dim main = host.Toolbars().Single(Function(t) t.Name = "BrinoDor Main View")
        ' Index 0 checks that the project setup command comes first on the main toolbar.
        Assert.Equal("HMS Project Setup", host.BuildItems(main)(0).Caption)
    End Sub

    ''' <summary>
    ''' A bare IItemDef for GetItemInfo to fill in, so the test can read back the ID that each menu
    ''' position reports.
    ''' </summary>
    Private Class ItemDef
        Implements ESRI.ArcGIS.SystemUI.IItemDef
        Public Property ID() As String Implements ESRI.ArcGIS.SystemUI.IItemDef.ID
        Public Property Group() As Boolean Implements ESRI.ArcGIS.SystemUI.IItemDef.Group
    End Class

    <Fact>
    Public Sub EveryPositionTheHostAsksForGetsAnItem()
        For Each def As ESRI.ArcGIS.SystemUI.IMenuDef In {New QuareVik.HMSProjectSetupMenu, New QuareVik.MenuHydrologicParam, New QuareVik.MenuUtility}
            For pos = 0 To def.ItemCount - 1
                Dim item As New ItemDef
                def.GetItemInfo(pos, item)
                ' The message names the menu's caption and the position, so a failure points at
                ' the exact slot that has no ID.
                Assert.False(String.IsNullOrEmpty(item.ID), def.Caption & " position " & pos)
            Next
        Next
    End Sub

    <Fact>
    Public Sub UnregisteringWhenTheToolbarSubkeyWasNeverCreatedSucceeds()
        ' The ArcCatalog toolbar key is there; the menus' own subkeys under it are not.
        Microsoft.Win32.Registry.CurrentUser.CreateSubKey("Software\ESRI\ArcCatalog\Settings\PremierToolbars").Close()
        ' The test passes as long as none of these four calls throws. Each call gets the class's
        ' CLSID key path written out as registry text.
        QuareVik.MenuUtility.Unreg("HKEY_CLASSES_ROOT\CLSID\{" & QuareVik.MenuUtility.ClassId & "}")
        QuareVik.MenuBasinCharacteristics.Unreg("HKEY_CLASSES_ROOT\CLSID\{799AF38A-E577-4039-874B-360BAA6900FF}")
        QuareVik.MenuHMS.Unreg("HKEY_CLASSES_ROOT\CLSID\{A48AEE81-94D7-4786-9BE2-085C4670B1B4}")
        QuareVik.MenuHMSLegend.Unreg("HKEY_CLASSES_ROOT\CLSID\{A48AEE81-94D7-4786-9BE2-085C4670B1B5}")
    End Sub

End Class
