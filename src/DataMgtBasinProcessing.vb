' Adds an ArcMap command that reads the basin-processing control-layer list from the framework
' configuration and passes it to the shared layer-finding routine. OnCreate must run first,
' because it stores the application hook and sets the caption that OnClick later relies on.
' OnClick uses that hook to reach the document, the focus map and the program-manager extension.
' If the extension or the CONTROLLAYERS node is missing, the click ends early. Otherwise every
' configured layer is flagged before ApConfig.findLayers receives the collection, and errors are
' reported in a message box unless they carry the user-quit marker.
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
''' The ComClass attribute uses the three constants below, so the command registers with COM under
''' fixed class, interface and events identifiers. Changing any of them makes ArcMap see a different
''' component.
''' </summary>
<ComClass(DataMgtBasinProcessing.ClassId, DataMgtBasinProcessing.InterfaceId, DataMgtBasinProcessing.EventsId)> _
Public Class DataMgtBasinProcessing : Inherits ESRI.ArcGIS.Utility.BaseClasses.BaseCommand

#Region "COM GUIDs"
    Public Const ClassId As String = "CADAB72D-9B26-4690-8715-8153C01F793A"
    Public Const InterfaceId As String = "AB6C62C6-2992-4A15-A7C1-CA6A566B06DC"
    Public Const EventsId As String = "E2EDAF4A-4BAB-42B6-9BF2-B869F940FD18"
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

        ' In this class the configuration object is only read for ToolsCategory.
        m_hmsConfig = New HMSConfig(m_app, True, "hms")

        m_bitmap = Nothing
        m_category = m_hmsConfig.ToolsCategory
        m_caption = "Data Management"
        m_message = "Data Management Basin Processing"
        ' The internal name joins category and caption with an underscore, so a category "HMS"
        ' would give "HMS_Data Management".
        m_name = m_category & "_" & m_caption
        m_toolTip = m_caption
        m_helpFile = ApConfig.helpFileName

        ' The topic is first looked up under the DataManagementBasinProcessing node and falls back
        ' to the message text when empty. The next assignment replaces both results, so OnClick
        ' always works with "Data Management".
        m_helpTopic = ApConfig.apProgMgr.GetFunctionParam(ApConfig.configNodeName(""), "DataManagementBasinProcessing", ApConfig.apProgMgr.GetResString(ApKeyConstants.aphelpTopic), "")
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
            ' m_app is only set in OnCreate, so this line needs OnCreate to have run; the focus
            ' map is also kept as the active view.
            m_map = m_doc.FocusMap
            m_activeview = m_map

            'set the cursor
            m_mousecursor = New MouseCursorClass
            m_mousecursor.SetCursor(2)

            'make sure the program manager is loaded
            uidExtensionClass = New UIDClass
            uidExtensionClass.Value = "ApFramework9.ApProgWorkMgr"
            ' The program-manager extension is found by its ProgID string, and every later step
            ' uses it for configuration and layer lookup.
            Dim pxApp As ApProgWorkMgr = m_app.FindExtensionByCLSID(uidExtensionClass)

            ' Without the extension the user sees a message and nothing else happens.
            If pxApp Is Nothing Then
                ApConfigBasic.ShowMsg("ApFramework9.ApProgWorkMgr is not loaded.", MsgBoxStyle.OkOnly, "", False, -1L)
                Exit Sub
            End If

            'get the control layers
            Dim pXlayers As MSXML2.IXMLDOMNode = pxApp.GetFunctionParamNode(ApConfig.configNodeName(""), "DataManagementBasinProcessing", "ApLayers[@TagName='CONTROLLAYERS']", "")

            ' A missing CONTROLLAYERS node is not treated as an error; the click just ends without
            ' calling findLayers.
            If Not pXlayers Is Nothing Then

                'loop thru the layers and set the catch properties
                Dim pcatchLayers As ApFramework9.ApLayers = pxApp.GetApLayers(pXlayers, "TagName")
                ' Each layer gets ForInput and AllowNull set before the collection is handed on.
                ' The help link passed with it ends in the anchor "Data_Management", because Trim
                ' and Replace turn the fixed topic's space into an underscore.
                For Each pcatchLayer As ApFramework9.ApLayer In pcatchLayers
                    pcatchLayer.ForInput = True
                    pcatchLayer.AllowNull = True
                Next

                'find the relevant layers for the tool
                ApConfig.findLayers(pcatchLayers, m_caption, "", 1, ApConfigBasic.getAppPath() & ApConfig.helpFileName & "::/GARNEMEX-GeoHMS4.2.htm#" & Replace(Trim(m_helpTopic), " ", "_"), pxApp.iProgDebug, "", ApConfig.configNodeName("BrinoDor.xml"))

            End If

        Catch ex As Exception

            ' StrComp in text mode ignores case. An exception whose message matches the user-quit
            ' constant is dropped silently, and any other message is shown with the caption as
            ' title.
            If StrComp(ex.Message, ApConstant.User_Quit_Error_Number, CompareMethod.Text) <> 0 Then
                MsgBox(ex.Message, MsgBoxStyle.Information, m_caption)
            End If

        Finally


        End Try

    End Sub

End Class
