' Adds an ArcMap command that exports the focus map's grid cell parameter data to a ".mod" file.
' OnCreate, which receives the application hook, must run before OnClick, which reads m_app.
' OnClick builds the output paths from the focus map's name and its configured raster folder, and
' reads three XML and XSL file names from configuration. It then hands all of these to
' HMSFunctions.ExportFromGDB and shows the returned message together with the output path.
Imports Microsoft.VisualBasic
Imports System
Imports System.IO
Imports System.Runtime.InteropServices

Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.DataSourcesFile
Imports ESRI.ArcGIS.DataSourcesRaster
Imports ESRI.ArcGIS.DataSourcesGDB
Imports ESRI.ArcGIS.Display
Imports ESRI.ArcGIS.ArcMapUI

''' <summary>
''' ComClass registers the class for COM under the three identifier constants below.
''' </summary>
<ComClass(GridCellParameter.ClassId, GridCellParameter.InterfaceId, GridCellParameter.EventsId)> _
Public Class GridCellParameter
    Inherits ESRI.ArcGIS.Utility.BaseClasses.BaseCommand


    ''' <summary>
    ''' ComClass registers the class under these identifiers.
    ''' </summary>
    Public Const ClassId As String = "A82F3DBB-3A15-44B7-A339-DD74BB8AF38B"
    Public Const InterfaceId As String = "1BBCB630-89CA-4BE4-8341-53EE682D0E21"
    Public Const EventsId As String = "23E4397E-4602-4907-A82D-5D32B7F8D646"

    Private m_app As ESRI.ArcGIS.Framework.IApplication
    Private m_doc As ESRI.ArcGIS.ArcMapUI.IMxDocument
    Private m_map As ESRI.ArcGIS.Carto.IMap
    Private m_activeview As ESRI.ArcGIS.Carto.IActiveView
    Private m_hmsConfig As HMSConfig
    Private m_mousecursor As ESRI.ArcGIS.Framework.IMouseCursor
    Private m_hmsFunctions As New HMSFunctions
    Private m_helpTopic As String
    Private m_utilsGen As ApFramework9.ApUtilsGen = New ApFramework9.ApUtilsGenClass

    ''' <summary>
    ''' Fills the BaseCommand display fields, so a category of Tools gives the name "Tools_Grid Cell
    ''' Parameter File".
    ''' </summary>
    Public Overrides Sub OnCreate(ByVal hook As Object)
        m_app = hook
        m_hmsConfig = New HMSConfig(m_app, True, "hms")
        m_bitmap = Nothing

        m_category = m_hmsConfig.ToolsCategory
        m_caption = "Grid Cell Parameter File"
        m_message = m_caption
        m_name = m_category & "_" & m_caption
        m_toolTip = m_caption
        m_helpFile = helpFileName
        m_helpTopic = apProgMgr.GetFunctionParam(configNodeName, "GridCellParameter", apProgMgr.GetResString(apResId.HelpTopic_NotFound), "")
        ' A missing configured help topic leaves an empty string, so the caption becomes the
        ' topic.
        m_helpTopic = IIf(m_helpTopic = "", m_caption, m_helpTopic)

    End Sub

    Public Overrides Sub OnClick()
        Dim hmsFunctions As New HMSFunctions
        Try

            m_doc = m_app.Document
            m_map = m_doc.FocusMap
            m_activeview = m_map
            ' An unsaved document raises the user-quit code as the exception message, and the
            ' Catch block then stays silent instead of showing an error.
            If Not m_utilsGen.IsDocumentSaved(m_app, "", m_caption, False) Then
                Throw (New System.ApplicationException(ApConstant.User_Quit_Error_Number))
            End If

            m_mousecursor = New MouseCursor
            m_mousecursor.SetCursor(2)

            Dim gdbName As String = apProgMgr.pUtils.GetMapElementName(m_doc, m_map.Name, Nothing)
            Dim workSpaceLocation As String = apProgMgr.GetRasterLocation(configNodeName, m_map.Name)
            Dim xmlName As String = "GIS2HMSTmpFileMod.xml"

            ' Adds a trailing backslash when one is missing, so a location "work" becomes "work\"
            ' before file names are appended.
            workSpaceLocation = IIf(Microsoft.VisualBasic.Right(workSpaceLocation, 1) = "\", workSpaceLocation, workSpaceLocation & "\")

            ' Both outputs share the folder and map element name, so a name of "Basin" gives
            ' "BasinMod.xml" and "Basin.mod".
            Dim xmlLocation As String = workSpaceLocation & gdbName & "Mod.xml"
            Dim gridCellLocation As String = workSpaceLocation & gdbName & ".mod"

            'get xml for gwf
            Dim xmlForXMLDump As String = apProgMgr.GetFunctionParam(configNodeName, "GridCellParameterFile", "XMLForXMLDUMP", "")
            Dim xslForXMLSmart As String = apProgMgr.GetFunctionParam(configNodeName, "GridCellParameterFile", "XSLForXMLSMART", "")
            Dim xslForASCII As String = apProgMgr.GetFunctionParam(configNodeName, "GridCellParameterFile", "XSLForASCII", "")

            ' The returned text is shown as-is; any exception raised during the export reaches the
            ' Catch block instead.
            Dim exportMsg As String = hmsFunctions.ExportFromGDB(xmlName, xmlLocation, gridCellLocation, _
                        xmlForXMLDump, xslForXMLSmart, xslForASCII, workSpaceLocation, m_caption)
            MsgBox(exportMsg & vbNewLine & "Gridcell file location=" & gridCellLocation, , m_caption)
        Catch ex As Exception
            ' The case-insensitive match hides only the user-quit signal, and every other error
            ' message is shown.
            If (StrComp(ex.Message, ApConstant.User_Quit_Error_Number, vbTextCompare) <> 0) Then
                MsgBox(ex.Message, MsgBoxStyle.Information, m_caption)
            End If

        Finally

        End Try
    End Sub
End Class
