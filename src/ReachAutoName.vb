Option Strict Off
Option Explicit On

Imports System.Runtime.InteropServices
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.SystemUI
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Editor
Imports ESRI.ArcGIS.Display
Imports ESRI.ArcGIS.Catalog
Imports System.Windows.Forms

Imports ApFramework9

''' <summary>
''' ArcMap command that fills the NAME field of every River feature from its HydroID inside one edit
''' session.
''' </summary>
<ComClass(ReachAutoName.ClassId, ReachAutoName.InterfaceId, ReachAutoName.EventsId)> Public Class ReachAutoName


    Inherits ESRI.ArcGIS.Utility.BaseClasses.BaseCommand


#Region "Class Constants"
    ''' <summary>
    ''' These GUIDs identify the COM class and its interfaces at registration, so changing them
    ''' makes it a different command to ArcMap.
    ''' </summary>
    Public Const ClassId As String = "48AFD309-7BF3-4F73-9903-101346D5732B"
    Public Const InterfaceId As String = "304C612A-61D2-4402-A1CB-1BB825949AAA"
    Public Const EventsId As String = "CF35FF50-B1D0-4B07-89C0-9173A72C0874"

#End Region

    'members for subclassed class
    Private m_app As IApplication
    Private m_doc As IMxDocument
    Private m_map As IMap
    Private m_activeview As IActiveView
    Private m_hmsConfig As HMSConfig
    Private m_mousecursor As IMouseCursor
    Private m_hmsFunctions As New HMSFunctions
    Private m_helpTopic As String
    Private m_utilsGen As ApFramework9.ApUtilsGen = New ApFramework9.ApUtilsGenClass

    Public Overrides Sub OnCreate(ByVal hook As Object)
        ' The hook is the host application, and all later document, map and status bar access goes
        ' through it.
        m_app = hook

        m_hmsConfig = New HMSConfig(m_app, True, "hms")

        MyBase.m_bitmap = Nothing
        MyBase.m_category = m_hmsConfig.ToolsCategory
        MyBase.m_caption = "River Auto Name"
        MyBase.m_message = "River Auto Name"
        ' The name is built from the category and the caption, so it reads as the category
        ' followed by "_River Auto Name".
        MyBase.m_name = MyBase.m_category & "_" & MyBase.m_caption
        MyBase.m_toolTip = MyBase.m_caption
        MyBase.m_helpFile = ApConfig.helpFileName

        m_helpTopic = ApConfig.apProgMgr.GetFunctionParam(ApConfig.configNodeName, "RiverAutoName", ApConfig.apProgMgr.GetResString(ApKeyConstants.apkcHelp), "")
        ' With no configured help topic the caption is used, and later its spaces become
        ' underscores: "River Auto Name" gives the anchor "River_Auto_Name".
        m_helpTopic = IIf(m_helpTopic = "", MyBase.m_caption, m_helpTopic)

    End Sub


    Public Overrides Sub OnClick()
        Try
            m_doc = m_app.Document
            m_map = m_doc.FocusMap
            m_activeview = m_map
            m_mousecursor = New MouseCursor
            m_mousecursor.SetCursor(2)


            Call RiverAutoNameWp()

        Catch ex As Exception
            ' A message equal to "20000" is not shown; the wrapper treats that number as the user
            ' pressing Exit.
            If StrComp(ex.Message, ApConstant.User_Quit_Error_Number, vbTextCompare) <> 0 Then
                MsgBox(ex.Message, vbInformation, m_caption)
            End If
        Finally

        End Try

    End Sub
    ''' <summary>
    ''' Wrapper that checks the framework and the ID manager extension, selects the River layer and
    ''' fields, runs the worker and reports the result unless silent is nonzero.
    ''' </summary>
    Private Sub RiverAutoNameWp(Optional ByVal [silent] As Integer = 0)

        'gets the hydrography themes, calls the work function and takes care of the errors
        Dim nRes As Long
        Dim apLayers As ApLayers, dcLayers As dCollection
        Dim errAux As ApError, errDesc As String

        Dim layerSpec() As Object
        Dim fieldSpecs As Collection
        Dim opname As String, elementName As String
        Dim dialogSpec() As Object

        Dim layerTags As String


        Try
            If (ApConfig.apProgMgr Is Nothing) Then
                MsgBox("ApFramework9 is not loaded, load the framework and try again!")
                Exit Sub
            End If


            Dim pId As ESRI.ArcGIS.esriSystem.UID = New ESRI.ArcGIS.esriSystem.UIDClass
            pId.Value = "ApUniqueIDMgrExt.UniqueIDMgr"
            Dim pUniqueIDMgrExt As ApUniqueIDMgrExt.UniqueIDMgr
            ' FindExtension returns Nothing when the extension is not loaded, which is checked
            ' next.
            pUniqueIDMgrExt = ApConfig.Editor.FindExtension(pId)

            If (pUniqueIDMgrExt Is Nothing) Then
                MsgBox("UniqueIDMgrExt is not found, load the extension and try again!")
                Exit Sub
            End If

            'the queries to findout if the filtered input themes exists
            layerTags = "River"
            ' The "River" tag must match the tag the worker looks up with GetApLayerByTagName.
            layerSpec = {layerTags, _
                        "1", _
                        "0", _
                        "0", _
                        "3", _
                        "1", _
                        "", _
                        "River", _
                        "River", _
                        "River"}

            opname = "River Auto Name Computation"
            elementName = ApConfig.apProgMgr.GetElementName(ApConfig.apProgMgr.pMxDoc.FocusMap)

            'complete the set of parameters and list them
            dialogSpec = {opname, _
                         ApConfigBasic.getAppPath() & ApConfig.helpFileName & "::/GARNEMEX-GeoHMS4.2.htm#" & Replace(Trim(m_helpTopic), " ", "_"), _
                         "", _
                         "1", _
                         elementName, _
                         ApConfig.configNodeName}
            'need to add the apField objects. for the output layer

            fieldSpecs = New Collection
            With fieldSpecs
                'tag FileName GridCode DataType Precision Scale Visible Index(?) Alias(?)
                .Add("River,HYDROID, 1, 3, 12, 2, 1, HydroID, HydroID, HydroID")
                .Add("River,NAME, 0, 4, 20, 0, 1, Name, Name, Name")
            End With
            'set input theme criteria
            dcLayers = m_hmsFunctions.GetApLayersByWrapper(ApConfig.apProgMgr, layerSpec, dialogSpec, fieldSpecs)
            If (dcLayers Is Nothing) Then
                errDesc = "Problem with input themes.  Operation cancelled!"
                Throw New ApplicationException(errDesc)
            End If

            ' Slot 0 holds the selected layers; when it is Nothing, slot 1 holds the error.
            apLayers = dcLayers.GetValue(0)

            ' When both slots are Nothing, the sub returns without any message.
            If (apLayers Is Nothing) Then
                errAux = dcLayers.GetValue(1)
                If (Not errAux Is Nothing) Then
                    errDesc = "Problem with input themes.  Operation cancelled!"
                    ' 20000 is the user pressing Exit, so the sub returns quietly.
                    If (errAux.Number = ApConstant.User_Quit_Error_Number) Then
                        ' Exit button hit
                        Exit Sub
                    Else
                        errDesc = errAux.toString() & " " & errDesc
                        Throw New ApplicationException(errDesc)
                    End If
                End If
            Else

                'one layers found.
                If (apLayers.Count = 0) Then
                    errDesc = "Problem with input layers,Operation cancelled!"
                    Throw New ApplicationException(errDesc)
                End If
                '---------------------------------
                'This is the main part of the wrapper. Call real work function
                nRes = RiverAutoNameWk(apLayers, opname)

                If (nRes <> ApConstant.User_Quit_Error_Number) AndAlso ([silent] = 0) Then
                    If (nRes = 0) Then
                        MsgBox("River autoname computation is completed!", vbInformation, opname)
                    Else
                        MsgBox("Error occurred while river autoname computation!", vbInformation, opname)
                    End If
                End If
            End If

        Catch ex As Exception
            'just show the error message.
            MsgBox(ex.Message, MsgBoxStyle.Information, "RiverAutoNameWp")
        End Try

    End Sub
    ''' <summary>
    ''' Worker that writes "R" &amp; HydroID*10 into NAME for every feature. It returns 0 on
    ''' success; on any error it discards the edits of its own session and rethrows.
    ''' </summary>
    Function RiverAutoNameWk(ByVal apLayers As ApLayers, ByVal title As String) As Long
        Dim apLayer As ApLayer, hydrographyFC As IFeatureClass
        Dim featLayer As IFeatureLayer
        Dim fCursor As IFeatureCursor, feat As IFeature
        Dim editWorkspace As IWorkspace
        Dim errText As String
        Dim PolyId As Long
        Dim nFeats As Long, pProg As IStepProgressor
        Dim hydroIDField As ApField
        Dim nameField As ApField
        Dim dataset As IDataset
        Dim tmpval As Object
        Dim editStarted As Boolean
        Try

            'we'll need the hydrography thms and river name field
            With apLayers

                apLayer = .GetApLayerByTagName("River")
                featLayer = apLayer.pLayer
                hydrographyFC = featLayer.FeatureClass

                ' Field indexes must be refreshed against this feature class before the index
                ' reads and writes in the loop.
                apLayer.Fields.UpdateFieldsIndex(hydrographyFC)

                'get the HydroID and name fields
                hydroIDField = apLayer.Fields.GetApFieldByTagName("HYDROID")
                nameField = apLayer.Fields.GetApFieldByTagName("NAME")


                nFeats = hydrographyFC.FeatureCount(Nothing)

                'init progress partial bar to track the calculation process
                pProg = m_app.StatusBar.ProgressBar
                pProg.Show()
                ' The progress bar is set up only for more than one feature, and the same check
                ' guards stepping it.
                If (nFeats > 1) Then
                    pProg.MaxRange = nFeats
                    pProg.MinRange = 0
                    'Initialize text
                    pProg.Message = "Computing river autoname."
                    'Increment by 'one progress step'.
                    pProg.StepValue = 1
                    pProg.Position = 0
                End If

                m_mousecursor.SetCursor(2)
                m_app.StatusBar.Message(0) = "Computing river autoname."

                'need to start using the editor object
                dataset = hydrographyFC
                editWorkspace = dataset.Workspace
                Call m_utilsGen.Try2RegisterAsVersioned(dataset, True)
                ' The features are fetched inside this edit session, so their stores are covered
                ' by the save or discard below.
                ApConfig.Editor.StartEditing(editWorkspace)
                editStarted = True
                ApConfig.Editor.StartOperation()

                'get all the records from this hydrography theme
                fCursor = hydrographyFC.Search(Nothing, False)
                'following loop calculates the names and updates the feature
                feat = fCursor.NextFeature

                PolyId = 0
                ' Continue turns false once the user presses Esc, and the cancel is then raised as
                ' an error so the Catch rolls back every name written so far.
                Dim pcancel As ESRI.ArcGIS.esriSystem.ITrackCancel = New ESRI.ArcGIS.Display.CancelTracker
                While Not feat Is Nothing 'loop through features

                    PolyId = PolyId + 1

                    If Not pcancel.Continue Then
                        'make sure the edits are consistent with the user's request
                        errText = "Operation cancelled by the user!"
                        Throw New ApplicationException(errText)
                    End If


                    'Chk if the value is present

                    tmpval = feat.Value(hydroIDField.index)
                    ' One null HydroID stops the whole run, and names already written are
                    ' discarded.
                    If (IsDBNull(tmpval)) Then
                        errText = "HydroID is not populated for " & apLayer.Name & "."
                        Throw New ApplicationException(errText)
                    End If
                    ' Example: HydroID 42 gives 420, so the name is "R420".
                    feat.Value(nameField.index) = "R" & tmpval * 10

                    Call feat.Store()

                    'update the feature and move on
                    feat = fCursor.NextFeature
                    If (nFeats > 1) Then
                        pProg.Step()
                        pProg.Message = "Computing river autoname " & PolyId & ".. Hit Esc to Cancel"
                    End If


                End While
                ApConfig.Editor.StopOperation("")
                ' True saves all stores from the single operation.
                ApConfig.Editor.StopEditing(True)

                If Not fCursor Is Nothing Then
                    Call ReleaseComObject(fCursor)
                    ' Setting the cursor to Nothing keeps the Finally block from releasing it a
                    ' second time.
                    fCursor = Nothing ' dereference the pointer to RELEASE :-)
                End If

                RiverAutoNameWk = 0
            End With


        Catch ex As Exception
            'in case of bad error the operation has to be aborted; a session the user had open
            'before this one could start is left as it is.
            If editStarted AndAlso (ApConfig.Editor.EditState = esriEditState.esriStateEditing) Then
                ApConfig.Editor.StopOperation("")
                ApConfig.Editor.StopEditing(False)
            End If
            RiverAutoNameWk = ApConstant.Forced_BY_EXCEPTION_Error_Number
            Throw ex
        Finally
            If Not pProg Is Nothing Then
                pProg.Hide()
            End If
            'release the explicitly instantiated cursor
            If Not fCursor Is Nothing Then
                Call ReleaseComObject(fCursor)
                fCursor = Nothing ' dereference the pointer to RELEASE :-)
            End If
            ' The refresh runs after success and failure, so the map shows the current names
            ' either way.
            m_activeview.Refresh()
        End Try

    End Function

End Class
