' Defines two ArcGIS toolbars as COM classes. Each class lists its commands and menus by position
' and registers itself in the command-bar category and under a per-user ArcCatalog settings key.
' During COM registration, Reg and Unreg add or remove the class in both places. At run time the
' framework reads ItemCount and then calls GetItemInfo once for each position from 0 to ItemCount
' minus one. Both classes repeat the same registration code and differ only in their item lists,
' captions and names.
Option Strict Off
Option Explicit On

#Region "Toolbar"

<ComClass("C4CBDD8A-F8EF-42EA-A392-5B0D6A5F2DCC", "3808972A-32B5-4C25-9434-8BCD0A7AB0A0", "16BD5769-BF7C-4064-8933-A967B42B7273")> _
Public Class ToolBar
    Implements ESRI.ArcGIS.SystemUI.IToolBarDef

#Region "COM Registration Function(s)"
    ''' <summary>
    ''' Runs when the assembly is registered for COM. regKey is the class's registry path, so the
    ''' text after its last backslash is the class ID in braces. For example,
    ''' "HKEY_CLASSES_ROOT\CLSID\{C4CBDD8A-F8EF-42EA-A392-5B0D6A5F2DCC}" yields
    ''' "{C4CBDD8A-F8EF-42EA-A392-5B0D6A5F2DCC}".
    ''' </summary>
    <System.Runtime.InteropServices.ComRegisterFunction()> _
    Public Shared Sub Reg(ByVal regKey As String)
        ' The category entry is written before the per-user key is checked, so it is added even
        ' when the PremierToolbars key below does not exist.
        ESRI.ArcGIS.Utility.CATIDs.MxCommandBars.Register(regKey)

        ' If regKey holds no backslash, LastIndexOf gives -1, so the substring starts at 0 and the
        ' whole string is used.
        Dim ToolbarName As String = _
          regKey.Substring(regKey.LastIndexOf("\") + 1)
        Const sub_key As String = "Software\ESRI\ArcCatalog\Settings\PremierToolbars\"
        Dim regToolbar As Microsoft.Win32.RegistryKey
        ' OpenSubKey returns Nothing when the key is absent for the current user, and then nothing
        ' is written. The toolbar is only added to that list when the key already exists.
        regToolbar = _
          Microsoft.Win32.Registry.CurrentUser.OpenSubKey( _
          sub_key, True)
        If Not regToolbar Is Nothing Then
            ' CreateSubKey opens the subkey if it is already there, so registering twice does not
            ' fail. The returned key is closed at once because only its existence is needed.
            regToolbar.CreateSubKey(ToolbarName).Close()
            regToolbar.Close()
        End If

    End Sub

    ''' <summary>
    ''' Reverses Reg: the category entry is removed first, then the per-user subkey with the same
    ''' class-ID name.
    ''' </summary>
    <System.Runtime.InteropServices.ComUnregisterFunction()> _
    Public Shared Sub Unreg(ByVal regKey As String)
        ESRI.ArcGIS.Utility.CATIDs.MxCommandBars.Unregister(regKey)

        'Remove from ArcCatalog toolbar
        Dim ToolbarName As String = _
          regKey.Substring(regKey.LastIndexOf("\") + 1)
        Const sub_key As String = "Software\ESRI\ArcCatalog\Settings\PremierToolbars\"
        Dim regToolbar As Microsoft.Win32.RegistryKey
        regToolbar = _
          Microsoft.Win32.Registry.CurrentUser.OpenSubKey( _
          sub_key, True)
        If Not regToolbar Is Nothing Then
            ' The subkey named after this class ID is deleted; an absent one is no error.
            regToolbar.DeleteSubKey(ToolbarName, False)
            regToolbar.Close()
        End If

    End Sub

#End Region

    Public Sub GetItemInfo(ByVal pos As Integer, ByVal itemDef As ESRI.ArcGIS.SystemUI.IItemDef) Implements ESRI.ArcGIS.SystemUI.IToolBarDef.GetItemInfo
        ' Each position maps to one item ID that the framework resolves to a registered command or
        ' menu. Group set to False puts no separator before the item. A position outside 0 to 3
        ' leaves itemDef unchanged.
        Select Case pos

            Case 0
                itemDef.ID = "QuareVik.HMSProjectSetupMenu"
                itemDef.Group = False
            Case 1
                itemDef.ID = "QuareVik.AddProjectPoints"
                itemDef.Group = False
            Case 2
                itemDef.ID = "QuareVik.IdentifyContributingArea"
                itemDef.Group = False
            Case 3
                itemDef.ID = "QuareVik.help"
                itemDef.Group = False
        End Select
    End Sub

    ''' <summary>
    ''' The framework asks for positions 0 to 3.
    ''' </summary>
    ReadOnly Property Itemcount() As Integer Implements ESRI.ArcGIS.SystemUI.IToolBarDef.ItemCount
        Get
            ' Must equal the number of Case branches in GetItemInfo. Raising it without adding a
            ' Case leaves the extra positions with no ID.
            Itemcount = 4
        End Get
    End Property

    ''' <summary>
    ''' Caption is the text the user sees for the toolbar, while name below is its identifier. The
    ''' two strings differ only by the trailing " 9".
    ''' </summary>
    ReadOnly Property Caption() As String Implements ESRI.ArcGIS.SystemUI.IToolBarDef.Caption
        Get
            Caption = "BrinoDor Main View 9"
        End Get
    End Property

    ReadOnly Property name() As String Implements ESRI.ArcGIS.SystemUI.IToolBarDef.Name
        Get
            name = "BrinoDor Main View"
        End Get
    End Property

End Class
#End Region

#Region "Toolbar Projects"

''' <summary>
''' Registers exactly as ToolBar does, under its own class ID, but lists ten items instead of four.
''' </summary>
<ComClass("D3C7FE6A-5C87-4DD2-B034-294EA69A1777", "BF03CE60-508A-47DE-91CC-947F681C2CB0", "1DF60762-573C-4F2B-A982-8D6B3FF90206")> _
Public Class ToolbarProject
    Implements ESRI.ArcGIS.SystemUI.IToolBarDef


#Region "COM Registration Function(s)"
    <System.Runtime.InteropServices.ComRegisterFunction()> _
    Public Shared Sub Reg(ByVal regKey As String)
        ESRI.ArcGIS.Utility.CATIDs.MxCommandBars.Register(regKey)

        Dim ToolbarName As String = _
          regKey.Substring(regKey.LastIndexOf("\") + 1)
        Const sub_key As String = "Software\ESRI\ArcCatalog\Settings\PremierToolbars\"
        Dim regToolbar As Microsoft.Win32.RegistryKey
        regToolbar = _
          Microsoft.Win32.Registry.CurrentUser.OpenSubKey( _
          sub_key, True)
        If Not regToolbar Is Nothing Then
            regToolbar.CreateSubKey(ToolbarName).Close()
            regToolbar.Close()
        End If

    End Sub

    <System.Runtime.InteropServices.ComUnregisterFunction()> _
    Public Shared Sub Unreg(ByVal regKey As String)
        ESRI.ArcGIS.Utility.CATIDs.MxCommandBars.Unregister(regKey)

        'Remove from ArcCatalog toolbar
        Dim ToolbarName As String = _
          regKey.Substring(regKey.LastIndexOf("\") + 1)
        Const sub_key As String = "Software\ESRI\ArcCatalog\Settings\PremierToolbars\"
        Dim regToolbar As Microsoft.Win32.RegistryKey
        regToolbar = _
          Microsoft.Win32.Registry.CurrentUser.OpenSubKey( _
          sub_key, True)
        If Not regToolbar Is Nothing Then
            regToolbar.DeleteSubKey(ToolbarName, False)
            regToolbar.Close()
        End If

    End Sub

#End Region

    Public Sub GetItemInfo(ByVal pos As Integer, ByVal itemDef As ESRI.ArcGIS.SystemUI.IItemDef) Implements ESRI.ArcGIS.SystemUI.IToolBarDef.GetItemInfo
        ' Items appear on the toolbar in position order. Moving one means renumbering the Cases,
        ' and the count returned by Itemcount must stay at 10 to cover positions 0 to 9.
        Select Case pos

            Case 0
                itemDef.ID = "QuareVik.MenuBasinProcessing"
                itemDef.Group = False
            Case 1
                itemDef.ID = "QuareVik.MenuBasinCharacteristics"
                itemDef.Group = False
            Case 2
                itemDef.ID = "QuareVik.MenuHydrologicParam"
                itemDef.Group = False
            Case 3
                itemDef.ID = "QuareVik.MenuHMS"
                itemDef.Group = False
            Case 4
                itemDef.ID = "QuareVik.MenuUtility"
                itemDef.Group = False
            Case 5
                itemDef.ID = "QuareVik.RiverSplitTool"
                itemDef.Group = False
            Case 6
                itemDef.ID = "QuareVik.RiverProfileTool"
                itemDef.Group = False
            Case 7
                itemDef.ID = "QuareVik.LongestFpInteractive"
                itemDef.Group = False
            Case 8
                itemDef.ID = "QuareVik.RunDSSVue"
                itemDef.Group = False
            Case 9
                itemDef.ID = "QuareVik.Help"
                itemDef.Group = False

        End Select
    End Sub

    ReadOnly Property Itemcount() As Integer Implements ESRI.ArcGIS.SystemUI.IToolBarDef.ItemCount
        Get
            ' Ten items, matching Cases 0 to 9 in GetItemInfo; a position beyond 9 would get no
            ' ID.
            Itemcount = 10
        End Get
    End Property

    ReadOnly Property Caption() As String Implements ESRI.ArcGIS.SystemUI.IToolBarDef.Caption
        Get
            Caption = "BrinoDor Project View 9"
        End Get
    End Property

    ReadOnly Property name() As String Implements ESRI.ArcGIS.SystemUI.IToolBarDef.Name
        Get
            name = "BrinoDor Project View"
        End Get
    End Property

End Class
#End Region
