' Defines two ArcGIS menus named Utility. The host builds each one by reading Caption, Name and
' ItemCount, then calling GetItemInfo once per position to learn each item's command ID and
' grouping. Each class registers itself through its COM register and unregister functions. Reg
' adds the class to the MxCommandBars category and creates a subkey under the current user's
' ArcCatalog PremierToolbars settings, and Unreg reverses both steps. The two classes share
' identical registration code; MenuUtility lists four commands and MenuUtilityMain lists one.
Imports ESRI.ArcGIS.SystemUI
Imports ESRI.ArcGIS.Utility.CATIDs
Imports System.Runtime.InteropServices
Imports Microsoft.Win32


''' <summary>
''' Four-item Utility menu.
''' </summary>
Public Class MenuUtility
    Implements ESRI.ArcGIS.SystemUI.IMenuDef


    Public Const ClassId As String = "C00445E3-B39B-438A-AE11-275B598BFE48"
    Public Const InterfaceId As String = "ADD97E28-D879-49A7-8C94-B99B04B21681"
    Public Const EventsId As String = "C6CD0525-E195-4271-9770-D2846C3D7FAB"

#Region "COM Registration Function"
    <ComRegisterFunction()> _
        Public Shared Sub Reg(ByVal regKey As String)

        MxCommandBars.Register(regKey)
        Dim strParse As String
        Dim strSubKey As String
        Dim key As RegistryKey
        ' Keeps only the text after the last backslash, so "HKEY_CLASSES_ROOT\CLSID\{guid}" yields
        ' "{guid}"; with no backslash, LastIndexOf returns -1 and the whole string is kept.
        strParse = regKey.Substring(regKey.LastIndexOf("\") + 1)
        strSubKey = "Software\ESRI\ArcCatalog\Settings\PremierToolbars\"
        ' Opened writable so a subkey can be added; when the settings key does not exist,
        ' OpenSubKey returns Nothing and the toolbar entry is skipped rather than created.
        key = Registry.CurrentUser.OpenSubKey(strSubKey, True)
        If Not key Is Nothing Then
            ' CreateSubKey opens an existing subkey instead of failing, so registering twice is
            ' harmless; the returned handle is closed at once because no values are written.
            key.CreateSubKey(strParse).Close()
            key.Close()
        End If
    End Sub

    <ComUnregisterFunction()> _
    Public Shared Sub Unreg(ByVal regKey As String)
        MxCommandBars.Unregister(regKey)
        Dim strParse As String
        Dim strSubKey As String
        Dim key As RegistryKey
        strParse = regKey.Substring(regKey.LastIndexOf("\") + 1)
        strSubKey = "Software\ESRI\ArcCatalog\Settings\PremierToolbars\"
        key = Registry.CurrentUser.OpenSubKey(strSubKey, True)
        If Not key Is Nothing Then
            ' An absent subkey, when Reg did not run for the same user, is no error.
            key.DeleteSubKey(strParse, False)
            key.Close()
        End If

    End Sub
#End Region

    Public ReadOnly Property Caption() As String Implements ESRI.ArcGIS.SystemUI.IMenuDef.Caption
        Get
            ' Caption is the text shown on the menu and Name identifies it; both classes return
            ' "Utility" for each.
            Caption = "Utility"
        End Get
    End Property

    Public Sub GetItemInfo(ByVal pos As Integer, ByVal itemDef As ESRI.ArcGIS.SystemUI.IItemDef) Implements ESRI.ArcGIS.SystemUI.IMenuDef.GetItemInfo
        ' Positions outside 0 to 3 match no case and leave itemDef unchanged.
        Select Case pos
            Case 0 ' Generate Parameters Grid
                itemDef.ID = "QuareVik.GenerateParamGrids"
                ' Group = True starts a new group, so a separator precedes this item.
                itemDef.Group = True
            Case 1
                itemDef.ID = "QuareVik.FeaturesToRaster"
                itemDef.Group = True
            Case 2
                itemDef.ID = "QuareVik.GageThiessenPolygon"
                ' False keeps this command in the same group as the one above, with no separator
                ' between them.
                itemDef.Group = False
            Case 3
                itemDef.ID = "QuareVik.AddLatLong"
                itemDef.Group = True
        End Select
    End Sub

    Public ReadOnly Property ItemCount() As Integer Implements ESRI.ArcGIS.SystemUI.IMenuDef.ItemCount
        Get
            ' The host asks GetItemInfo for positions 0 through ItemCount - 1, so this must cover
            ' the highest case, 3.
            ItemCount = 4
        End Get
    End Property

    Public ReadOnly Property Name() As String Implements ESRI.ArcGIS.SystemUI.IMenuDef.Name
        Get
            Name = "Utility"
        End Get
    End Property

End Class

''' <summary>
''' Single-item menu with the same caption and name as MenuUtility and the same registration steps,
''' pointing at one command.
''' </summary>
Public Class MenuUtilityMain
    Implements ESRI.ArcGIS.SystemUI.IMenuDef


    Public Const ClassId As String = "64DAADF1-CA4C-4983-83F7-177C88BF018F"
    Public Const InterfaceId As String = "BF21CB20-6D07-44CF-A645-F1F349847911"
    Public Const EventsId As String = "E2ABC608-94E0-41BF-9D87-764E4DF45A95"

#Region "COM Registration Function"
    <ComRegisterFunction()> _
        Public Shared Sub Reg(ByVal regKey As String)

        MxCommandBars.Register(regKey)
        Dim strParse As String
        Dim strSubKey As String
        Dim key As RegistryKey
        strParse = regKey.Substring(regKey.LastIndexOf("\") + 1)
        strSubKey = "Software\ESRI\ArcCatalog\Settings\PremierToolbars\"
        key = Registry.CurrentUser.OpenSubKey(strSubKey, True)
        If Not key Is Nothing Then
            key.CreateSubKey(strParse).Close()
            key.Close()
        End If
    End Sub

    <ComUnregisterFunction()> _
    Public Shared Sub Unreg(ByVal regKey As String)
        MxCommandBars.Unregister(regKey)
        Dim strParse As String
        Dim strSubKey As String
        Dim key As RegistryKey
        strParse = regKey.Substring(regKey.LastIndexOf("\") + 1)
        strSubKey = "Software\ESRI\ArcCatalog\Settings\PremierToolbars\"
        key = Registry.CurrentUser.OpenSubKey(strSubKey, True)
        If Not key Is Nothing Then
            key.DeleteSubKey(strParse, False)
            key.Close()
        End If

    End Sub
#End Region

    Public ReadOnly Property Caption() As String Implements ESRI.ArcGIS.SystemUI.IMenuDef.Caption
        Get
            Caption = "Utility"
        End Get
    End Property

    Public Sub GetItemInfo(ByVal pos As Integer, ByVal itemDef As ESRI.ArcGIS.SystemUI.IItemDef) Implements ESRI.ArcGIS.SystemUI.IMenuDef.GetItemInfo
        ' Only position 0 is filled, matching ItemCount = 1.
        Select Case pos
            Case 0
                itemDef.ID = "QuareVik.DataMgtMain"
                itemDef.Group = True
        End Select
    End Sub

    Public ReadOnly Property ItemCount() As Integer Implements ESRI.ArcGIS.SystemUI.IMenuDef.ItemCount
        Get
            ItemCount = 1
        End Get
    End Property

    Public ReadOnly Property Name() As String Implements ESRI.ArcGIS.SystemUI.IMenuDef.Name
        Get
            Name = "Utility"
        End Get
    End Property

End Class
