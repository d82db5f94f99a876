' Stand-in for ArcObjects (ESRI.ArcGIS.Utility, ESRI.ArcGIS.ADF): BaseCommand and the component
' category classes that the extension's COM registration functions call. There is no registry of
' components here: the host finds the extension's classes by ProgID, so registering does nothing.
Namespace ESRI.ArcGIS.Utility.CATIDs

    Public NotInheritable Class MxCommandBars
        Public Shared Sub Register(ByVal regKey As String)
        End Sub
        Public Shared Sub Unregister(ByVal regKey As String)
        End Sub
    End Class

    Public NotInheritable Class MxCommands
        Public Shared Sub Register(ByVal regKey As String)
        End Sub
        Public Shared Sub Unregister(ByVal regKey As String)
        End Sub
    End Class

    Public NotInheritable Class MxDockableWindows
        Public Shared Sub Register(ByVal regKey As String)
        End Sub
        Public Shared Sub Unregister(ByVal regKey As String)
        End Sub
    End Class

End Namespace

Namespace ESRI.ArcGIS.ADF.CATIDs

    Public NotInheritable Class MxCommands
        Public Shared Sub Register(ByVal regKey As String)
        End Sub
        Public Shared Sub Unregister(ByVal regKey As String)
        End Sub
    End Class

End Namespace

Namespace ESRI.ArcGIS.Utility.BaseClasses

    ''' <summary>
    ''' Base of the extension's commands: the fields a subclass sets in OnCreate are what the
    ''' host shows (caption, category, tooltip, ...).
    ''' </summary>
    Public MustInherit Class BaseCommand
        Implements ESRI.ArcGIS.SystemUI.ICommand

        Protected m_bitmap As System.Drawing.Bitmap
        Protected m_caption As String
        Protected m_category As String
        Protected m_helpFile As String
        Protected m_helpID As Integer
        Protected m_message As String
        Protected m_name As String
        Protected m_toolTip As String
        Protected m_enabled As Boolean = True
        Protected m_checked As Boolean

        ''' <summary>
        ''' This stub has only the empty constructor, while the ArcObjects BaseCommand also has one
        ''' that takes the bitmap, caption, category, help, message, name and tooltip.
        ''' </summary>
        Public Sub New()
        End Sub

        Public Overridable ReadOnly Property Bitmap() As Integer Implements ESRI.ArcGIS.SystemUI.ICommand.Bitmap
            Get
                ' This is always 0 here, whatever m_bitmap holds, while the ArcObjects BaseCommand
                ' returns a handle to the bitmap that a subclass sets.
                Return 0
            End Get
        End Property
        Public Overridable ReadOnly Property Caption() As String Implements ESRI.ArcGIS.SystemUI.ICommand.Caption
            Get
                Return m_caption
            End Get
        End Property
        Public Overridable ReadOnly Property Category() As String Implements ESRI.ArcGIS.SystemUI.ICommand.Category
            Get
                Return m_category
            End Get
        End Property
        Public Overridable ReadOnly Property Checked() As Boolean Implements ESRI.ArcGIS.SystemUI.ICommand.Checked
            Get
                Return m_checked
            End Get
        End Property
        Public Overridable ReadOnly Property Enabled() As Boolean Implements ESRI.ArcGIS.SystemUI.ICommand.Enabled
            Get
                Return m_enabled
            End Get
        End Property
        Public Overridable ReadOnly Property HelpContextID() As Integer Implements ESRI.ArcGIS.SystemUI.ICommand.HelpContextID
            Get
                Return m_helpID
            End Get
        End Property
        Public Overridable ReadOnly Property HelpFile() As String Implements ESRI.ArcGIS.SystemUI.ICommand.HelpFile
            Get
                Return m_helpFile
            End Get
        End Property
        Public Overridable ReadOnly Property Message() As String Implements ESRI.ArcGIS.SystemUI.ICommand.Message
            Get
                Return m_message
            End Get
        End Property
        Public Overridable ReadOnly Property Name() As String Implements ESRI.ArcGIS.SystemUI.ICommand.Name
            Get
                Return m_name
            End Get
        End Property
        Public Overridable ReadOnly Property Tooltip() As String Implements ESRI.ArcGIS.SystemUI.ICommand.Tooltip
            Get
                Return m_toolTip
            End Get
        End Property
        Public MustOverride Sub OnClick() Implements ESRI.ArcGIS.SystemUI.ICommand.OnClick
        Public MustOverride Sub OnCreate(ByVal hook As Object) Implements ESRI.ArcGIS.SystemUI.ICommand.OnCreate
    End Class

End Namespace
