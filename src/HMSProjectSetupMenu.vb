' Defines a four-item menu of project setup commands for the ArcGIS desktop applications. When the
' assembly is registered for COM, Reg adds the class to the ArcMap command bars category and
' creates a per-user ArcCatalog premier-toolbar key named after the class key. Unreg undoes both
' steps. GetItemInfo and ItemCount together describe the menu entries.
Imports ESRI.ArcGIS.SystemUI
Imports Microsoft.Win32
Imports System.Runtime.InteropServices

<ComClass("1F4719B8-4B20-48B6-847E-BF3C89C2C3AE", "DD86F9BF-5E20-46E3-8B53-80136E6BA963", "AE73CB95-224F-42D5-9AF6-274339113F0D")> _
Public Class HMSProjectSetupMenu
    Implements IMenuDef

#Region "COM Registration and Unregistration"
    <ComRegisterFunction()> _
    Public Shared Sub Reg(ByVal regKey As String)
        ESRI.ArcGIS.Utility.CATIDs.MxCommandBars.Register(regKey)

        Dim regRoot As String = "Software\ESRI\ArcCatalog\Settings\PremierToolbars\"
        ' The last path segment of the registration key is used, so "CLSID\{X}" gives "{X}". Unreg
        ' derives the same name, so it deletes exactly the key created here.
        Dim menuKey As String = regKey.Substring(regKey.LastIndexOf("\") + 1)
        ' The key is opened writable. If the settings path does not exist, Nothing is returned and
        ' only the category registration takes effect.
        Dim key As RegistryKey = Registry.CurrentUser.OpenSubKey(regRoot, True)
        If Not key Is Nothing Then
            key.CreateSubKey(menuKey).Close()
            key.Close()
        End If
    End Sub

    <ComUnregisterFunction()> _
    Public Shared Sub Unreg(ByVal regKey As String)
        ESRI.ArcGIS.Utility.CATIDs.MxCommandBars.Unregister(regKey)

        Dim regRoot As String = "Software\ESRI\ArcCatalog\Settings\PremierToolbars\"
        Dim menuKey As String = regKey.Substring(regKey.LastIndexOf("\") + 1)
        Dim key As RegistryKey = Registry.CurrentUser.OpenSubKey(regRoot, True)
        If Not key Is Nothing Then
            ' Deletes the subkey that Reg created; an absent one is no error.
            key.DeleteSubKey(menuKey, False)
            key.Close()
        End If
    End Sub
#End Region
    Public ReadOnly Property Caption() As String Implements ESRI.ArcGIS.SystemUI.IMenuDef.Caption
        Get
            Caption = "HMS Project Setup"
        End Get
    End Property
    ''' <summary>
    ''' Positions 0 to 3 must match ItemCount. Group = True starts a new group before the item, so
    ''' item 2 shares a group with item 1, and other positions leave itemDef untouched.
    ''' </summary>
    Public Sub GetItemInfo(ByVal pos As Integer, ByVal itemDef As ESRI.ArcGIS.SystemUI.IItemDef) Implements ESRI.ArcGIS.SystemUI.IMenuDef.GetItemInfo
        Select Case pos
            'Command1 
            Case 0
                itemDef.ID = "QuareVik.DataMgtMain"
                itemDef.Group = True
            Case 1
                itemDef.ID = "QuareVik.StartNewProject"
                itemDef.Group = True
            Case 2
                itemDef.ID = "QuareVik.GenerateProject"
                itemDef.Group = False
            Case 3
                itemDef.ID = "QuareVik.RemoveProject"
                itemDef.Group = True
        End Select

    End Sub

    Public ReadOnly Property ItemCount() As Integer Implements ESRI.ArcGIS.SystemUI.IMenuDef.ItemCount
        Get
            ' This count must equal the number of cases handled in GetItemInfo.
            ItemCount = 4
        End Get
    End Property

    Public ReadOnly Property Name() As String Implements ESRI.ArcGIS.SystemUI.IMenuDef.Name
        Get
            Name = "HMSProjectSetup"
        End Get
    End Property


End Class
