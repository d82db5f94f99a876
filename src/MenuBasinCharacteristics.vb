Imports System.Runtime.InteropServices
Imports Microsoft.Win32
Imports ESRI.ArcGIS
Imports ESRI.ArcGIS.SystemUI
Imports ESRI.ArcGIS.ArcMapUI


''' <summary>
''' Menu of the basin-characteristics commands. Each ID in GetItemInfo must match a registered
''' command ProgId, in the same form as "QuareVik.IntersectPolygons".
''' </summary>
<ComClass("799AF38A-E577-4039-874B-360BAA6900FF", "A9776A5A-B062-42E5-BDED-FF254364BBEE", "6D6B7964-FF29-4E65-A990-8976050125F7")> _
Public Class MenuBasinCharacteristics
    Implements IMenuDef


#Region " define COM registration for Desktop applications "
    ''' <summary>
    ''' Registers the menu in the MxCommandBars category, then adds an empty subkey under the
    ''' current user's ArcCatalog PremierToolbars key. Nothing is created when that parent key is
    ''' missing. CreateSubKey opens an existing subkey, so registering twice does not fail.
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
        ' The name is the text after the last backslash of regKey, so "A\B\{id}" gives "{id}".
        ' With no backslash, LastIndexOf returns -1 and the whole string is used.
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
    ''' Removes the category entry, then the PremierToolbars subkey; an absent subkey is no error.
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
        If Not (regKeyTB Is Nothing) Then
            regKeyTB.DeleteSubKey(ToolbarName, False)

            regKeyTB.Close()

        End If

    End Sub
#End Region

    ''' <summary>
    ''' COM needs a public parameterless constructor to create the menu.
    ''' </summary>
    Public Sub New()

    End Sub

    Public ReadOnly Property Caption() As String Implements ESRI.ArcGIS.SystemUI.IMenuDef.Caption
        Get
            Return "Basin Characteristics"
        End Get
    End Property

    ''' <summary>
    ''' pos runs from 0 to ItemCount - 1. Group = True starts a new group at that item, here at
    ''' positions 1 and 3.
    ''' </summary>
    Public Sub GetItemInfo(ByVal pos As Integer, ByVal itemDef As ESRI.ArcGIS.SystemUI.IItemDef) Implements ESRI.ArcGIS.SystemUI.IMenuDef.GetItemInfo
        'Add commands
        Select Case pos
            'Basin Charact
            Case 0
                itemDef.ID = "QuareVik.DataMgtBasinCharact"
                itemDef.Group = False
                'river Length
            Case 1
                itemDef.ID = "QuareVik.RiverLength"
                itemDef.Group = True
                'River Slope
            Case 2
                itemDef.ID = "QuareVik.RiverSlope"
                itemDef.Group = False
            Case 3
                itemDef.ID = "QuareVik.BasinSlope"
                itemDef.Group = True
            Case 4
                itemDef.ID = "QuareVik.LongestFlowPath"
                itemDef.Group = False
            Case 5
                itemDef.ID = "QuareVik.BasinCentroid"
                itemDef.Group = False

            Case 6
                itemDef.ID = "QuareVik.CentroidElevationUpdate"
                itemDef.Group = False
            Case 7
                itemDef.ID = "QuareVik.CentroidalFlowPath"
                itemDef.Group = False

        End Select
    End Sub

    ''' <summary>
    ''' Must match the positions handled in GetItemInfo. 8 covers cases 0 to 7.
    ''' </summary>
    Public ReadOnly Property ItemCount() As Integer Implements ESRI.ArcGIS.SystemUI.IMenuDef.ItemCount
        Get
            Return 8
        End Get
    End Property

    Public ReadOnly Property Name() As String Implements ESRI.ArcGIS.SystemUI.IMenuDef.Name
        Get
            Return "BasinCharacteristics"
        End Get
    End Property
End Class
