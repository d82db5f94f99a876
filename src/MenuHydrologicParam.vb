' Defines a twelve-item menu captioned Hydrologic Parameters and registers it as a COM class. Reg
' puts the class in the command-bar component category and, when the per-user PremierToolbars key
' exists, adds a subkey named after the final segment of the registration key; Unreg removes both.
' The framework reads ItemCount and calls GetItemInfo for each position from 0 to 11 to get the
' command ID and grouping.
Imports ESRI.ArcGIS.SystemUI
<ComClass("AB7206DD-8718-477E-B66B-1CC53EA6B9C0", "B02EBFC2-BD1A-466D-AB5D-D26EF8E437FD", "B030AC4D-7BE7-4CED-8012-034F92DE0A40")> _
Public Class MenuHydrologicParam
    Implements IMenuDef

#Region "COM Registration Function(s)"
    <System.Runtime.InteropServices.ComRegisterFunction()> _
    Public Shared Sub Reg(ByVal regKey As String)

        'Register the control with the Commandbars collection
        ESRI.ArcGIS.Utility.CATIDs.MxCommandBars.Register(regKey)

        'Register the Menu with the Integrated Resource (this will show in the Custommize, Toolbars dailog)
        Dim subKeyName As String
        Dim key As Microsoft.Win32.RegistryKey
        ' A regKey ending in "\{X}" gives "{X}"; with no backslash the full string is kept,
        ' because LastIndexOf returns -1 and -1 + 1 = 0.
        Dim id As String = regKey.Substring(regKey.LastIndexOf("\") + 1)
        subKeyName = "Software\ESRI\ArcCatalog\Settings\PremierToolbars\"
        key = Microsoft.Win32.Registry.CurrentUser.OpenSubKey(subKeyName, True)
        ' Skipped when the key is missing, so registration still succeeds without the toolbar
        ' listing.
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
        ' Must match the id computed in Reg for the delete to reach the same subkey.
        Dim id As String = regKey.Substring(regKey.LastIndexOf("\") + 1)
        subKeyName = "Software\ESRI\ArcCatalog\Settings\PremierToolbars\"
        key = Microsoft.Win32.Registry.CurrentUser.OpenSubKey(subKeyName, True)
        If (Not key Is Nothing) Then
            ' An absent subkey is no error.
            key.DeleteSubKey(id, False)
            key.Close()
        End If

    End Sub
#End Region


    Public ReadOnly Property Caption() As String Implements ESRI.ArcGIS.SystemUI.IMenuDef.Caption
        Get
            Caption = "Hydrologic Parameters"
        End Get
    End Property

    Public Sub GetItemInfo(ByVal pos As Integer, ByVal itemDef As ESRI.ArcGIS.SystemUI.IItemDef) Implements ESRI.ArcGIS.SystemUI.IMenuDef.GetItemInfo
        ' Group = True begins a new group, shown with a separator above the item; with this table
        ' groups start at positions 0, 1, 2, 4, 5, 7 and 11. A pos outside 0 to 11 leaves itemDef
        ' unchanged.
        Select Case pos
            Case 0 : itemDef.ID = "QuareVik.DataMgtHydroParams" : itemDef.Group = True
            Case 1 : itemDef.ID = "QuareVik.StandardHMSProcess" : itemDef.Group = True
            Case 2 : itemDef.ID = "QuareVik.ReachAutoName" : itemDef.Group = True
            Case 3 : itemDef.ID = "QuareVik.BasinAutoName" : itemDef.Group = False
            Case 4
                itemDef.ID = "QuareVik.ModclarkProcess"
                itemDef.Group = True
            Case 5 : itemDef.ID = "QuareVik.ComputeHMSParams" : itemDef.Group = True
            Case 6 : itemDef.ID = "QuareVik.ComputeHMSParamsVector" : itemDef.Group = False
            Case 7
                itemDef.ID = "QuareVik.MuskingumCunge"
                itemDef.Group = True
            Case 8 : itemDef.ID = "QuareVik.TR55Segments" : itemDef.Group = False
            Case 9 : itemDef.ID = "QuareVik.TR55SegmentsParam" : itemDef.Group = False
            Case 10 : itemDef.ID = "QuareVik.TR55ExportTt" : itemDef.Group = False
            Case 11 : itemDef.ID = "QuareVik.CNLagMethod" : itemDef.Group = True

        End Select
    End Sub

    ''' <summary>
    ''' Equals the last case, 11, plus one; adding an item needs both a new case and a higher count.
    ''' </summary>
    Public ReadOnly Property ItemCount() As Integer Implements ESRI.ArcGIS.SystemUI.IMenuDef.ItemCount
        Get
            ItemCount = 12
        End Get
    End Property

    Public ReadOnly Property Name() As String Implements ESRI.ArcGIS.SystemUI.IMenuDef.Name
        Get
            ' Name returns the same text as Caption.
            Name = "Hydrologic Parameters"
        End Get
    End Property
End Class
