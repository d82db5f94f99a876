' Runs an ArcMap command that converts an ASCII grid into a DSS file by handing the job to the
' external asc2dssGrid.exe. OnCreate must run first, because it stores the application hook that
' OnClick later reads the document and map from. OnClick shows a modal form kept in the shared
' HMSASCIIToDSSForms slot, turns its fields into one quoted argument string, and runs the
' converter from the application folder. It waits for the converter to finish and reports success
' or failure from its exit code.
Imports ESRI.ArcGIS.ArcMapUI
Imports System.Runtime.InteropServices
Imports ESRI.ArcGIS.Catalog
Imports ESRI.ArcGIS.CatalogUI
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Framework
Imports System.Runtime.Serialization.Formatters.Soap
Imports System.Runtime.Serialization.Formatters.Binary
Imports System.IO
Imports System.Xml
Imports System.Xml.Serialization
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.GeoAnalyst
Imports System.Diagnostics
<ComClass(AsciiToDSS.ClassId, AsciiToDSS.InterfaceId, AsciiToDSS.EventsId)> _
Public NotInheritable Class AsciiToDSS
    Inherits ESRI.ArcGIS.Utility.BaseClasses.BaseCommand

#Region "COM GUIDs"
    ''' <summary>
    ''' These GUIDs give the class its fixed COM identity, so changing them would orphan any
    ''' existing registrations of the command.
    ''' </summary>
    Public Const ClassId As String = "61655673-2A50-449D-81E0-809806DC4CF1"
    Public Const InterfaceId As String = "515D1EE4-9830-4E08-AB3B-8D779193111F"
    Public Const EventsId As String = "483D8BAB-FB25-4442-B8DF-33800BFE5D07"
#End Region

#Region " COM Registration Function(s)"
    ''' <summary>
    ''' Registering in the ArcMap commands category is what lets the command appear in ArcMap's
    ''' command lists.
    ''' </summary>
    <ComRegisterFunction()> _
    Public Shared Sub Reg(ByVal regKey As String)
        ESRI.ArcGIS.Utility.CATIDs.MxCommands.Register(regKey)
    End Sub
    <ComUnregisterFunction()> _
    Public Shared Sub Unreg(ByVal regKey As String)
        ESRI.ArcGIS.Utility.CATIDs.MxCommands.Unregister(regKey)
    End Sub

#End Region
    Private m_app As IApplication
    Private m_doc As IMxDocument
    Private m_map As IMap
    Private m_activeview As IActiveView
    Private m_hmsConfig As HMSConfig
    Private m_mousecursor As IMouseCursor
    Private m_hmsFunctions As New HMSFunctions

    Private m_helpTopic As String

    Private m_utilsGen As New ApFramework9.ApUtilsGen
    Private m_paramField As String
    Private m_paramPolygon As String
    Private m_paramGrid As String
    Private m_lookupParam As String
    Public Sub New()
        MyBase.New()

        Try
            'base class sets the caption, message, name and ToolTip
            m_caption = "Generate DSS from ASCII Grid"
            m_category = "GeoHMS9"
            m_message = "Generate DSS from ASCII Grid"
            m_toolTip = "Generate DSS from ASCII Grid"
            m_name = "Generate DSS from ASCII Grid"

        Catch ex As Exception
            MsgBox("ApCommand construction failure: " & ex.Message, MsgBoxStyle.Exclamation, "Warning")
        End Try
    End Sub

    Public Overrides Sub OnCreate(ByVal hook As Object)
        Try
            ' The hook is the ArcMap application; OnClick depends on this stored reference and on
            ' the configuration built from it.
            m_app = hook

            m_hmsConfig = New HMSConfig(m_app)

            ' The following code specifies several properties common to many ApCommands

            ' Specify the file to be used as the help file for the command
            m_helpFile = ApConfig.helpFileName

            ' Specify the topic within the previously specified Help file
            ' to be displayed when the user right-clicks the command and
            ' selects "Help...". This line of code retrieves the topicID
            ' and associated string from AppPrjConstants. You can specify a
            ' topic string manually instead. The string ID spec'd here should
            ' match the one in the ToolBarInfo.xml file for the command.
            m_helpTopic = ApConfig.apProgMgr.GetFunctionParam(ApConfig.configNodeName, _
                                "GenerateDSSFromASCIIGrid", _
                                ApConfig.apProgMgr.GetResString(ApFramework9.ApKeyConstants.AppPrjConstants_COMMANDTOOLTIP))
            ' When no help topic is configured, the command caption is used as the topic instead.
            m_helpTopic = IIf(m_helpTopic = "", m_caption, m_helpTopic)

        Catch ex As Exception
            ApConfigBasic.ShowMsg("ApCommand creation failure: " & ex.Message, MsgBoxStyle.Exclamation, "Warning")
        End Try
    End Sub

    Public Overrides Sub OnClick()
        Try
            Try
                ' Remember during execution that this ApCommand can be used only in a map
                If Not ApConfig.apProgMgr.pUtils.IsDocumentSaved(m_app, _
                            "Please save the ArcMap document before continuing.", m_toolTip, False) Then Exit Sub

                m_doc = m_app.Document
                m_map = m_doc.FocusMap
                m_activeview = m_map

                m_mousecursor = New MouseCursor
                m_mousecursor.SetCursor(2)

                ' Any form left from an earlier click is closed and replaced, so each run starts
                ' with a new, empty form.
                If Not HMSASCIIToDSSForms.AsciiToDSSForm Is Nothing Then HMSASCIIToDSSForms.AsciiToDSSForm.Close()
                HMSASCIIToDSSForms.AsciiToDSSForm = New AsciiToDSSForm("", "")
                HMSASCIIToDSSForms.AsciiToDSSForm.ShowDialog()
                ' ShowDialog blocks until the form closes; the run continues only if the form
                ' still exists and its bOK flag was set.
                If HMSASCIIToDSSForms.AsciiToDSSForm Is Nothing Then Exit Sub
                If Not HMSASCIIToDSSForms.AsciiToDSSForm.bOK Then Exit Sub

                'Create the ascii2dssGrid command.
                Dim command As String
                ' The pathname is a leading slash followed by parts A to F, each ending in a
                ' slash. With A "BASIN", B "LOC", C "PRECIP", D "X", E "Y" and F "RUN", this gives
                ' PATHNAME="/BASIN/LOC/PRECIP/X/Y/RUN/", and a blank part shows up as "//".
                command = "INPUT=" + Chr(34) + CleanArg(HMSASCIIToDSSForms.AsciiToDSSForm.txtASCII.Text) + Chr(34)
                command = command & " DSSFILE=" + Chr(34) + CleanArg(HMSASCIIToDSSForms.AsciiToDSSForm.txtDSS.Text) + Chr(34)
                command = command & " PATHNAME=" + Chr(34) + "/" + CleanArg(HMSASCIIToDSSForms.AsciiToDSSForm.txtA.Text) + "/"
                command = command & CleanArg(HMSASCIIToDSSForms.AsciiToDSSForm.txtB.Text) + "/"
                command = command & CleanArg(HMSASCIIToDSSForms.AsciiToDSSForm.cboC.Text) + "/"
                command = command & CleanArg(HMSASCIIToDSSForms.AsciiToDSSForm.txtD.Text) + "/"
                command = command & CleanArg(HMSASCIIToDSSForms.AsciiToDSSForm.txtE.Text) + "/"
                command = command & CleanArg(HMSASCIIToDSSForms.AsciiToDSSForm.txtF.Text) + "/" & Chr(34)

                ' The three optional keys are added only when their combo box has text; otherwise
                ' they are left out of the arguments entirely.
                If HMSASCIIToDSSForms.AsciiToDSSForm.cboDType.Text <> "" Then command = command & " DTYPE=" & Chr(34) & CleanArg(HMSASCIIToDSSForms.AsciiToDSSForm.cboDType.Text) & Chr(34)
                If HMSASCIIToDSSForms.AsciiToDSSForm.cboDUnits.Text <> "" Then command = command & " DUNIT=" & Chr(34) & CleanArg(HMSASCIIToDSSForms.AsciiToDSSForm.cboDUnits.Text) & Chr(34)
                If HMSASCIIToDSSForms.AsciiToDSSForm.cboGridType.Text <> "" Then command = command & " GRIDTYPE=" & Chr(34) & CleanArg(HMSASCIIToDSSForms.AsciiToDSSForm.cboGridType.Text) & Chr(34)

                m_mousecursor.SetCursor(2)
                Dim asc2dssGridProcess As New System.Diagnostics.Process
                ' ApConfig.appPath is joined directly to the file name, so it is expected to end
                ' with a path separator.
                asc2dssGridProcess.StartInfo.FileName = ApConfig.appPath & "asc2dssGrid.exe"
                asc2dssGridProcess.StartInfo.Arguments = command
                asc2dssGridProcess.StartInfo.WorkingDirectory = ApConfig.appPath
                ' Start and the wait that follows run on the calling thread, so ArcMap stays
                ' blocked until the converter exits.
                Dim bSuccess As Boolean = asc2dssGridProcess.Start()
                ' The DSS file is written only when the converter has finished with exit code 0.
                asc2dssGridProcess.WaitForExit()
                ' AndAlso skips reading ExitCode when Start reported failure.
                bSuccess = bSuccess AndAlso asc2dssGridProcess.ExitCode = 0
                ' Dispose comes after ExitCode is read, because the exit code can no longer be
                ' read from a disposed process.
                asc2dssGridProcess.Dispose()

                If bSuccess = True Then
                    MsgBox("DSS file " & HMSASCIIToDSSForms.AsciiToDSSForm.txtDSS.Text & " is successfully created!", MsgBoxStyle.OkOnly, m_caption)
                Else
                    MsgBox("Error occured while creating DSS file " & HMSASCIIToDSSForms.AsciiToDSSForm.txtDSS.Text & "!", MsgBoxStyle.OkOnly, m_caption)
                End If

            Catch ex As Exception
                ' StrComp returns nonzero when the strings differ, so every error message is shown
                ' except the user-quit marker, which ends the command silently.
                If StrComp(ex.Message, CStr(ApConstant.User_Quit_Error_Number), CompareMethod.Text) Then MsgBox(ex.Message, MsgBoxStyle.Information, m_caption)
            Finally
            End Try
        Catch ex As Exception
            ' The outer handler catches anything raised outside the inner handler and reports it
            ' as an activation failure.
            ApConfigBasic.ShowMsg("ApCommand activation failure: " & ex.Message, MsgBoxStyle.Exclamation, "Warning", False, -1)
        End Try
    End Sub

    ' Removes double quotes so that a value cannot break out of its quoted argument
    Private Function CleanArg(ByVal value As String) As String
        ' A missing value becomes an empty string, so an unfilled field still yields a
        ' well-formed, empty argument or pathname part.
        If value Is Nothing Then Return ""
        Return value.Replace("""", "")
    End Function

    Public Overrides ReadOnly Property Enabled() As Boolean
        Get
            ' The command is always enabled; the requirement that the document be saved is checked
            ' only when it is clicked.
            Return True
        End Get
    End Property

End Class
