Imports System.Runtime.InteropServices
Imports Microsoft.Win32
Imports ESRI.ArcGIS
Imports ESRI.ArcGIS.SystemUI
Imports ESRI.ArcGIS.ArcMapUI


''' <summary>
''' Menu of the basin-processing commands. Item IDs are command ProgIds and must match registered
''' commands.
''' </summary>
<ComClass("333E3911-12C7-42BD-BD7C-A787A73AFF88", "186FFE1F-C24D-46E5-B0D9-5E5D3F5740D2", "9568DFE6-7180-4028-B53D-06E9106EF1EE")> _
Public Class MenuBasinProcessing
    Implements IMenuDef

#Region " define COM registration for Desktop applications "

    ''' <summary>
    ''' Same registration as the basin-characteristics menu: the MxCommandBars category plus a
    ''' PremierToolbars subkey, created only when that key exists.
    ''' </summary>
    <ComRegisterFunction()> _
        Public Shared Sub Reg(ByVal regKey As String)
        ' for Arc Catalog and Globe Catalog
        ESRI.ArcGIS.Utility.CATIDs.MxCommandBars.Register(regKey)


        'For Catalog- Add the new toolbar object name to the dockable window array. Workaround to make the 
        ' dock window visible.
        'We will remove the new toolbar object name from the array and added it to the array for 
        ' Dockable Window to display it
        'the registry key for the new toolbar in ArcCatalog		
        Dim toolbarKey As String
        Dim regKeyTB As RegistryKey
        Dim ToolbarName As String
        'Get the toolbar name
        ToolbarName = regKey.Substring(regKey.LastIndexOf("\") + 1)
        'Open registry folder as a writable registry key.
        toolbarKey = "Software\ESRI\ArcCatalog\Settings\PremierToolbars\"

        regKeyTB = Registry.CurrentUser.OpenSubKey(toolbarKey, True)

        If Not regKeyTB Is Nothing Then

            'Add the subKey not exist.
            regKeyTB.CreateSubKey(ToolbarName).Close()

            regKeyTB.Close() 'release the parent key
        End If

    End Sub

    ''' <summary>
    ''' Removes the category entry, then the PremierToolbars subkey; an absent subkey, when
    ''' registration never created it, is no error.
    ''' </summary>
    <ComUnregisterFunction()> _
    Public Shared Sub Unreg(ByVal regKey As String)

        'Remove the toolbar from Arc Catalog's and Globe Catalog's toolbar registry key
        ESRI.ArcGIS.Utility.CATIDs.MxCommandBars.Unregister(regKey)

        'For Catalog- Remove the new toolbar object name to the dockable window array.
        Dim toolbarKey As String
        Dim regKeyTB As RegistryKey
        Dim ToolbarName As String
        'Get the toolbar name
        ToolbarName = regKey.Substring(regKey.LastIndexOf("\") + 1)

        toolbarKey = "Software\ESRI\ArcCatalog\Settings\PremierToolbars\"

        regKeyTB = Registry.CurrentUser.OpenSubKey(toolbarKey, True)
        If Not regKeyTB Is Nothing Then
            regKeyTB.DeleteSubKey(ToolbarName, False)

            regKeyTB.Close()

        End If

    End Sub
#End Region

    ''' <summary>
    ''' Public parameterless constructor required for COM creation.
    ''' </summary>
    Public Sub New()

    End Sub

    Public ReadOnly Property Caption() As String Implements ESRI.ArcGIS.SystemUI.IMenuDef.Caption
        Get
            Return "Basin Processing"
        End Get
    End Property

    ''' <summary>
    ''' Group = True starts a new group at positions 1 and 4.
    ''' </summary>
    Public Sub GetItemInfo(ByVal pos As Integer, ByVal itemDef As ESRI.ArcGIS.SystemUI.IItemDef) Implements ESRI.ArcGIS.SystemUI.IMenuDef.GetItemInfo
        'Add commands
        Select Case pos
            'Basin Processing
            Case 0
                itemDef.ID = "QuareVik.DataMgtBasinProcessing"
                itemDef.Group = False
                'Basin Merge
            Case 1
                itemDef.ID = "QuareVik.BasinMerge"
                itemDef.Group = True
                'River Merge
            Case 2
                itemDef.ID = "QuareVik.RiverMerge"
                itemDef.Group = False
            Case 3
                itemDef.ID = "QuareVik.BasinSplit"
                itemDef.Group = False
            Case 4
                itemDef.ID = "QuareVik.ImportBatchPoints"
                itemDef.Group = True
            Case 5
                itemDef.ID = "QuareVik.BatchPointsDelineate"
                itemDef.Group = False
        End Select
    End Sub

    ''' <summary>
    ''' The menu asks GetItemInfo for positions 0 through 5.
    ''' </summary>
    Public ReadOnly Property ItemCount() As Integer Implements ESRI.ArcGIS.SystemUI.IMenuDef.ItemCount
        Get
            Return 6
        End Get
    End Property

    Public ReadOnly Property Name() As String Implements ESRI.ArcGIS.SystemUI.IMenuDef.Name
        Get
            Return "BasinProcessing"
        End Get
    End Property
End Class
