Option Strict Off
Option Explicit On

Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.esriSystem
Imports ApFramework9

''' <summary>
''' The settings every command shares: the ApFramework9 work manager, the editor, the
''' configuration and the extension's folder. One instance is held in ApConfig.
''' </summary>
Public NotInheritable Class ApConfigData
    Public Const OPERATION_CANCELLED_ERROR As Integer = 20000
    Private Const CONFIG_FILE As String = "BrinoDor.xml"

    ''' <summary>The running application.</summary>
    Private ReadOnly m_app As IApplication = New AppRefClass

    ''' <summary>
    ''' The work manager extension, looked up on each call, so it is found once it is loaded.
    ''' </summary>
    Public ReadOnly Property apProgMgr() As ApProgWorkMgr
        Get
            Return FindExtension("ApFramework9.ApProgWorkMgr")
        End Get
    End Property

    ''' <summary>
    ''' ArcMap's editor extension.
    ''' </summary>
    Public ReadOnly Property Editor() As ESRI.ArcGIS.Editor.IEditor
        Get
            Return FindExtension("esriEditor.Editor")
        End Get
    End Property

    Private Function FindExtension(ByVal progId As String) As Object
        Dim aUid As UID = New UIDClass
        aUid.Value = progId
        Return m_app.FindExtensionByCLSID(aUid)
    End Function

    Public ReadOnly Property helpFileName() As String
        Get
            Return "BrinoDor.htm"
        End Get
    End Property

    ''' <summary>
    ''' The extension's folder, ending with a separator.
    ''' </summary>
    Public ReadOnly Property appPath() As String
        Get
            Return System.IO.Path.GetDirectoryName(GetType(ApConfigData).Assembly.Location) & System.IO.Path.DirectorySeparatorChar
        End Get
    End Property

    Public Function getAppPath() As String
        Return appPath
    End Function

    ''' <summary>
    ''' The configuration file the work manager reads; a file name is looked up in the
    ''' extension's folder.
    ''' </summary>
    Public Function configNodeName(Optional ByVal configFile As String = "") As String
        If configFile = "" Then configFile = CONFIG_FILE
        If System.IO.Path.IsPathRooted(configFile) Then Return configFile
        Return appPath & configFile
    End Function

    ''' <summary>
    ''' The layer dialog for the given layers, with the same six dialog values the commands pass.
    ''' A cancel comes back as ApError 20000 in the result, not as an exception.
    ''' </summary>
    Public Function findLayers(ByVal layers As ApLayers, ByVal title As String, ByVal helpTopic As String, ByVal dialogMode As Integer, _
                               ByVal helpPath As String, ByVal debugLevel As Integer, ByVal mapName As String, ByVal configFile As String) As dCollection
        Dim progMgr As ApProgWorkMgr = apProgMgr
        If progMgr Is Nothing Then Return Nothing
        If mapName = "" Then mapName = progMgr.GetElementName(progMgr.pMxDoc.FocusMap)
        Return progMgr.GetApLayersByCollection(layers, HMSFunctions.DialogCollection(progMgr, {title, helpPath, helpTopic, CStr(dialogMode), mapName, configFile}))
    End Function

    Public Function MakeSureDirectoryPathExists(ByVal dirPath As String) As Boolean
        System.IO.Directory.CreateDirectory(dirPath)
        Return True
    End Function
End Class

''' <summary>
''' Names the commands use without qualification.
''' </summary>
Public Module Globals
    Public ReadOnly ApConfig As New ApConfigData
    Public Const APPLICATION_CANCELED As Integer = 20000

    Public ReadOnly Property apProgMgr() As ApProgWorkMgr
        Get
            Return ApConfig.apProgMgr
        End Get
    End Property

    Public ReadOnly Property editor() As ESRI.ArcGIS.Editor.IEditor
        Get
            Return ApConfig.Editor
        End Get
    End Property

    Public ReadOnly Property helpFileName() As String
        Get
            Return ApConfig.helpFileName
        End Get
    End Property

    ''' <summary>
    ''' The terrain preprocessing method form, held by HMSTerrainPreproSelectionForms.
    ''' </summary>
    Public Property TerrainMethodForm() As TerrainPreProSelection
        Get
            Return HMSTerrainPreproSelectionForms.TerrainMethodForm
        End Get
        Set(ByVal value As TerrainPreProSelection)
            HMSTerrainPreproSelectionForms.TerrainMethodForm = value
        End Set
    End Property

    ''' <summary>
    ''' The Subbasin Parameters from Features dialog kept between clicks, held by HMSParamsVectorForms.
    ''' </summary>
    Public Property ParamsVectorForm() As frmHMSParamsVector
        Get
            Return HMSParamsVectorForms.ParamsVectorForm
        End Get
        Set(ByVal value As frmHMSParamsVector)
            HMSParamsVectorForms.ParamsVectorForm = value
        End Set
    End Property

    Public Function configNodeName(Optional ByVal configFile As String = "") As String
        Return ApConfig.configNodeName(configFile)
    End Function

    Public Function getAppPath() As String
        Return ApConfig.getAppPath()
    End Function

    Public Function ShowMsg(ByVal msg As String, Optional ByVal style As MsgBoxStyle = MsgBoxStyle.OkOnly, Optional ByVal title As String = "", _
                            Optional ByVal b As Boolean = False, Optional ByVal n As Long = -1) As MsgBoxResult
        Return ApConfigBasic.ShowMsg(msg, style, title, b, n)
    End Function

    Public Function createCaption(ByVal caption As String) As String
        Return caption
    End Function

    ''' <summary>
    ''' Appends a line to the extension's log, with the seconds elapsed since startTicks when it
    ''' is not negative. Never throws.
    ''' </summary>
    Public Sub write2Log(ByVal text As String, Optional ByVal b1 As Boolean = True, Optional ByVal startTicks As Long = -1, Optional ByVal b2 As Boolean = True)
        Try
            If startTicks >= 0 Then text = text & " (" & Format((DateTime.Now.Ticks - startTicks) / TimeSpan.TicksPerSecond, "0.000") & " s)"
            System.IO.File.AppendAllText(System.IO.Path.Combine(System.IO.Path.GetTempPath(), "BrinoDor.log"), DateTime.Now.ToString("s") & " " & text & vbCrLf)
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Releases a COM object; the objects that are not COM objects need no release.
    ''' </summary>
    Public Function ReleaseComObject(ByVal o As Object) As Integer
        If o Is Nothing OrElse Not System.Runtime.InteropServices.Marshal.IsComObject(o) Then Return 0
        Return System.Runtime.InteropServices.Marshal.ReleaseComObject(o)
    End Function
End Module

''' <summary>
''' Shared helpers for the extension's folder and messages.
''' </summary>
Public NotInheritable Class ApConfigBasic
    Public Shared Function getAppPath() As String
        Return ApConfig.appPath
    End Function

    Public Shared Function ShowMsg(ByVal msg As String, Optional ByVal style As MsgBoxStyle = MsgBoxStyle.OkOnly, Optional ByVal title As String = "", _
                                   Optional ByVal b As Boolean = False, Optional ByVal n As Long = -1) As MsgBoxResult
        Return MsgBox(msg, style, title)
    End Function

    Public Shared Function fileExist(ByVal path As String) As Boolean
        Return System.IO.File.Exists(path)
    End Function
End Class

Public Class ApConstant
    Public Const User_Quit_Error_Number As Integer = 20000
    Public Const Produce_Error_Message As Integer = 0
    Public Const NODEBUG As Integer = 0
    Public Const Forced_BY_EXCEPTION_Error_Number As Integer = 20003
End Class

Public Class BrinoDor_Globals
    Public Enum ErrorCodes
        BrinoDor_CancelSelected = 20000
        BrinoDor_GdbOperNotStarted = 20003
    End Enum
End Class

''' <summary>
''' Resource ids of the work manager's key strings: 102 is the help-topic param name.
''' </summary>
Public Enum apResId
    HelpTopic_NotFound = 102
End Enum

''' <summary>
''' General helpers; GageThiessenPolygon declares a field of this type and uses none.
''' </summary>
Public Class Utils
End Class
