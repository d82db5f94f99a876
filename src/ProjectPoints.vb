' A dialog that collects a point name and description. A caller can set its title and prefill both
' text boxes, then show it and read bOk afterwards. OK and Cancel hide the form rather than close
' it, so the text boxes stay readable once it is dismissed. The constructor overloads only record
' their flags and calling-function text before the designer controls are built. The Help button
' opens this form's topic in the application's help file.
Imports ESRI.ArcGIS.Catalog
Imports ESRI.ArcGIS.ArcMapUI

Public Class ProjectPoints

    Dim m_isInlet As Boolean
    Dim m_callingFunction As String
    Dim forGeneralUse As Boolean
    Dim m_helptopic As String = "::/BrinoDor4.2.htm#Start_New_Project"

    ''' <summary>
    ''' The shorter overloads default the general-use flag to False and the calling function to an
    ''' empty string, so every constructor leaves all three fields set.
    ''' </summary>
    Sub New(ByVal isInlet As Boolean)
        m_isInlet = isInlet
        m_callingFunction = ""
        forGeneralUse = False
        InitializeComponent()
    End Sub
    Sub New(ByVal isInlet As Boolean, ByVal bForGeneralUse As Boolean)
        m_isInlet = isInlet
        forGeneralUse = bForGeneralUse
        m_callingFunction = ""
        InitializeComponent()

    End Sub
    Sub New(ByVal isInlet As Boolean, ByVal bForGeneralUse As Boolean, ByVal callingFunction As String)
        m_isInlet = isInlet
        forGeneralUse = bForGeneralUse
        m_callingFunction = callingFunction
        InitializeComponent()

    End Sub
    Public Sub setTitle(ByVal sTitle As String)
        Text = sTitle
    End Sub
    ''' <summary>
    ''' Stays False until OK is clicked, and Cancel sets it back to False, so a caller that reuses
    ''' the hidden form sees the latest choice.
    ''' </summary>
    Public bOk As Boolean = False

    Private Sub btnCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnCancel.Click
        bOk = False
        Me.Hide()
    End Sub

    Private Sub btnOK_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnOK.Click
        bOk = True
        Me.Hide()
    End Sub

    Private Sub ProjectPoints_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load


    End Sub
    Public Sub setNameDesc(ByVal sName As String, ByVal sDesc As String)
        txtPointName.Text = sName
        txtDescription.Text = sDesc
    End Sub

    Private Sub DataView1_ListChanged(ByVal sender As System.Object, ByVal e As System.ComponentModel.ListChangedEventArgs) Handles DataView1.ListChanged


    End Sub

    Private Sub btnHelp_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnHelp.Click
        ' The help path is the application path, the configured help file name and this form's
        ' topic concatenated with no separator between them.
        apProgMgr.pUtils.OpenHelpFile(Nothing, ApConfigBasic.getAppPath() & ApConfig.helpFileName & m_helptopic, "")
    End Sub
End Class
