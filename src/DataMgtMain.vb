' Adds an ArcMap command that reads the main-view control-layer list from the framework
' configuration and hands it to the shared layer-finding routine. OnCreate stores the application
' hook and the caption that OnClick later depends on. OnClick goes through the hook to the
' document, the focus map and the program-manager extension. It returns early when the extension
' or the CONTROLLAYERS node is missing. Otherwise it flags every configured layer before calling
' ApConfig.findLayers, and it shows any error other than the user-quit marker in a message box.
Option Strict Off
Option Explicit On

Imports MSXML2
Imports System.Windows.Forms
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.esriSystem
Imports ApFramework9

''' <summary>
''' The ComClass attribute takes the identifiers below, so the command registers with COM under
''' fixed class, interface and events IDs. Any change to them makes ArcMap load a different
''' component.
''' </summary>
<ComClass(DataMgtMain.ClassId, DataMgtMain.InterfaceId, DataMgtMain.EventsId)> _
Public Class DataMgtMain : Inherits ESRI.ArcGIS.Utility.BaseClasses.BaseCommand

#Region "COM GUIDs"
    Public Const ClassId As String = "2A17877D-752D-4832-9647-0E3497AA1E4B"
    Public Const InterfaceId As String = "15D1C80E-3505-4AD0-8E02-63C97C26FB1D"
    Public Const EventsId As String = "2A536474-7547-4E34-A0FF-0323983CF784"
#End Region

    Private m_app As IApplication
    Private m_doc As IMxDocument
    Private m_map As IMap
    Private m_activeview As IActiveView
    Private m_hmsConfig As HMSConfig
    Private m_mousecursor As IMouseCursor

    Private m_hmsFunctions As New HMSFunctions
    Private m_helpTopic As String
    Private m_utilsGen As New ApUtilsGen

    ''' <summary>
    ''' Method to initialize the class within the hook object of arcgis
    ''' </summary>
    ''' <param name="hook"></param>
    ''' <remarks></remarks>
    Public Overrides Sub OnCreate(ByVal hook As Object)

        m_app = hook

        ' The configuration object is used in this class only for ToolsCategory.
        m_hmsConfig = New HMSConfig(m_app, True, "hms")

        m_bitmap = Nothing
        m_category = m_hmsConfig.ToolsCategory
        m_caption = "Data Management"
        m_message = "Data Management Main View"
        ' Joining category and caption with an underscore means a category "HMS" would give
        ' "HMS_Data Management".
        m_name = m_category & "_" & m_caption
        m_toolTip = m_caption
        m_helpFile = ApConfig.helpFileName

        ' The topic is looked up under the DataManagementMainView node and defaults to the message
        ' text when empty. The next line overwrites it, so the topic is always "Data Management".
        m_helpTopic = ApConfig.apProgMgr.GetFunctionParam(ApConfig.configNodeName(""), "DataManagementMainView", ApConfig.apProgMgr.GetResString(ApKeyConstants.aphelpTopic), "")
        m_helpTopic = IIf(m_helpTopic = "", m_message, m_helpTopic)
        m_helpTopic = "Data Management"

    End Sub

    ''' <summary>
    ''' Method to invoke when the tool is clicked
    ''' </summary>
    ''' <remarks></remarks>
    Public Overrides Sub OnClick()

        Dim uidExtensionClass As New UIDClass

        Try

            'set the active view of the map object
            m_doc = m_app.Document
            ' This relies on the hook stored in OnCreate; the focus map is saved as both map and
            ' active view.
            m_map = m_doc.FocusMap
            m_activeview = m_map

            'set the cursor
            m_mousecursor = New MouseCursorClass
            m_mousecursor.SetCursor(2)

            'make sure the program manager is loaded
            uidExtensionClass = New UIDClass
            uidExtensionClass.Value = "ApFramework9.ApProgWorkMgr"
            ' The program-manager extension is located by its ProgID, and the configuration and
            ' layer calls that follow all depend on it.
            Dim pxApp As ApProgWorkMgr = m_app.FindExtensionByCLSID(uidExtensionClass)

            ' A missing extension produces a message and ends the click with no layers processed.
            If pxApp Is Nothing Then
                ApConfigBasic.ShowMsg("ApFramework9.ApProgWorkMgr is not loaded.", MsgBoxStyle.OkOnly, "", False, -1L)
                Exit Sub
            End If

            'get the control layers
            Dim pXlayers As MSXML2.IXMLDOMNode = pxApp.GetFunctionParamNode(ApConfig.configNodeName(""), "DataManagementMainView", "ApLayers[@TagName='CONTROLLAYERS']", "")

            ' When no CONTROLLAYERS node is configured, the command stops here without calling
            ' findLayers.
            If Not pXlayers Is Nothing Then

                'loop thru the layers and set the catch properties
                Dim pcatchLayers As ApFramework9.ApLayers = pxApp.GetApLayers(pXlayers, "TagName")
                ' ForInput and AllowNull are set on every layer before findLayers gets the
                ' collection. The help anchor passed along is "Data_Management", built by trimming
                ' the fixed topic and replacing its space with an underscore.
                For Each pcatchLayer As ApFramework9.ApLayer In pcatchLayers
                    pcatchLayer.ForInput = True
                    pcatchLayer.AllowNull = True
                Next

                'find the relevant layers for the tool
                ApConfig.findLayers(pcatchLayers, m_caption, "", 1, ApConfigBasic.getAppPath() & ApConfig.helpFileName & "::/GARNEMEX-GeoHMS4.2.htm#" & Replace(Trim(m_helpTopic), " ", "_"), pxApp.iProgDebug, "", ApConfig.configNodeName("BrinoDor.xml"))

            End If

        Catch ex As Exception

            ' The comparison ignores case. The user-quit message is suppressed, and any other
            ' error text is shown under the caption.
            If StrComp(ex.Message, ApConstant.User_Quit_Error_Number, CompareMethod.Text) <> 0 Then
                MsgBox(ex.Message, MsgBoxStyle.Information, m_caption)
            End If

        Finally


        End Try

    End Sub

End Class
