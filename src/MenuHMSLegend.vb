' Defines a two-item menu captioned Toggle HMS Legend and registers it as a COM class. Reg and
' Unreg add and remove the class in the command-bar component category and in the per-user
' PremierToolbars key. The framework fills the menu by reading ItemCount, then calling GetItemInfo
' for positions 0 and 1.
Imports ESRI.ArcGIS.SystemUI
<ComClass("4B28946E-EC20-45F1-8AE7-B1D5C688B2E3", "75E8EDEE-F6F7-4922-91C2-7C3ABA2FC108", "864D4474-4FC5-4492-BC39-9B71C7C94F6D")> _
Public Class MenuHMSLegend
    Implements IMenuDef

#Region "COM Registration Function(s)"
    <System.Runtime.InteropServices.ComRegisterFunction()> _
    Public Shared Sub Reg(ByVal regKey As String)

        'Register the control with the Commandbars collection
        ESRI.ArcGIS.Utility.CATIDs.MxCommandBars.Register(regKey)

        'Register the Menu with the Integrated Resource (this will show in the Custommize, Toolbars dailog)
        Dim subKeyName As String
        Dim key As Microsoft.Win32.RegistryKey
        ' The subkey name is the part of regKey after its last backslash; Unreg derives it the
        ' same way, so the two stay paired.
        Dim id As String = regKey.Substring(regKey.LastIndexOf("\") + 1)
        subKeyName = "Software\ESRI\ArcCatalog\Settings\PremierToolbars\"
        ' If the PremierToolbars key is absent, OpenSubKey returns Nothing and only the category
        ' registration takes effect.
        key = Microsoft.Win32.Registry.CurrentUser.OpenSubKey(subKeyName, True)
        If (Not key Is Nothing) Then
            key.CreateSubKey(id).Close()
            key.Close()
        End If

    End Sub

    <System.Runtime.InteropServices.ComUnregisterFunction()> _
    Public Shared Sub Unreg(ByVal regKey As String)

        'Unregister the control with the CommandBars collection
        ESRI.ArcGIS.Utility.CATIDs.MxCommandBars.Unregister(regKey)

        'Remove Integrated Resource tree node
        Dim subKeyName As String
        Dim key As Microsoft.Win32.RegistryKey
        Dim id As String = regKey.Substring(regKey.LastIndexOf("\") + 1)
        subKeyName = "Software\ESRI\ArcCatalog\Settings\PremierToolbars\"
        key = Microsoft.Win32.Registry.CurrentUser.OpenSubKey(subKeyName, True)
        If (Not key Is Nothing) Then
            ' An absent subkey, when Reg did not run for the same user, is no error.
            key.DeleteSubKey(id, False)
            key.Close()
        End If

    End Sub
#End Region


    Public ReadOnly Property Caption() As String Implements ESRI.ArcGIS.SystemUI.IMenuDef.Caption
        Get
            Caption = "Toggle HMS Legend"
        End Get
    End Property

    Public Sub GetItemInfo(ByVal pos As Integer, ByVal itemDef As ESRI.ArcGIS.SystemUI.IItemDef) Implements ESRI.ArcGIS.SystemUI.IMenuDef.GetItemInfo
        ' Both items have Group = False, so neither starts a new group; a pos other than 0 or 1
        ' leaves itemDef unchanged.
        Select Case pos
            Case 0
                itemDef.ID = "QuareVik.HMSLegend"
                itemDef.Group = False
            Case 1
                itemDef.ID = "QuareVik.HMSLegendRegular"
                itemDef.Group = False

        End Select
    End Sub

    ''' <summary>
    ''' Must match the two cases in GetItemInfo.
    ''' </summary>
    Public ReadOnly Property ItemCount() As Integer Implements ESRI.ArcGIS.SystemUI.IMenuDef.ItemCount
        Get
            ItemCount = 2
        End Get
    End Property

    Public ReadOnly Property Name() As String Implements ESRI.ArcGIS.SystemUI.IMenuDef.Name
        Get
            ' Name and Caption return different strings here; the text shown on the menu is the
            ' Caption.
            Name = "MenuHMSLegend"
        End Get
    End Property
End Class
