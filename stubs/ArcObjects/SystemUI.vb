' Stand-in for ArcObjects (ESRI.ArcGIS.SystemUI): the command, menu and toolbar definitions that
' ArcMap asks the extension's classes for. Only the members the extension and the example use.
Namespace ESRI.ArcGIS.SystemUI

    Public Interface ICommand
        ReadOnly Property Bitmap() As Integer
        ReadOnly Property Caption() As String
        ReadOnly Property Category() As String
        ReadOnly Property Checked() As Boolean
        ReadOnly Property Enabled() As Boolean
        ReadOnly Property HelpContextID() As Integer
        ReadOnly Property HelpFile() As String
        ReadOnly Property Message() As String
        ReadOnly Property Name() As String
        Sub OnClick()
        Sub OnCreate(ByVal hook As Object)
        ReadOnly Property Tooltip() As String
    End Interface

    ''' <summary>
    ''' ArcObjects' IItemDef also has a SubType property, which this stub leaves out.
    ''' </summary>
    Public Interface IItemDef
        Property ID() As String
        Property Group() As Boolean
    End Interface

    Public Interface IMenuDef
        ReadOnly Property Caption() As String
        Sub GetItemInfo(ByVal pos As Integer, ByVal itemDef As IItemDef)
        ReadOnly Property ItemCount() As Integer
        ReadOnly Property Name() As String
    End Interface

    Public Interface IToolBarDef
        ReadOnly Property Caption() As String
        Sub GetItemInfo(ByVal pos As Integer, ByVal itemDef As IItemDef)
        ReadOnly Property ItemCount() As Integer
        ReadOnly Property Name() As String
    End Interface

End Namespace
