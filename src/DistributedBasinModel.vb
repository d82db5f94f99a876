' Exports a basin model when the command is clicked. OnCreate must run first: it stores the
' application hook and the caption that OnClick uses for titles and messages. OnClick requires a
' saved map document and builds the output paths in the focus map's configured raster folder. It
' reads three XML/XSL settings and passes them to ExportFromGDB, then shows the returned text with
' the .basin path. A user quit is signalled by an exception carrying the quit error number, which
' the handler ignores silently.
Option Strict Off
Option Explicit On

Imports System.Data.SqlClient
Imports ESRI.ArcGIS.Catalog
Imports ESRI.ArcGIS.CatalogUI
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Geodatabase
Imports System.Runtime.InteropServices
Imports ESRI.ArcGIS.Framework
Imports System.IO
Imports System.Math
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Geoprocessor
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.DataSourcesFile
Imports System.Xml

''' <summary>
''' The three GUID constants give this class its COM identity, so changing any of them registers it
''' as a different COM class.
''' </summary>
<ComClass(DistributedBasinModel.ClassId, DistributedBasinModel.InterfaceId, DistributedBasinModel.EventsId)> _
Public Class DistributedBasinModel
    Inherits ESRI.ArcGIS.Utility.BaseClasses.BaseCommand

    Public Const ClassId As String = "9DC09373-0E15-418F-8A94-433383E6D857"
    Public Const InterfaceId As String = "F91DB424-2857-4077-BAA2-92633A17D125"
    Public Const EventsId As String = "8228A83C-01A8-4149-9711-BA4E14769C1C"

    ''' <summary>
    ''' These view fields are refreshed from the application's current document on each click, so
    ''' they follow whichever map has focus at that time.
    ''' </summary>
    Dim m_app As IApplication
    Dim m_doc As IMxDocument
    Dim m_map As IMap
    Dim m_activeview As IActiveView

    Dim m_hmsConfig As HMSConfig
    Dim m_mousecursor As IMouseCursor
    Dim m_hmsFunctions As New HMSFunctions
    Dim m_helpTopic As String
    Dim m_utilsGen As New ApFramework9.ApUtilsGen

    Public Sub New()
        MyBase.New()
    End Sub
    Public Overrides Sub OnCreate(ByVal hook As Object)
        m_app = CType(hook, IApplication)
        m_hmsConfig = New HMSConfig(m_app, True, "hms")
        m_bitmap = Nothing
        m_category = m_hmsConfig.ToolsCategory ' localizable text
        m_caption = "Distributed Basin Model" 'localizable text
        m_message = "Distributed Basin Model" 'localizable text 
        m_name = m_category & "_" & m_caption
        m_toolTip = m_caption 'localizable text
        m_helpFile = ApConfig.helpFileName

        ' Reads the help topic from the DistributedBasinModel configuration entry, using a key
        ' fetched from the resource strings.
        m_helpTopic = ApConfig.apProgMgr.GetFunctionParam(ApConfig.configNodeName, "DistributedBasinModel", ApConfig.apProgMgr.GetResString(CType(102, ApFramework9.ApKeyConstants)), "")
        ' An empty setting falls back to the caption, so a missing entry yields "Distributed Basin
        ' Model".
        m_helpTopic = IIf(m_helpTopic = "", m_caption, m_helpTopic)
    End Sub

    Public Overrides Sub OnClick()
        Dim pHMSFunctions As New HMSFunctions
        Dim sXMLFileName As String
        Dim sXMLPathName As String
        Dim sArcPathName As String
        Dim sStorePath As String
        Dim sName As String
        Dim sXMLForASCII As String
        Dim sXSLForASCII As String
        Dim sXSLForXMLSMART As String

        Try

            m_doc = CType(m_app.Document, IMxDocument)
            m_map = m_doc.FocusMap
            m_activeview = CType(m_map, IActiveView)

            ' An unsaved document stops the command by throwing the quit error number as the
            ' message, which the handler below recognises and suppresses.
            If m_utilsGen.IsDocumentSaved(m_app, "", m_caption, False) = False Then
                Throw New System.ApplicationException(CStr(ApConstant.User_Quit_Error_Number))
            End If

            Me.m_mousecursor = New MouseCursor
            m_mousecursor.SetCursor(2)

            ' The map element name is the prefix for both output files.
            sName = ApConfig.apProgMgr.pUtils.GetMapElementName(m_doc, m_map.Name, Nothing)

            '   Get tmpFolder path
            sStorePath = ApConfig.apProgMgr.GetRasterLocation(ApConfig.configNodeName, m_map.Name)
            sXMLFileName = "GIS2HMSTmpFileBasin.xml"

            ' Adds a trailing backslash when missing, e.g. "D:\work" with name "Main" gives
            ' "D:\work\MainBasin.xml" and "D:\work\Main.basin".
            sStorePath = IIf(Microsoft.VisualBasic.Right(sStorePath, 1) = "\", sStorePath, sStorePath & "\")
            sXMLPathName = sStorePath & sName & "Basin.xml"
            sArcPathName = sStorePath & sName & ".basin"

            ' Each setting comes back empty when the configuration lacks it.
            sXMLForASCII = ApConfig.apProgMgr.GetFunctionParam(ApConfig.configNodeName, "DistributedBasinModel", "XMLForXMLDUMP", "")
            sXSLForXMLSMART = ApConfig.apProgMgr.GetFunctionParam(ApConfig.configNodeName, "DistributedBasinModel", "XSLForXMLSMART", "")
            sXSLForASCII = ApConfig.apProgMgr.GetFunctionParam(ApConfig.configNodeName, "DistributedBasinModel", "XSLForASCII", "")

            MsgBox(pHMSFunctions.ExportFromGDB(sXMLFileName, sXMLPathName, sArcPathName, sXMLForASCII, sXSLForXMLSMART, sXSLForASCII, sStorePath, m_caption) & vbCrLf & "Basin file location=" & sArcPathName, MsgBoxStyle.OkOnly, m_caption)
        Catch ex As Exception
            ' Compared as text, so only the quit sentinel stays silent and every other error is
            ' shown.
            If StrComp(ex.Message, CStr(ApConstant.User_Quit_Error_Number), CompareMethod.Text) <> 0 Then
                MsgBox(ex.Message, MsgBoxStyle.Information, m_caption)
            End If
            Exit Sub
        Finally

        End Try
    End Sub

End Class
