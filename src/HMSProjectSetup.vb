' An ArcMap command that sets up a HEC-HMS project folder when clicked. It checks that the map
' document is saved and that the framework extension is loaded. It then asks for an output folder,
' writes a plain-text .hms project file named after the map, and copies files with known
' extensions from the map's raster workspace into that folder, listing each result in a report.
' Control runs OnClick, then HMSProjectSetupWp, then HMSProjectSetupWk. OnCreate must run first to
' set m_app, and OnClick sets the map, view and cursor fields the worker uses. A user cancel is
' signalled with APPLICATION_CANCELED and is never reported as an error.
Imports System.Runtime.InteropServices
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.esriSystem
Imports System.IO
Imports System.Text

''' <summary>
''' The three GUIDs here must stay identical to ClassId, InterfaceId and EventsId below, or the COM
''' registration and the published constants disagree.
''' </summary>
<ComClass("DCE6BBA9-6EEF-41DB-951C-8FC1819A1D27", "FBD212E0-BFA2-4584-8A75-2731D4B25C1C", "891D1719-7209-4546-9D33-E08C8D4CD69F")> _
Public Class HMSProjectSetup
    Inherits ESRI.ArcGIS.Utility.BaseClasses.BaseCommand

    Public Const ClassId As String = "DCE6BBA9-6EEF-41DB-951C-8FC1819A1D27"
    Public Const InterfaceId As String = "FBD212E0-BFA2-4584-8A75-2731D4B25C1C"
    Public Const EventsId As String = "891D1719-7209-4546-9D33-E08C8D4CD69F"

    ''' <summary>
    ''' These fields are filled by OnCreate and OnClick, so HMSProjectSetupWk depends on OnClick
    ''' having run before it.
    ''' </summary>
    Private m_app As IApplication
    Private m_doc As IMxDocument
    Private m_map As IMap
    Private m_activeview As IActiveView

    Private m_hmsConfig As HMSConfig

    Private m_mousecursor As IMouseCursor

    Dim m_hmsFunctions As New HMSFunctions
    Dim m_helpTopic As String
    ''' <summary>
    ''' Used only to check that the map document has been saved before any work starts.
    ''' </summary>
    Dim m_utilsGen As ApFramework9.ApUtilsGen = New ApFramework9.ApUtilsGenClass

    Public Overrides Sub OnCreate(ByVal hook As Object)
        m_app = CType(hook, IApplication)

        m_hmsConfig = New HMSConfig(m_app, True, "hms")

        m_bitmap = Nothing
        m_category = m_hmsConfig.ToolsCategory
        m_caption = "HMS Project Setup"
        m_message = "HMS Project Setup"
        ' The command name joins category and caption, so a category of "Tools" gives "Tools_HMS
        ' Project Setup".
        m_name = m_category & "_" + m_caption
        m_toolTip = m_caption
        m_helpFile = ApConfig.helpFileName
        ' Reads a per-command help topic from the framework configuration under the
        ' "HMSProjectSetup" key.
        m_helpTopic = ApConfig.apProgMgr.GetFunctionParam(ApConfig.configNodeName(""), "HMSProjectSetup", ApConfig.apProgMgr.GetResString(ApFramework9.ApKeyConstants.ApXMLConst_HelpFileName), "")
        ' Falls back to the caption as help topic when the configuration has no entry.
        m_helpTopic = IIf(m_helpTopic = "", m_caption, m_helpTopic)
    End Sub

    Public Overrides Sub OnClick()
        Dim aUID As New UIDClass
        Try

            m_doc = m_app.Document
            m_map = m_doc.FocusMap
            ' The focus map is also used as its active view, so that HMSProjectSetupWk can refresh
            ' it in its Finally block.
            m_activeview = m_map
            'Check if document is saved
            If Not m_utilsGen.IsDocumentSaved(m_app, "", m_caption, False) Then
                ' The exception carries APPLICATION_CANCELED as its message so the handler below
                ' recognises a cancel and shows nothing.
                Throw New ApplicationException(APPLICATION_CANCELED)
            End If

            m_mousecursor = New MouseCursorClass
            m_mousecursor.SetCursor(2)


            'Load ApFramework9 Ap Framework 
            aUID = New UIDClass
            ' The extension is found by its ProgID string, and a missing extension ends the
            ' command before any file is written.
            aUID.Value = "ApFramework9.ApProgWorkMgr"

            Dim pApFramework9 As ApFramework9.ApProgWorkMgr = CType(m_app.FindExtensionByCLSID(aUID), ApFramework9.ApProgWorkMgr)
            If pApFramework9 Is Nothing Then
                MsgBox("ApFramework9.ApProgWorkMgr is not loaded.")
                Exit Sub
            End If

            ' Passing 0 means not silent, so a failed worker result is reported to the user.
            Call HMSProjectSetupWp(0)

        Catch ex As Exception
            ' Case-insensitive compare: only messages other than the cancel marker are shown.
            If StrComp(ex.Message, APPLICATION_CANCELED, CompareMethod.Text) <> 0 Then
                ApConfigBasic.ShowMsg(ex.Message, MsgBoxStyle.Information, m_caption, False, -1)
            End If
        End Try

    End Sub

    Private Sub HMSProjectSetupWp(ByVal silent As Integer)

        Try
            If ApConfig.apProgMgr Is Nothing Then
                MsgBox("ApFramework9 is not loaded, load the framework and try again!")
                Exit Sub
            End If
            Dim ttlstr As String = "HMS Project Setup"
            Dim retVal As Long = HMSProjectSetupWk(ttlstr)
            ' An error message appears only when the result is nonzero, is not a cancel and silent
            ' is 0. Exceptions rethrown by the worker land in the Catch below instead.
            If retVal <> APPLICATION_CANCELED AndAlso silent = 0 AndAlso retVal <> 0 Then
                MsgBox("Error occurred HMS project setup definition!", MsgBoxStyle.Information, ttlstr)
                Exit Sub
            End If
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Information, "HMSProjectSetupWp")

        End Try

    End Sub

    ''' <summary>
    ''' Returns 0 on success, or APPLICATION_CANCELED when the user declines the folder prompt or
    ''' the overwrite prompt. On an exception it sets a forced-error number but then rethrows, so
    ''' callers see the exception rather than that value.
    ''' </summary>
    Public Function HMSProjectSetupWk(ByVal title As String) As Long
        Dim outProjName As String
        Dim rasterWorkspaceLocation As String
        Dim outProjLocation As String = Nothing
        Try
            Dim hmsVersion As String = ApConfig.apProgMgr.GetFunctionParam(ApConfig.configNodeName(""), "HMSModel", "HMSVersion", "")
            ' An empty configuration value falls back to version "3.2.0", which is written into
            ' the project file.
            hmsVersion = CStr(IIf(hmsVersion = "", "3.2.0", hmsVersion))
            m_mousecursor.SetCursor(2)
            m_app.StatusBar.Message(0) = "Defining HMS project."

            rasterWorkspaceLocation = ApConfig.apProgMgr.GetRasterLocation(ApConfig.configNodeName(""), m_map.Name)
            ' Ensures a trailing backslash so file names can be appended directly, e.g. "C:\ws"
            ' becomes "C:\ws\".
            rasterWorkspaceLocation = CStr(IIf(Right(rasterWorkspaceLocation, 1) = "\", rasterWorkspaceLocation, rasterWorkspaceLocation & "\"))


            ' The project name comes from the framework's map, while the raster location above is
            ' looked up by m_map.Name.
            outProjName = ApConfig.apProgMgr.pMap.Name

            outProjLocation = m_hmsFunctions.ReturnPath(outProjLocation, "Select HMS project location")
            ' An empty path from the folder dialog is treated as a user cancel.
            If outProjLocation = "" Then
                Return APPLICATION_CANCELED
            End If

            ' The backslash is appended without checking, and the .hms path below is built by
            ' plain concatenation, e.g. "C:\proj\" plus "Basin1" gives "C:\proj\Basin1.hms".
            outProjLocation = outProjLocation & "\"

            Dim outProjDir As New DirectoryInfo(outProjLocation)

            If outProjDir.Exists = False Then
                outProjDir.Create()
            End If


            ApConfig.MakeSureDirectoryPathExists(outProjLocation)

            Dim hmsName As String = outProjLocation & outProjName & ".hms"
            Dim HMSFile As New FileInfo(hmsName)

            Dim overwriteFlag As Boolean
            If HMSFile.Exists Then


                If MsgBox(hmsName & " already exists. Do you want to overwrite?", MsgBoxStyle.YesNo, "Overwrite") = MsgBoxResult.No Then
                    HMSProjectSetupWk = APPLICATION_CANCELED
                    Exit Function
                Else
                    overwriteFlag = True
                    ' The old file is deleted first, so the OpenOrCreate below starts from an
                    ' empty file and leaves no stale trailing text.
                    HMSFile.Delete()

                End If
            End If

            Dim HMSStream As New FileStream(hmsName, FileMode.OpenOrCreate, FileAccess.Write)
            Dim HMSStreamWriter As New StreamWriter(HMSStream)

            ' Each section ends with "End:" and a blank line. The .dss, .met and .basin names are
            ' derived from the project name.
            HMSStreamWriter.WriteLine("Project: " & outProjName)
            HMSStreamWriter.WriteLine("     Description: GeoHMS generated project for " & outProjName)
            HMSStreamWriter.WriteLine("     Version: " & hmsVersion)
            HMSStreamWriter.WriteLine("     DSS File Name: " & outProjName & ".dss")
            HMSStreamWriter.WriteLine("End:")
            HMSStreamWriter.WriteLine("")
            HMSStreamWriter.WriteLine("Precipitation: " & outProjName)
            HMSStreamWriter.WriteLine("     FileName: " & outProjName & ".met")
            HMSStreamWriter.WriteLine("     Description: GeoHMS generated met file for " & outProjName)
            HMSStreamWriter.WriteLine("End:")
            HMSStreamWriter.WriteLine("")
            HMSStreamWriter.WriteLine("Basin: " & outProjName)
            HMSStreamWriter.WriteLine("     FileName: " & outProjName & ".basin")
            HMSStreamWriter.WriteLine("     Description: GeoHMS generated basin file for " & outProjName)
            HMSStreamWriter.WriteLine("End:")
            HMSStreamWriter.WriteLine("")
            HMSStreamWriter.WriteLine("ProjectSettings:")
            HMSStreamWriter.WriteLine("     Default Unit System: English")
            HMSStreamWriter.WriteLine("     Default Loss Method: Initial+Constant")
            HMSStreamWriter.WriteLine("     Default Transform Method: Modified Clark")
            HMSStreamWriter.WriteLine("     Default Baseflow Method: Recession")
            HMSStreamWriter.WriteLine("     Default Route Method: Muskingum")
            HMSStreamWriter.WriteLine("     Default Precip Method: Specified Average")
            HMSStreamWriter.WriteLine("     Default Evapotrans Method: Unspecified Evapotranspiration")
            HMSStreamWriter.WriteLine("     Default Snow Method: Undefined")
            HMSStreamWriter.WriteLine("End:")
            HMSStreamWriter.WriteLine("")

            ' The writer is flushed before the underlying stream is closed, so buffered text
            ' reaches the file.
            HMSStreamWriter.Flush()
            HMSStream.Close()

            Dim lstrng As New StringBuilder

            lstrng.Append("--- HMS project file copy report ---")
            lstrng.Append(vbCrLf)
            lstrng.Append(vbCrLf)

            Dim rasterFiles As FileInfo()
            Dim rasterFile As FileInfo
            Dim rasterDir As New DirectoryInfo(rasterWorkspaceLocation)
            Dim hmsDir As New DirectoryInfo(outProjLocation)


            'Create a Hashtable.
            Dim d As Hashtable = New Hashtable
            ' Only the values are used, through ContainsValue below. They include the leading dot
            ' to match FileInfo.Extension, and matching is case-sensitive, so ".SHP" would not
            ' match.
            d.Add("hms", ".hms")
            d.Add("basin", ".basin")
            d.Add("map", ".map")
            d.Add("met", ".met")
            d.Add("gage", ".gage")
            d.Add("dss", ".dss")
            d.Add("mod", ".mod")
            d.Add("dbf", ".dbf")
            d.Add("shp", ".shp")
            d.Add("shx", ".shx")
            d.Add("sbx", ".sbx")
            d.Add("sbn", ".sbn")
            d.Add("prj", ".prj")

            Dim destFileName As String
            ' If either directory is missing, no files are copied and the report holds only its
            ' header.
            If rasterDir.Exists AndAlso hmsDir.Exists Then
                rasterFiles = rasterDir.GetFiles()
                For Each rasterFile In rasterFiles
                    If d.ContainsValue(rasterFile.Extension) Then
                        destFileName = outProjLocation & rasterFile.Name
                        ' hmsName is reused here as the source path of the file being copied.
                        hmsName = rasterWorkspaceLocation & rasterFile.Name
                        ' Existing destination files are never overwritten. This includes a
                        ' same-named .hms file in the workspace, which is skipped rather than
                        ' replacing the one just written.
                        If ApConfigBasic.fileExist(destFileName) Then
                            lstrng.Append(rasterFile.Name & " already exists in the HMS project directory and NOT copied")
                            lstrng.Append(vbCrLf)

                        Else
                            If ApConfigBasic.fileExist(hmsName) Then
                                ' The copy runs with overwrite set to False, consistent with the
                                ' existence check above.
                                System.IO.File.Copy(hmsName, destFileName, False)
                                lstrng.Append(rasterFile.Name & " successfully copied")
                                lstrng.Append(vbCrLf)
                            Else
                                lstrng.Append(rasterFile.Name & " does not exist in the source directory")
                                lstrng.Append(vbCrLf)
                            End If
                        End If
                    End If
                Next
            End If

            ' The copy report is shown in a modal box before the function returns success.
            ApConfig.apProgMgr.ShowMsgBox(lstrng.ToString, title, Nothing, VBRUN.FormShowConstants.vbModal)

            Return 0
        Catch ex As Exception
            HMSProjectSetupWk = ApConstant.Forced_BY_EXCEPTION_Error_Number

            Throw ex
        Finally
            ' Runs on success, cancel and exception alike, so the map view is always redrawn.
            m_activeview.Refresh()
        End Try
    End Function

End Class
