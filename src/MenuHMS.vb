' Defines a 16-position menu captioned HMS for the ArcGIS command-bar framework and registers it
' as a COM class. Reg adds the class to the command-bar component category and, when the per-user
' PremierToolbars key exists, creates a subkey named after the last segment of the registration
' key; Unreg reverses both. The framework reads ItemCount, then calls GetItemInfo once per
' position to learn which command ID fills it and where groups begin.
Imports ESRI.ArcGIS.SystemUI
<ComClass("A48AEE81-94D7-4786-9BE2-085C4670B1B4", "BB64026D-04F3-4381-99C7-784A594A0C7B", "F359A742-65D2-456A-94F4-1A01F0F24D90")> _
Public Class MenuHMS
    Implements IMenuDef

#Region "COM Registration Function(s)"
    <System.Runtime.InteropServices.ComRegisterFunction()> _
    Public Shared Sub Reg(ByVal regKey As String)

        'Register the control with the Commandbars collection
        ESRI.ArcGIS.Utility.CATIDs.MxCommandBars.Register(regKey)

        'Register the Menu with the Integrated Resource (this will show in the Custommize, Toolbars dailog)
        Dim subKeyName As String
        Dim key As Microsoft.Win32.RegistryKey
        ' Takes the text after the last backslash of regKey, so a key ending in "CLSID\{X}" gives
        ' "{X}"; with no backslash LastIndexOf returns -1, and -1 + 1 = 0 keeps the whole string.
        Dim id As String = regKey.Substring(regKey.LastIndexOf("\") + 1)
        subKeyName = "Software\ESRI\ArcCatalog\Settings\PremierToolbars\"
        ' Opened writable; OpenSubKey returns Nothing when the key is missing, and then only the
        ' category registration takes effect.
        key = Microsoft.Win32.Registry.CurrentUser.OpenSubKey(subKeyName, True)
        If (Not key Is Nothing) Then
            ' Nothing is written into the new subkey, so it is closed at once.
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
        ' Derived exactly as in Reg, so the subkey deleted is the one Reg created.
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
            Caption = "HMS"
        End Get
    End Property

    ''' <summary>
    ''' Positions run from 0 to ItemCount - 1, and any pos without a case leaves itemDef unchanged.
    ''' Group = True marks an item as the first of a new group, which the menu shows with a
    ''' separator above it.
    ''' </summary>
    Public Sub GetItemInfo(ByVal pos As Integer, ByVal itemDef As ESRI.ArcGIS.SystemUI.IItemDef) Implements ESRI.ArcGIS.SystemUI.IMenuDef.GetItemInfo
        Select Case pos
            Case 0 : itemDef.ID = "QuareVik.DataMgtHMS" : itemDef.Group = True
            Case 1 : itemDef.ID = "QuareVik.MapToHMSUnits" : itemDef.Group = True
            Case 2 : itemDef.ID = "QuareVik.HMSCheckData" : itemDef.Group = True
            Case 3 : itemDef.ID = "QuareVik.HMSSchematicTopo" : itemDef.Group = False
            Case 4 : itemDef.ID = "QuareVik.MenuHMSLegend" : itemDef.Group = False
            Case 5 : itemDef.ID = "QuareVik.AddCoordinates" : itemDef.Group = True
            Case 6 : itemDef.ID = "QuareVik.PrepareDataForModelExport" : itemDef.Group = True
            Case 7 : itemDef.ID = "QuareVik.MenuBackgroundMap" : itemDef.Group = False
            Case 8 : itemDef.ID = "QuareVik.GridCellParameter" : itemDef.Group = False
            Case 9 : itemDef.ID = "QuareVik.LumpedBasinModel" : itemDef.Group = False
            Case 10 : itemDef.ID = "QuareVik.GenerateASCIIGrid" : itemDef.Group = False
            Case 11 : itemDef.ID = "QuareVik.AsciiToDSS" : itemDef.Group = False

            Case 12 : itemDef.ID = "QuareVik.MenuMetModel" : itemDef.Group = True
            ' Position 13 sets neither ID nor Group, yet ItemCount still counts it among the 16
            ' positions.
            Case 13 'SPACER

            Case 14 : itemDef.ID = "QuareVik.HMSProjectSetup" : itemDef.Group = False

            Case 15 : itemDef.ID = "QuareVik.ImportBasinFile" : itemDef.Group = True

        End Select
    End Sub

    ''' <summary>
    ''' Must equal the highest handled position plus one, 15 + 1 = 16, or trailing items are never
    ''' requested.
    ''' </summary>
    Public ReadOnly Property ItemCount() As Integer Implements ESRI.ArcGIS.SystemUI.IMenuDef.ItemCount
        Get
            ItemCount = 16
        End Get
    End Property

    Public ReadOnly Property Name() As String Implements ESRI.ArcGIS.SystemUI.IMenuDef.Name
        Get
            Name = "HMS"
        End Get
    End Property
End Class
