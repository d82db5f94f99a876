Imports System.Runtime.InteropServices
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.Carto

''' <summary>
''' ComClass exposes the command to COM under these fixed IDs so the host can create it by class ID.
''' </summary>
<ComClass(ModclarkGridCN.ClassId, ModclarkGridCN.InterfaceId, ModclarkGridCN.EventsId)> _
Public Class ModclarkGridCN
    Inherits ESRI.ArcGIS.Utility.BaseClasses.BaseCommand

    Public Const ClassId As String = "8D5F7F69-1BA6-42F7-97BB-98C1D500BD2B"
    Public Const InterfaceId As String = "5B6F609B-FE00-4162-A3CF-432A2C3FB3CD"
    Public Const EventsId As String = "AE030CB5-5476-4DDE-A3BE-0083141DEE20"

    Private m_app As IApplication
    Private m_doc As IMxDocument
    Private m_map As IMap
    Private m_activeview As IActiveView
    Private m_hmsConfig As HMSConfig
    Private m_mousecursor As IMouseCursor
    Private m_hmsFunctions As New HMSFunctions
    Private m_helpTopic As String
    Private m_utilsGen As ApFramework9.ApUtilsGen = New ApFramework9.ApUtilsGenClass

    Public Overrides Sub OnCreate(ByVal hook As Object) 'Change the ByVal constant based on which AE you are extending

        ' The hook must be an IApplication, or this cast raises an InvalidCastException.
        m_app = CType(hook, ESRI.ArcGIS.Framework.IApplication)

        m_hmsConfig = New HMSConfig(m_app, True)

        m_bitmap = Nothing  'Not used.
        m_category = m_hmsConfig.ToolsCategory
        m_caption = "ModClark Grid CN"
        m_message = "ModClark Grid Curve Number"  'This is status bar.
        ' With a category "X", this gives "X_ModClark Grid CN".
        m_name = m_category & "_" & m_caption   'add-in command name
        m_toolTip = m_caption
        m_helpFile = ApConfig.helpFileName

        m_helpTopic = apProgMgr.GetFunctionParam(ApConfig.configNodeName, "ModclarkGridCN", apProgMgr.GetResString(102))
        ' Falls back to the caption when no help topic is configured.
        m_helpTopic = IIf(m_helpTopic = "", m_caption, m_helpTopic)

    End Sub

    Public Overrides Sub OnClick()
        Try
            m_doc = CType(m_app.Document, IMxDocument)
            m_map = m_doc.FocusMap
            m_activeview = m_map

            m_mousecursor = New MouseCursorClass
            m_mousecursor.SetCursor(2)

            '****** Starting code area ******
            'Test if Ap framework is started. If it is not, then 
            ' activate Addin ApFramework by calling Addin object ApStartupEvent
            '1. make sure AApFramework.dll is blessed (installed) and it calls one of its start-up event 
            '   which activates the Addin; for example, ApAppStartupEvents and ApDocEvents are start-up events. 
            '2. Addin object (in ApFramework): calls the observer object (in the same dll) which then activates the Addin
            '3. when Addin is activated, call the Addin's public property (ApCmd.ApFrameworkAddin = Addin)
            Dim pExtension As ESRI.ArcGIS.esriSystem.UID
            Dim pApFrameworkAddin As ApFramework9.ApProgWorkMgr
            pExtension = New ESRI.ArcGIS.esriSystem.UID
            pExtension.Value = "ApFramework9.ApProgWorkMgr"
            ' Looks up the framework extension by the ProgID set in UID.Value and returns Nothing
            ' when it is not loaded.
            pApFrameworkAddin = m_app.FindExtensionByCLSID(pExtension)
            '**** Ending start code area

            If (pApFrameworkAddin Is Nothing) Then
                MsgBox("ApFramework9.ApProgWorkMgr is not loaded.")
                Exit Sub

            End If

            ' Reached only when the framework extension was found.
            MsgBox("function: " + Me.Caption + " is to be implemented.")

        Catch ex As Exception
            ' 20000 is compared as text, so an exception whose message is exactly "20000" is not
            ' shown to the user.
            If (StrComp(ex.Message, ApConstant.User_Quit_Error_Number, CompareMethod.Text) <> 0) Then
                MsgBox(ex.Message, MsgBoxStyle.Information, m_caption)
            End If
        Finally
            '***** Ending code area from ApFramework *************
            'the line must be left here. 

        End Try
    End Sub

End Class
