' Adds an ArcMap command that sets the NAME of every feature in a Subbasin polygon layer to "W"
' followed by ten times its HydroID. OnCreate sets the captions and help topic, and OnClick
' captures the document, map, view and cursor, then calls BasinAutoNameWp. BasinAutoNameWp checks
' that the framework and the unique-ID extension are loaded, builds the layer, dialog and field
' specs, and asks the framework to resolve the layer. BasinAutoNameWk then writes the names inside
' one edit session and rolls them back on any exception. BasinAutoNameWk uses m_mousecursor and
' m_activeview, which only OnClick assigns, so it must run after OnClick.
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Display
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Editor
Imports ApFramework9
<ComClass(BasinAutoName.ClassId, BasinAutoName.InterfaceId, BasinAutoName.EventsId)> _
Public Class BasinAutoName
    Inherits ESRI.ArcGIS.Utility.BaseClasses.BaseCommand

#Region "COM GUIDs"
    ''' <summary>
    ''' These are the COM identities that the ComClass attribute registers; changing them makes the
    ''' command a different COM class.
    ''' </summary>
    Public Const ClassId As String = "C324E4F0-E2A6-4CBE-B996-871EB9CD6FB9"
    Public Const InterfaceId As String = "C74BD58E-EBF8-4895-919A-ED4CF6D84FD8"
    Public Const EventsId As String = "2DF9A1FD-95D4-4181-808D-24679156F758"
#End Region

#Region "Class Constructor"
    ''' <summary>
    ''' State shared across methods: m_app comes from OnCreate, while the document, map, view and
    ''' cursor are captured on each OnClick and read later by BasinAutoNameWk.
    ''' </summary>
    Private m_app As IApplication
    Private m_doc As IMxDocument
    Private m_map As IMap
    Private m_activeview As IActiveView
    Private m_hmsConfig As HMSConfig
    Private m_mousecursor As IMouseCursor

    Private m_hmsFunctions As New HMSFunctions
    Private m_helpTopic As String
    Private m_utilsGen As New ApFramework9.ApUtilsGen
    Public Sub New()
    End Sub

    Public Overrides Sub OnCreate(ByVal hook As Object)
        m_app = hook
        ' The category comes from HMSConfig, and m_name joins it to the caption with an
        ' underscore, e.g. category_Basin Auto Name.
        m_hmsConfig = New HMSConfig(m_app, True, "hms")
        m_bitmap = Nothing
        m_category = m_hmsConfig.ToolsCategory ' "GARNEMEX-HMS"
        m_caption = "Basin Auto Name"
        m_message = "Basin Auto Name"
        m_name = m_category + "_" + m_caption
        m_toolTip = m_caption
        m_helpFile = ApConfig.helpFileName
        ' Reads an optional help topic stored under the "BasinAutoName" key of the configuration
        ' node; an empty result falls back to the caption on the next line.
        m_helpTopic = ApConfig.apProgMgr.GetFunctionParam(ApConfig.configNodeName(), "BasinAutoName", ApConfig.apProgMgr.GetResString(ApFramework9.ApKeyConstants.HelpTopic), "")
        m_helpTopic = IIf(m_helpTopic = "", m_caption, m_helpTopic)

    End Sub

#End Region
    Public Overrides Sub OnClick()
        Try
            m_doc = m_app.Document
            m_map = m_doc.FocusMap
            m_activeview = m_map
            m_mousecursor = New MouseCursorClass
            m_mousecursor.SetCursor(2)

            '********************************
            ' call the workProcedure
            '********************************
            Call BasinAutoNameWp(0)

        Catch ex As Exception
            ' A user quit arrives as an exception whose message is the user-quit error number as
            ' text, so it is matched case-insensitively and no message box is shown for it.
            If StrComp(ex.Message, CStr(ApConstant.User_Quit_Error_Number), CompareMethod.Text) <> 0 Then
                MsgBox(ex.Message, MsgBoxStyle.Information, m_caption)
            End If
        Finally
        End Try
    End Sub
    Private Sub BasinAutoNameWp(Optional ByVal silent As Integer = 0)
        '*** prepare
        Dim eTitle As String  ' procedure descrip for the benefit of the message box
        Dim layerTags As String
        Dim defaultNames As String
        Dim layerCaptions As String
        Dim layerNames As String
        Dim inputFlags As String
        Dim creationTypes As String
        Dim layerTypes As String
        Dim geometryTypes As String
        Dim featureTypes As String
        Dim layerFilter As String
        Dim eMapName As String
        Dim layerSpec() As Object
        Dim dialogSpec() As Object
        Dim eError As String
        Dim pErrorMgr As ApUniqueIDMgrExt.UniqueIDMgr
        Dim pUID As UID
        Dim fieldSpecs As Collection
        Dim dc As dCollection
        Dim apLayers As ApLayers
        Dim apError As ApError
        Dim lRetVal As Long

        Try
            If ApConfig.apProgMgr Is Nothing Then
                MsgBox("ApFramework9 is not loaded, load the framework and try again!", MsgBoxStyle.OkOnly)
                Exit Sub
            End If

            ' Looks up the unique-ID manager extension by its ProgID through the editor; the
            ' procedure aborts if that extension is not loaded.
            pUID = New UIDClass
            pUID.Value = "ApUniqueIDMgrExt.UniqueIDMgr"
            pErrorMgr = ApConfig.Editor.FindExtension(pUID)
            If pErrorMgr Is Nothing Then
                MsgBox("UniqueIDMgrExt is not found, load the extension and try again!", MsgBoxStyle.OkOnly)
                Exit Sub
            End If

            '*** 1. define the procedure info  
            layerTags = "Subbasin"
            ' Each spec string holds one entry, because the procedure works on a single existing
            ' Subbasin layer. The tag, default name, caption and layer name must all stay
            ' "Subbasin" to match the tag that BasinAutoNameWk looks up.
            inputFlags = "1"
            '0: an existing layer, not a new one
            creationTypes = "0"
            layerTypes = "0"
            geometryTypes = "4"
            featureTypes = "1"
            layerFilter = ""
            defaultNames = "Subbasin"
            layerCaptions = "Subbasin"
            layerNames = "Subbasin"

            '*** 2. collect the procedure params
            layerSpec = {layerTags, _
                            inputFlags, creationTypes, layerTypes, _
                            geometryTypes, featureTypes, _
                            layerFilter, _
                            defaultNames, layerCaptions, layerNames _
                            }

            '*** 3. define the title of the workprocess
            eTitle = "Basin Auto Name Computation"
            eMapName = ApConfig.apProgMgr.GetElementName(ApConfig.apProgMgr.pMxDoc.FocusMap)
            ' dialogMode is kept as a String and placed in dialogSpec with the title, a help link
            ' in which spaces in the topic become underscores, an empty entry, the focus-map name
            ' and the configuration node.
            Dim dialogMode As String
            dialogMode = 1
            '*** 4. collect the work params
            dialogSpec = {eTitle, _
                            ApConfigBasic.getAppPath() & ApConfig.helpFileName & "::/GARNEMEX-GeoHMS4.2.htm#" & Replace(Trim(m_helpTopic), " ", "_"), _
                            "", _
                            dialogMode, _
                            eMapName, _
                            ApConfig.configNodeName() _
                            }

            '*** 5. define cols
            fieldSpecs = New Collection

            With fieldSpecs
                '1 name, 2 type, 3 index, 4 length, 5 precision, 6 updatingFlag, 7 joinIndex, 8 valueFieldTag, 9 displayFieldTag, 10 showTooltipFieldTag
                .Add("Subbasin,NAME, 0, 4, 20, 0, 1, Name, Name, Name")
                .Add("Subbasin,HYDROID, 1, 3, 12, 2, 1, HydroID, HydroID, HydroID")
            End With

            ' The returned collection holds the resolved ApLayers at index 0 and an ApError at
            ' index 1; a Nothing collection means the framework could not return either of them.
            dc = m_hmsFunctions.GetApLayersByWrapper(ApConfig.apProgMgr, layerSpec, dialogSpec, fieldSpecs)
            If dc Is Nothing Then
                eError = "Problem with input themes.  Operation cancelled!"
                Throw New ApplicationException(eError)
            End If
            apLayers = dc.GetValue(0)
            If apLayers Is Nothing Then
                apError = dc.GetValue(1)
                If Not apError Is Nothing Then
                    eError = "Problem with input themes.  Operation cancelled!"
                    ' If the dialog was quit by the user, the procedure exits without a message;
                    ' any other framework error is prefixed to the cancellation text and raised.
                    If apError.Number <> ApConstant.User_Quit_Error_Number Then
                        eError = apError.toString + " " + eError
                        Throw New ApplicationException(eError)
                    Else
                        Exit Sub
                    End If
                End If

            ElseIf apLayers.Count = 0 Then
                eError = "Problem with input layers,Operation cancelled!"
                Throw New ApplicationException(eError)
            Else
                lRetVal = BasinAutoNameWk(apLayers, eTitle)
                'determine whether to display warning message box or not
                If lRetVal <> ApConstant.User_Quit_Error_Number AndAlso silent = 0 Then
                    If lRetVal = 0 Then
                        MsgBox("Basin autoname computation is completed!", MsgBoxStyle.Information, eTitle)
                    Else
                        MsgBox("Error occurred while basin autoname computation!", MsgBoxStyle.Information, eTitle)
                    End If
                End If
            End If

        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Information, "BasinAutoNameWp")
        End Try

    End Sub
    Public Function BasinAutoNameWk(ByVal apLayers As ApLayers, ByVal title As String) As Long

        Dim hydroID As Object
        Dim pFeature As IFeature
        Dim fcursor As ESRI.ArcGIS.Geodatabase.IFeatureCursor
        Dim pTrackCancel As ITrackCancel
        Dim pStatusBar As IStatusBar
        Dim pStepProg As IStepProgressor

        Dim hydrowID As ApField
        Dim nameID As ApField
        Dim pDataset As IDataset
        Dim layer As ApLayer

        Try
            Dim pFeatureLayer As IFeatureLayer
            Dim pFClass As IFeatureClass
            Dim count As Long
            Dim eMessage As String
            Dim pWorkspace As IWorkspace

            ' The tag must match the layer name used in the column strings and in layerTags.
            layer = apLayers.GetApLayerByTagName("Subbasin")
            pFeatureLayer = layer.pLayer
            pFClass = pFeatureLayer.FeatureClass
            ' Refreshes the field indexes against this feature class, because the .index values of
            ' the NAME and HYDROID fields are used directly with pFeature.Value in the loop.
            layer.Fields.UpdateFieldsIndex(pFClass)

            nameID = layer.Fields.GetApFieldByTagName("NAME")
            hydrowID = layer.Fields.GetApFieldByTagName("HYDROID")

            ' Opens a non-recycling cursor over all features with no filter; FeatureCount(Nothing)
            ' likewise counts every row and sizes the progress bar.
            fcursor = pFClass.Search(Nothing, False)
            count = pFClass.FeatureCount(Nothing)
            'Initialize the progress bar
            pStatusBar = m_app.StatusBar
            'Obtain the IStepProgressor interface from the status bar.
            pStepProg = pStatusBar.ProgressBar

            pStepProg.Show()
            ' The progressor range is configured, and later stepped, only when there is more than
            ' one feature; with a single feature the bar is shown but never advanced.
            If count > 1 Then
                'Set the properties of the step progressor.
                pStepProg.MaxRange = count
                pStepProg.MinRange = 0
                pStepProg.Message = "Computing basin autoname."
                pStepProg.StepValue = 1
                pStepProg.Position = 0

            End If
            m_mousecursor.SetCursor(2)
            m_app.StatusBar.Message(0) = "Computing basin autoname."
            pFeature = fcursor.NextFeature()
            pDataset = pFClass
            pWorkspace = pDataset.Workspace

            ' Tries to register the dataset as versioned before the edit session starts on its
            ' workspace.
            m_utilsGen.Try2RegisterAsVersioned(pDataset, True)
            'Open the editor session
            ApConfig.Editor.StartEditing(pWorkspace)
            ' All stores are wrapped in one edit operation, so StopEditing(True) saves every name
            ' together, and an exception discards all of them.
            ApConfig.Editor.StartOperation()

            Dim pos As Long = 0
            pTrackCancel = New CancelTracker
            While Not (pFeature Is Nothing)
                pos = pos + 1
                ' The cancel tracker is polled once per feature, so a cancel takes effect before
                ' the next feature is written.
                If Not pTrackCancel.Continue Then
                    eMessage = "Operation cancelled by the user!"
                    Throw New ApplicationException(eMessage)
                End If
                hydroID = pFeature.Value(hydrowID.index)
                ' A missing HydroID aborts the whole run. For example, a null value on the fifth
                ' feature causes the catch block to discard the four names already stored.
                If IsDBNull(hydroID) Then
                    eMessage = "HydroID is not populated for " + layer.Name + "."
                    Throw New ApplicationException(eMessage)
                End If
                ' For example, a HydroID of 123 gives 123 * 10 = 1230, so NAME becomes "W1230".
                pFeature.Value(nameID.index) = "W" & hydroID * 10

                pFeature.Store()
                pFeature = fcursor.NextFeature()
                ' pos counts the features written so far, and the progress message shows it.
                If count > 1 Then
                    pStepProg.Step()
                    pStepProg.Message = "Computing basin autoname " & pos & ".. Hit Esc to Cancel"
                End If

            End While

            'Stop the editing session
            ApConfig.Editor.StopOperation("")
            ApConfig.Editor.StopEditing(True)

            BasinAutoNameWk = 0

        Catch ex As Exception
            ' The edit session is closed without saving only if it is still open, which covers
            ' failures after StartEditing but not earlier ones.
            If ApConfig.Editor.EditState = esriEditState.esriStateEditing Then
                'Stop the editing session
                ApConfig.Editor.StopOperation("")
                ApConfig.Editor.StopEditing(False)
            End If
            BasinAutoNameWk = ApConstant.Forced_BY_EXCEPTION_Error_Number
            ' Because the exception is rethrown, callers get the exception rather than this return
            ' value; in BasinAutoNameWp it reaches the catch that shows the message.
            Throw ex
        Finally
            ' The cursor is released and the progressor hidden whether the run succeeds or fails,
            ' and the view is then redrawn so that the new names appear.
            If Not (fcursor Is Nothing) Then
                ReleaseComObject(fcursor)
                fcursor = Nothing
            End If
            If Not (pStepProg Is Nothing) Then
                pStepProg.Hide()
            End If

            m_activeview.Refresh()
        End Try

    End Function

End Class
