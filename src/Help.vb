' Adds an ArcMap command that opens the application's help file. OnCreate sets the display fields
' from the hook. OnClick looks up the ApFramework9.ApProgWorkMgr extension through the application
' and asks its utilities to open the help file.
Imports Microsoft.VisualBasic
Imports System.Runtime.InteropServices

Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Display
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.ADF
Imports ESRI.ArcGIS.esriSystem
<ComClass(Help.ClassId, Help.InterfaceId, Help.EventsId)> _
Public Class Help
    Inherits ESRI.ArcGIS.Utility.BaseClasses.BaseCommand


    ''' <summary>
    ''' ComClass registers the class under these identifiers.
    ''' </summary>
    Public Const ClassId As String = "3F6D5634-A15B-4B18-B5CE-DC936F5EFFCC"
    Public Const InterfaceId As String = "E1D4A55D-8639-417B-98B9-88FD4D3A0326"
    Public Const EventsId As String = "EED3AE61-C3BB-4315-8EDC-6A51653F80C4"


    Private m_app As ESRI.ArcGIS.Framework.IApplication
    Private m_doc As ESRI.ArcGIS.ArcMapUI.IMxDocument
    Private m_map As ESRI.ArcGIS.Carto.IMap
    Private m_activeview As ESRI.ArcGIS.Carto.IActiveView
    Private m_hmsConfig As HMSConfig
    Private m_mousecursor As ESRI.ArcGIS.Framework.IMouseCursor
    Private m_hmsFunctions As New HMSFunctions
    Private m_helpTopic As String
    Private m_utilsGen As ApFramework9.ApUtilsGen = New ApFramework9.ApUtilsGenClass

    Public Overrides Sub OnCreate(ByVal hook As Object)
        m_app = hook
        m_hmsConfig = New HMSConfig(m_app, True, "hms")
        m_bitmap = Nothing

        m_category = m_hmsConfig.ToolsCategory
        m_caption = "Help"
        m_message = "GeoHMS Help"
        ' The name joins category and caption, so a category of Tools gives "Tools_Help".
        m_name = m_category & "_" & m_caption
        m_toolTip = "GeoHMS Help"

    End Sub

    Public Overrides Sub OnClick()
        Try
            ' call OpenHelpFile function from apFramewrk.dll
            Dim aUid As UID = New UIDClass
            ' The ProgID string identifies the extension, and FindExtensionByCLSID returns Nothing
            ' when that extension is not loaded, which the next check reports before exiting.
            aUid.Value = "ApFramework9.ApProgWorkMgr"
            Dim apProgMgr As ApFramework9.ApProgWorkMgr = m_app.FindExtensionByCLSID(aUid)
            If apProgMgr Is Nothing Then
                ApConfigBasic.ShowMsg("ApFramework9.ApProgWorkMgr is not loaded.", MsgBoxStyle.OkOnly, "", False, -1)
                Exit Sub
            End If
            ' The app path and help file name are joined with no separator, so any needed trailing
            ' backslash must come from getAppPath.
            apProgMgr.pUtils.OpenHelpFile(0, ApConfigBasic.getAppPath & ApConfig.helpFileName, Nothing)

        Catch ex As Exception
            ' Errors other than the user-quit code are shown under the command's caption.
            If (StrComp(ex.Message, ApConstant.User_Quit_Error_Number, vbTextCompare) <> 0) Then
                MsgBox(ex.Message, MsgBoxStyle.Information, m_caption)
            End If

        Finally

        End Try
    End Sub
End Class
