' Adds an ArcMap command that reads the hydrologic-parameter control-layer list from the framework
' configuration and passes it to the shared layer-finding routine. OnCreate must run before
' OnClick, since it stores the application hook and sets the caption. OnClick reaches the
' document, the focus map and the program-manager extension through that hook. It ends early if
' the extension or the CONTROLLAYERS node is missing. Otherwise it flags each configured layer and
' calls ApConfig.findLayers, showing any error except the user-quit marker in a message box.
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
''' The ComClass attribute uses the three constants below, giving the command fixed COM class,
''' interface and events identifiers. Changing them makes it a different component to ArcMap.
''' </summary>
<ComClass(DataMgtHydroParams.ClassId, DataMgtHydroParams.InterfaceId, DataMgtHydroParams.EventsId)> _
Public Class DataMgtHydroParams : Inherits ESRI.ArcGIS.Utility.BaseClasses.BaseCommand

#Region "COM GUIDs"
    Public Const ClassId As String = "CBC26DB3-E2BA-403D-BFA0-CD185F4424FA"
    Public Const InterfaceId As String = "05946154-1C75-4866-A6C9-CF56B591492F"
    Public Const EventsId As String = "19E05B2B-C5A5-41CF-838F-0A27B61E953C"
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

        ' This class only reads ToolsCategory from the configuration object.
        m_hmsConfig = New HMSConfig(m_app, True, "hms")

        m_bitmap = Nothing
        m_category = m_hmsConfig.ToolsCategory
        m_caption = "Data Management"
        m_message = "Data Management Hydrologic Parameters"

        ' The command name is category, underscore, caption, so a category "HMS" would give
        ' "HMS_Data Management".
        m_name = m_category & "_" & m_caption
        m_toolTip = m_caption
        m_helpFile = ApConfig.helpFileName


        ' This lookup uses the DataManagementHydroParams node and falls back to the message text
        ' when empty. The last assignment replaces the result, so the topic is always "Data
        ' Management".
        m_helpTopic = ApConfig.apProgMgr.GetFunctionParam(ApConfig.configNodeName(""), "DataManagementHydroParams", ApConfig.apProgMgr.GetResString(ApKeyConstants.aphelpTopic), "")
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
            ' m_app comes from OnCreate; the focus map is kept both as the map and as the active
            ' view.
            m_map = m_doc.FocusMap
            m_activeview = m_map

            'set the cursor
            m_mousecursor = New MouseCursorClass
            m_mousecursor.SetCursor(2)

            'make sure the program manager is loaded
            uidExtensionClass = New UIDClass
            uidExtensionClass.Value = "ApFramework9.ApProgWorkMgr"
            ' The program-manager extension is found by its ProgID, and all configuration and
            ' layer calls below use it.
            Dim pxApp As ApProgWorkMgr = m_app.FindExtensionByCLSID(uidExtensionClass)

            ' If the extension is not loaded, a message is shown and no layer work is done.
            If pxApp Is Nothing Then
                ApConfigBasic.ShowMsg("ApFramework9.ApProgWorkMgr is not loaded.", MsgBoxStyle.OkOnly, "", False, -1L)
                Exit Sub
            End If

            'get the control layers
            Dim pXlayers As MSXML2.IXMLDOMNode = pxApp.GetFunctionParamNode(ApConfig.configNodeName(""), "DataManagementHydroParameters", "ApLayers[@TagName='CONTROLLAYERS']", "")

            ' An absent CONTROLLAYERS node simply ends the click without calling findLayers.
            If Not pXlayers Is Nothing Then

                'loop thru the layers and set the catch properties
                Dim pcatchLayers As ApFramework9.ApLayers = pxApp.GetApLayers(pXlayers, "TagName")
                ' Each layer gets ForInput and AllowNull set before the collection reaches
                ' findLayers. The help anchor sent with it is "Data_Management", from the trimmed
                ' fixed topic with its space replaced by an underscore.
                For Each pcatchLayer As ApFramework9.ApLayer In pcatchLayers
                    pcatchLayer.ForInput = True
                    pcatchLayer.AllowNull = True
                Next

                'find the relevant layers for the tool
                ApConfig.findLayers(pcatchLayers, m_caption, "", 1, ApConfigBasic.getAppPath() & ApConfig.helpFileName & "::/GARNEMEX-GeoHMS4.2.htm#" & Replace(Trim(m_helpTopic), " ", "_"), pxApp.iProgDebug, "", ApConfig.configNodeName("BrinoDor.xml"))

            End If

        Catch ex As Exception

            ' StrComp in text mode makes the check case-insensitive. The user-quit message is
            ' ignored, and other messages are shown titled with the caption.
            If StrComp(ex.Message, ApConstant.User_Quit_Error_Number, CompareMethod.Text) <> 0 Then
                MsgBox(ex.Message, MsgBoxStyle.Information, m_caption)
            End If

        Finally


        End Try

    End Sub

End Class
