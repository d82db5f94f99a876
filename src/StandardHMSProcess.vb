Option Strict Off
Option Explicit On


Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Display
Imports ESRI.ArcGIS.DataSourcesFile
Imports ESRI.ArcGIS.Editor
Imports System.Math
Imports System.Environment
Imports ApFramework9
Imports ESRI.APWR.ApHydro


''' <summary>
''' Adds a command that asks for the Subbasin and River layers and their HMS fields, then shows a
''' form for the loss, transform, baseflow and route methods. It writes the chosen codes into the
''' selected features of both layers in one edit session.
''' </summary>
<ComClass(StandardHMSProcess.ClassId, StandardHMSProcess.InterfaceId, StandardHMSProcess.EventsId)> Public Class StandardHMSProcess
    Inherits ESRI.ArcGIS.Utility.BaseClasses.BaseCommand

    ''' <summary>
    ''' These three constants are the COM identifiers that the ComClass attribute on the class uses
    ''' for registration. They must stay fixed once the command is registered.
    ''' </summary>
    Public Const ClassId As String = "2A48108F-3559-4025-899C-C6C5035F20F7"
    Public Const InterfaceId As String = "D7CA807D-981B-4186-8363-DD13336A13E5"
    Public Const EventsId As String = "5707550E-1850-45D5-9F3D-4EA96BFFD225"

    ''' <summary>
    ''' m_app is set once in OnCreate. m_doc, m_map and m_activeview are refreshed from it on every
    ''' click, so they follow the map that has focus.
    ''' </summary>
    Private m_app As IApplication
    Private m_doc As IMxDocument
    Private m_map As IMap
    Private m_activeview As IActiveView
    Private m_hmsConfig As HMSConfig
    ''' <summary>
    ''' m_mousecursor is created in OnClick and reused by SelectHMSProcessWk, so that function
    ''' depends on OnClick having run first.
    ''' </summary>
    Private m_mousecursor As IMouseCursor
    Private m_hmsFunctions As New HMSFunctions
    ''' <summary>
    ''' m_helpTopic is resolved once in OnCreate and later becomes the anchor of the help link shown
    ''' on the layer form.
    ''' </summary>
    Private m_helpTopic As String
    Private m_utilsGen As New ApUtilsGen

    Public Sub New()
        MyBase.New()

    End Sub

    ''' <summary>
    ''' hook is the host application. Everything else in the class reaches the document, the status
    ''' bar and the map through it.
    ''' </summary>
    Public Overrides Sub OnCreate(ByVal hook As Object)
        m_app = hook
        m_hmsConfig = New HMSConfig(m_app, True, "hms")
        m_bitmap = Nothing
        m_category = m_hmsConfig.ToolsCategory
        m_caption = "Select HMS Processes"
        m_message = "Select HMS Processes"
        ' The command name joins category and caption with an underscore, so changing either one
        ' changes the name the command is known by.
        m_name = m_category & "_" & m_caption
        m_toolTip = m_caption
        m_helpFile = ApConfig.helpFileName
        ' Looks up a configured help topic under the SelectHMSProcess key in the framework
        ' configuration node.
        m_helpTopic = ApConfig.apProgMgr.GetFunctionParam(ApConfig.configNodeName, "SelectHMSProcess", ApConfig.apProgMgr.GetResString(ApKeyConstants.apResxHMSGroup))
        ' An empty configured topic falls back to the caption, so the help anchor always has text.
        m_helpTopic = IIf(m_helpTopic = "", m_caption, m_helpTopic)
    End Sub

    Public Overrides Sub OnClick()
        Try
            m_doc = m_app.Document
            m_map = m_doc.FocusMap
            ' Under Option Strict Off this assignment takes the active view interface of the focus
            ' map; m_activeview is refreshed at the end of SelectHMSProcessWk.
            m_activeview = m_map

            m_mousecursor = New MouseCursor
            m_mousecursor.SetCursor(2)

            ' Passing silent 0 lets the wrapper show its completion or error message boxes.
            SelectHMSProcessWp(silent:=0)
        Catch ex As Exception
            ' A user cancel arrives as an exception whose message equals the cancel error code
            ' written as a number. Such an exception is dropped quietly, and any other message is
            ' shown.
            If StrComp(ex.Message, CLng(BrinoDor_Globals.ErrorCodes.BrinoDor_CancelSelected), CompareMethod.Text) = 0 Then
            Else
                MsgBox(ex.Message, MsgBoxStyle.Information, m_caption)
            End If

        Finally

        End Try
    End Sub


    ' SelectHMSProcessWp
    ' purpose: user selects behaviour for subbasins and rivers
    ' Called from: OnClick
    ' Calls to:
    '   GetApLayersByWrapper
    '   SelectHMSProcessWk
    Private Sub SelectHMSProcessWp(ByVal silent As Integer)

        Try

            ' Every later step uses the framework program manager, so the command stops here with
            ' a message when it is absent.
            If ApConfig.apProgMgr Is Nothing Then
                MsgBox("ApFramework9 is not loaded, load the framework and try again!")
                Exit Sub
            End If
            Dim pSubbasinLayer As ApLayer
            Dim layerTags, inputFlags, creationTypes, layerTypes, defaultNames As String
            Dim geometryTypes, featureTypes, layerCaptions, layerFilter, layerNames As String
            ' Each comma-separated string below holds one entry per layer, in the same order as
            ' layerTags. Position 0 describes Subbasin and position 1 describes River.
            layerTags = "Subbasin,River"
            inputFlags = "1,1"
            creationTypes = "0,0"
            layerTypes = "0,0"
            geometryTypes = "4,3"
            featureTypes = "1,1"
            layerFilter = ""
            defaultNames = "Subbasin,River"
            layerCaptions = "Subbasin,River"
            layerNames = "Subbasin,River"
            ' The ten lists are packed into one array and handed as a single argument to
            ' GetApLayersByWrapper.
            Dim layerTable As Object = _
            {layerTags, inputFlags, creationTypes, layerTypes, _
             geometryTypes, featureTypes, layerFilter, _
             defaultNames, layerCaptions, layerNames}

            Dim title As String = "Select HMS Process"

            ' The second entry is the help link. It is built from the application path, the help
            ' file and a page, with the topic as anchor and spaces turned into underscores. For
            ' example, a topic of "Select HMS Processes" becomes the anchor
            ' "Select_HMS_Processes".
            Dim formTable As Object = _
            {title, _
             ApConfigBasic.getAppPath & ApConfig.helpFileName & "::/BrinoDor4.2.htm#" & Replace(Trim(m_helpTopic), " ", "_"), _
             "", CStr(ApConfig.apProgMgr.Form_Default_Reserved), _
             ApConfig.apProgMgr.GetElementName(ApConfig.apProgMgr.pMxDoc.FocusMap), _
             ApConfig.configNodeName}

            'field Tag, FieldName, data type (Str or Long), Choice (1 - Combobox),
            '   IsEditable (1 - tru), Precision, Scale, DefaultValue, UtilityTag, UtilityFieldType
            '       where will retain if not populated in the utility
            Dim fieldTable As New Collection
            ' Each entry begins with the layer tag it belongs to. SelectHMSProcessWk later finds
            ' these fields by the same tags, PCTIMP through ROUTEMET.
            fieldTable.Add("Subbasin,PCTIMP, 0, 3, 14, 2, 1, PctImp, PctImp, PctImp")
            fieldTable.Add("Subbasin,INITABST, 0, 3, 14, 2, 1, InitAbst, InitAbst, InitAbst")
            fieldTable.Add("Subbasin,LOSSMET, 0, 4, 50, 2, 1, LossMet, LossMet, LossMet")
            fieldTable.Add("Subbasin,TRANSMET, 0, 4, 50, 2, 1, TransMet, TransMet, TransMet")
            fieldTable.Add("Subbasin,BASEMET, 0, 4, 50, 2, 1, BaseMet, BaseMet, BaseMet")
            fieldTable.Add("River,ROUTEMET, 0, 4, 50, 2, 1, RouteMet, RouteMet, RouteMet")


            Dim layers As dCollection
            ' The result is keyed by strings: "0" holds the chosen layers and "1" holds an error
            ' when no layers came back.
            layers = m_hmsFunctions.GetApLayersByWrapper(ApConfig.apProgMgr, layerTable, formTable, fieldTable)
            If layers Is Nothing Then
                Dim sMsg As String = "Problem with input themes.  Operation cancelled!"
                Throw New ApplicationException(sMsg)
            End If

            Dim srcLayer As ApLayers = layers.GetValue(CStr(0))
            If srcLayer Is Nothing Then
                Dim errX As ApError = layers.GetValue(CStr(1))
                Dim sMsg As String = "Problem with input themes.  Operation cancelled!"
                If Not errX Is Nothing Then
                    ' A cancel reported through the error entry ends the command without any
                    ' message. Any other error is prefixed to the general message and raised.
                    If errX.Number <> BrinoDor_Globals.ErrorCodes.BrinoDor_CancelSelected Then
                        sMsg = errX.toString & " " & sMsg
                        Throw New ApplicationException(sMsg)
                    Else
                        Exit Sub
                    End If
                End If
            Else
                ' An empty layer collection is treated like a failure rather than as nothing to
                ' do.
                If srcLayer.Count = 0 Then
                    Dim sMsg As String = "Problem with input layers,Operation cancelled!"
                    Throw New ApplicationException(sMsg)
                End If

                Dim retVal As Long
                retVal = SelectHMSProcessWk(srcLayer, title)
                ' A cancel code from the worker shows nothing. Otherwise 0 means success and any
                ' other value reports an error, and both messages are suppressed when silent is
                ' nonzero.
                If retVal <> BrinoDor_Globals.ErrorCodes.BrinoDor_CancelSelected Then
                    If silent = 0 Then
                        If retVal = 0 Then
                            MsgBox("HMS process selection is completed!", MsgBoxStyle.Information, title)
                        Else
                            MsgBox("Error occurred while selecting HMS process!", MsgBoxStyle.Information, title)

                        End If
                    End If

                End If
            End If
        Catch ex As Exception

            ' Exceptions raised above and rethrown from SelectHMSProcessWk all end here as an
            ' information box.
            MsgBox(ex.Message, MsgBoxStyle.Information, "SelectHMSProcessWp")
            Exit Sub
        End Try
    End Sub

    ''' <summary>
    ''' Returns 0 after saving both layers' edits and the cancel code when the form comes back
    ''' cleared. It raises on any failure after rolling back an edit session it started. It uses
    ''' m_mousecursor, m_map and m_activeview, so OnClick must have set them first.
    ''' </summary>
    Public Function SelectHMSProcessWk(ByVal apLayers As ApLayers, ByVal title As String) As Long
        Dim retVal As Long
        Dim pStatusBar As IStatusBar
        Dim pStepPro As IStepProgressor
        Dim pCancelTracker As ITrackCancel
        Dim fieldIndex As Long
        Dim dataset As IDataset
        Dim pWorkspaceEdit As IWorkspaceEdit

        Dim pSubbasinLayer As ApLayer
        Dim pSubbasinFeatureLayer As IFeatureLayer
        Dim pSubbasinFeatureClass As IFeatureClass

        Dim pRiverLayer As ApLayer
        Dim pRiverFeatureLayer As IFeatureLayer
        Dim pRiverFeatureClass As IFeatureClass

        Dim pSubbasinFeature As IFeature
        Dim pSubbasinFeatureCursor As IFeatureCursor
        Dim lSubbasinSelSetCount As Long
        Dim pSubbasinSelectionSet As ISelectionSet = Nothing

        Dim pRiverSelectionSet As ISelectionSet = Nothing
        Dim pRiverFeatureCursor As IFeatureCursor
        Dim pRiverFeature As IFeature
        Dim lRiverSelSetCount As Long
        Dim riverSelectionWasEmpty As Boolean = False 'whether the selection set was empty

        Dim subbasinFeati As Long
        Dim lossMtdFldIndex, initabstFldIndex As Long
        Dim baseMtdFldIndex, transMtdFldIndex As Long
        Dim routeFldIndex As Long
        Dim lossMtdDomain As ICodedValueDomain
        Dim basetypeDomain As ICodedValueDomain
        Dim transtypeDomain As ICodedValueDomain
        Dim routeMtdDomain As ICodedValueDomain
        Dim lossMtdFld As IField
        Dim routeFld As IField
        Dim msg As String
        Dim mapSelectionWasEmpty As Boolean = False 'whether the selection set was empty
        Dim editStarted As Boolean = False 'whether this function started the edit session

        Try

            pSubbasinLayer = apLayers.GetApLayerByTagName("Subbasin")
            pSubbasinFeatureLayer = pSubbasinLayer.pLayer
            pSubbasinFeatureClass = pSubbasinFeatureLayer.FeatureClass
            ' Refreshes the stored field indexes against the actual feature class before any index
            ' is read, so the indexes below match the current schema.
            pSubbasinLayer.Fields.UpdateFieldsIndex(pSubbasinFeatureClass)

            pRiverLayer = apLayers.GetApLayerByTagName("River")
            pRiverFeatureLayer = pRiverLayer.pLayer
            pRiverFeatureClass = pRiverFeatureLayer.FeatureClass
            pRiverLayer.Fields.UpdateFieldsIndex(pRiverFeatureClass)

            fieldIndex = pSubbasinLayer.Fields.GetApFieldByTagName("PCTIMP").index
            initabstFldIndex = pSubbasinLayer.Fields.GetApFieldByTagName("INITABST").index
            lossMtdFldIndex = pSubbasinLayer.Fields.GetApFieldByTagName("LOSSMET").index
            transMtdFldIndex = pSubbasinLayer.Fields.GetApFieldByTagName("TRANSMET").index
            baseMtdFldIndex = pSubbasinLayer.Fields.GetApFieldByTagName("BASEMET").index
            routeFldIndex = pRiverLayer.Fields.GetApFieldByTagName("ROUTEMET").index


            'get the lut codes for the loss method and base in the subbasin layer
            lossMtdFld = pSubbasinFeatureClass.Fields.Field(lossMtdFldIndex)
            lossMtdDomain = lossMtdFld.Domain
            lossMtdFld = pSubbasinFeatureClass.Fields.Field(transMtdFldIndex)
            transtypeDomain = lossMtdFld.Domain
            lossMtdFld = pSubbasinFeatureClass.Fields.Field(baseMtdFldIndex)
            basetypeDomain = lossMtdFld.Domain

            'get the lut codes for the route method in the river layer
            routeFld = pRiverFeatureClass.Fields.Field(routeFldIndex)
            routeMtdDomain = routeFld.Domain

            pStatusBar = m_app.StatusBar
            pStepPro = pStatusBar.ProgressBar
            pCancelTracker = New CancelTracker

            'get subbasinFeatureLayer's selectionset
            retVal = m_hmsFunctions.GetSelectionFeatureLayer(pSubbasinFeatureLayer, pSubbasinFeatureCursor, lSubbasinSelSetCount, pSubbasinSelectionSet, mapSelectionWasEmpty)

            If Not retVal = 0 Then
                Dim sMsg As String = "Could not get the selection set for " & pSubbasinLayer.Name & ",Operation cancelled!"
                Throw New ApplicationException(sMsg)
            End If

            pStepPro.Show()
            ' The progress range is configured only for more than one feature. The loop steps the
            ' bar under the same test, so a single feature never steps it.
            If lSubbasinSelSetCount > 1 Then
                pStepPro.MaxRange = lSubbasinSelSetCount
                pStepPro.MinRange = 0
                pStepPro.Message = "Select HMS process for subbasin."
                pStepPro.StepValue = 1
                pStepPro.Position = 0
            End If

            m_mousecursor.SetCursor(2)
            m_app.StatusBar.Message(0) = "Select HMS process for subbasin."


            ' Only one selection form is kept in the shared holder, so an earlier instance is
            ' closed before a new one replaces it.
            If Not HMSSelectHMSProcessForms.SelectHMSProcessForm Is Nothing Then
                HMSSelectHMSProcessForms.SelectHMSProcessForm.Close()
            End If

            Dim SelectHMSProcessForm As New SelectHMSProcess(lossMtdDomain, transtypeDomain, basetypeDomain, routeMtdDomain)

            HMSSelectHMSProcessForms.SelectHMSProcessForm = SelectHMSProcessForm
            ' The dialog is modal. The lines that follow read the user's choices from the same
            ' shared instance afterwards.
            HMSSelectHMSProcessForms.SelectHMSProcessForm.ShowDialog()

            ' A cleared shared reference after the dialog closes is taken as the user cancelling.
            ' Returning here still runs the Finally block.
            If HMSSelectHMSProcessForms.SelectHMSProcessForm Is Nothing Then
                SelectHMSProcessWk = BrinoDor_Globals.ErrorCodes.BrinoDor_CancelSelected
                Exit Function
            End If


            dataset = pSubbasinFeatureClass
            pWorkspaceEdit = dataset.Workspace
            m_utilsGen.Try2RegisterAsVersioned(dataset, True)

            'editing the subbasin layer
            ApConfig.Editor.StartEditing(pWorkspaceEdit)
            ' The flag is set right after the session starts, so the Catch block abandons only a
            ' session this function opened.
            editStarted = True
            ' One operation covers both the subbasin and the river updates and is stopped once
            ' after the river loop.
            ApConfig.Editor.StartOperation()

            subbasinFeati = 0

            m_mousecursor.SetCursor(2)
            pSubbasinFeature = pSubbasinFeatureCursor.NextFeature
            ' Each chosen combo text is turned into its coded-domain code once, before the loop.
            ' An empty code leaves that field unchanged on every feature.
            Dim lossmtd As String = HMSFunctions.ReturnCodedValueDomainCode2(HMSSelectHMSProcessForms.SelectHMSProcessForm.LossMethodDomain, HMSSelectHMSProcessForms.SelectHMSProcessForm.cboLoss.Text)
            Dim transmtd As String = HMSFunctions.ReturnCodedValueDomainCode2(HMSSelectHMSProcessForms.SelectHMSProcessForm.TransMethodDomain, HMSSelectHMSProcessForms.SelectHMSProcessForm.cboTrans.Text)
            Dim basemtd As String = HMSFunctions.ReturnCodedValueDomainCode2(HMSSelectHMSProcessForms.SelectHMSProcessForm.BaseflowTypeDomain, HMSSelectHMSProcessForms.SelectHMSProcessForm.cboBaseflow.Text)
            Dim routemtd As String = HMSFunctions.ReturnCodedValueDomainCode2(HMSSelectHMSProcessForms.SelectHMSProcessForm.RouteMetDomain, HMSSelectHMSProcessForms.SelectHMSProcessForm.cboRoute.Text)

            While Not pSubbasinFeature Is Nothing
                subbasinFeati = subbasinFeati + 1


                ' Cancellation is checked before each feature. The exception it raises reaches the
                ' Catch block, which stops editing without saving, so the updates already made are
                ' discarded.
                If Not pCancelTracker.Continue() Then
                    msg = "Operation cancelled by the user!"
                    Throw New ApplicationException(msg)
                End If

                ' Null impervious percentage and initial abstraction values become 0, while
                ' existing values are kept. Method fields, by contrast, are overwritten whenever a
                ' code was chosen.
                If IsDBNull(pSubbasinFeature.Value(fieldIndex)) Then
                    pSubbasinFeature.Value(fieldIndex) = 0
                End If

                If IsDBNull(pSubbasinFeature.Value(initabstFldIndex)) Then
                    pSubbasinFeature.Value(initabstFldIndex) = 0
                End If
                If Not lossmtd = "" Then
                    pSubbasinFeature.Value(lossMtdFldIndex) = lossmtd
                End If

                If Not transmtd = "" Then
                    pSubbasinFeature.Value(transMtdFldIndex) = transmtd
                End If

                If Not basemtd = "" Then
                    pSubbasinFeature.Value(baseMtdFldIndex) = basemtd
                End If
                pSubbasinFeature.Store()
                ' The next feature is fetched before the progress step, so the loop ends as soon
                ' as the cursor returns Nothing.
                pSubbasinFeature = pSubbasinFeatureCursor.NextFeature

                If lSubbasinSelSetCount > 1 Then
                    pStepPro.Step()
                    pStepPro.Message = "Select HMS Process for Subbasin" & subbasinFeati & ".. Hit Esc to Cancel"
                End If
            End While


            If Not pSubbasinFeatureCursor Is Nothing Then
                ' The cursor is released and cleared here, so the Finally block does not release
                ' it a second time.
                ReleaseComObject(pSubbasinFeatureCursor)
                pSubbasinFeatureCursor = Nothing
            End If

            'get the number of river features
            retVal = m_hmsFunctions.GetSelectionFeatureLayer(pRiverFeatureLayer, pRiverFeatureCursor, lRiverSelSetCount, pRiverSelectionSet, riverSelectionWasEmpty)

            If Not retVal = 0 Then
                'we are currently not handling rivers with no matched sub - in future add self junctions to these if needed
                Dim sMsg As String = "Could not get the selection set for " & pRiverLayer.Name & ",Operation cancelled!"
                Throw New ApplicationException(sMsg)
            End If


            pStepPro.Show()
            If lRiverSelSetCount > 1 Then
                pStepPro.MaxRange = lRiverSelSetCount
                pStepPro.MinRange = 0
                pStepPro.Message = "Select HMS process for river"
                pStepPro.StepValue = 1
                pStepPro.Position = 0
            End If

            m_mousecursor.SetCursor(2)
            m_app.StatusBar.Message(0) = "Select HMS process for river"


            ' The counter is reset and reused to number the river features in the progress
            ' message.
            subbasinFeati = 0

            m_mousecursor.SetCursor(2)
            pRiverFeature = pRiverFeatureCursor.NextFeature

            While Not pRiverFeature Is Nothing
                subbasinFeati = subbasinFeati + 1

                If Not pCancelTracker.Continue() Then
                    msg = "Operation cancelled by the user!"
                    Throw New ApplicationException(msg)
                End If
                'assuming route method selects the routeMtd codes

                If Not routemtd = "" Then
                    pRiverFeature.Value(routeFldIndex) = routemtd
                End If

                pRiverFeature.Store()
                pRiverFeature = pRiverFeatureCursor.NextFeature
                If lRiverSelSetCount > 1 Then
                    pStepPro.Step()
                    pStepPro.Message = "Select HMS Process for river" & subbasinFeati & ".. Hit Esc to Cancel"
                End If
            End While

            If Not pRiverFeatureCursor Is Nothing Then
                ReleaseComObject(pRiverFeatureCursor)
                pRiverFeatureCursor = Nothing
            End If

            ApConfig.Editor.StopOperation("")
            ' Passing True saves every subbasin and river change made in the operation.
            ApConfig.Editor.StopEditing(True)

            ''handle return
            SelectHMSProcessWk = 0
            ' The original selections are restored only on success, and only for a layer whose map
            ' selection was not empty when it was read.
            If Not riverSelectionWasEmpty Then
                m_hmsFunctions.ReAssignSelectionSet(m_map, pRiverFeatureLayer, pRiverSelectionSet)
            End If
            If Not mapSelectionWasEmpty Then
                m_hmsFunctions.ReAssignSelectionSet(m_map, pSubbasinFeatureLayer, pSubbasinSelectionSet)
            End If
            Exit Function

        Catch ex As Exception
            ' A session the user had open before this one could start is left as it is.
            If editStarted AndAlso ApConfig.Editor.EditState = esriEditState.esriStateEditing Then
                ApConfig.Editor.StopOperation("")
                ApConfig.Editor.StopEditing(False)
            End If
            ' The return code is set, but the rethrown exception is what reaches
            ' SelectHMSProcessWp, which shows its message.
            SelectHMSProcessWk = BrinoDor_Globals.ErrorCodes.BrinoDor_GdbOperNotStarted
            Throw ex
        Finally
            ' The progress bar is hidden on every exit, including the early cancel return and
            ' failures.
            If Not (pStepPro Is Nothing) Then
                pStepPro.Hide()
            End If
            ' The cursors still set here were left by a cancel or a failure.
            If Not pSubbasinFeatureCursor Is Nothing Then
                ReleaseComObject(pSubbasinFeatureCursor)
            End If
            If Not pRiverFeatureCursor Is Nothing Then
                ReleaseComObject(pRiverFeatureCursor)
            End If
            ' The map is redrawn on every exit so that stored or discarded edits show.
            m_activeview.Refresh()
        End Try
    End Function

End Class
