' Adds an ArcMap command that reads the HMS control-layer list from the framework configuration
' and hands it to the shared layer-finding routine. OnCreate stores the application hook and sets
' the caption, and OnClick depends on both. OnClick uses the hook to reach the document, the focus
' map and the program-manager extension. It stops early when the extension or the CONTROLLAYERS
' node is absent. Otherwise it flags each layer before calling ApConfig.findLayers, and it reports
' errors in a message box unless the message is the user-quit marker.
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
''' The ComClass attribute takes the identifiers declared below, so the command registers with COM
''' under fixed class, interface and events IDs. Altering them changes the component ArcMap loads.
''' </summary>
<ComClass(DataMgtHMS.ClassId, DataMgtHMS.InterfaceId, DataMgtHMS.EventsId)> _
Public Class DataMgtHMS : Inherits ESRI.ArcGIS.Utility.BaseClasses.BaseCommand

#Region "COM GUIDs"
    Public Const ClassId As String = "F6835239-A984-477E-9578-D16CBD201D0E"
    Public Const InterfaceId As String = "06C4E411-003D-4B3D-9DA5-A3A31CCF9E6B"
    Public Const EventsId As String = "EF1E3674-37CD-4165-A484-5F432A617DB6"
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

        ' Here the configuration object is only used to supply ToolsCategory.
        m_hmsConfig = New HMSConfig(m_app, True, "hms")

        m_bitmap = Nothing
        m_category = m_hmsConfig.ToolsCategory
        m_caption = "Data Management"
        m_message = "Data Management HMS"
        ' Category and caption are joined with an underscore, so a category "HMS" would give
        ' "HMS_Data Management".
        m_name = m_category & "_" & m_caption
        m_toolTip = m_caption
        m_helpFile = ApConfig.helpFileName

        ' The topic is read from the DataManagementHMS node and replaced by the message text when
        ' empty. The following line overwrites it regardless, so the topic is always "Data
        ' Management".
        m_helpTopic = ApConfig.apProgMgr.GetFunctionParam(ApConfig.configNodeName(""), "DataManagementHMS", ApConfig.apProgMgr.GetResString(ApKeyConstants.aphelpTopic), "")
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
            ' The hook stored by OnCreate is needed here; the focus map is stored as both map and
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
            ' layer calls below all go through it.
            Dim pxApp As ApProgWorkMgr = m_app.FindExtensionByCLSID(uidExtensionClass)

            ' When the extension is not loaded, the user is told and the click ends without
            ' touching any layers.
            If pxApp Is Nothing Then
                ApConfigBasic.ShowMsg("ApFramework9.ApProgWorkMgr is not loaded.", MsgBoxStyle.OkOnly, "", False, -1L)
                Exit Sub
            End If

            'get the control layers
            Dim pXlayers As MSXML2.IXMLDOMNode = pxApp.GetFunctionParamNode(ApConfig.configNodeName(""), "DataManagementHMS", "ApLayers[@TagName='CONTROLLAYERS']", "")

            ' Without a CONTROLLAYERS node the command does nothing more and findLayers is not
            ' called.
            If Not pXlayers Is Nothing Then

                'loop thru the layers and set the catch properties
                Dim pcatchLayers As ApFramework9.ApLayers = pxApp.GetApLayers(pXlayers, "TagName")
                ' Every layer is marked ForInput and AllowNull before findLayers receives the
                ' collection. The help anchor passed there is "Data_Management", made by trimming
                ' the fixed topic and replacing its space with an underscore.
                For Each pcatchLayer As ApFramework9.ApLayer In pcatchLayers
                    pcatchLayer.ForInput = True
                    pcatchLayer.AllowNull = True
                Next

                'find the relevant layers for the tool
                ApConfig.findLayers(pcatchLayers, m_caption, "", 1, ApConfigBasic.getAppPath() & ApConfig.helpFileName & "::/GARNEMEX-GeoHMS4.2.htm#" & Replace(Trim(m_helpTopic), " ", "_"), pxApp.iProgDebug, "", ApConfig.configNodeName("BrinoDor.xml"))

            End If

        Catch ex As Exception

            ' The text-mode comparison ignores case. A message equal to the user-quit constant is
            ' swallowed, and anything else appears in a box titled with the caption.
            If StrComp(ex.Message, ApConstant.User_Quit_Error_Number, CompareMethod.Text) <> 0 Then
                MsgBox(ex.Message, MsgBoxStyle.Information, m_caption)
            End If

        Finally


        End Try

    End Sub

End Class
