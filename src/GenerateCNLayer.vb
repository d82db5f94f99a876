' Adds a map command that fills the curve number field of selected soil/land use polygons from a
' lookup table of curve numbers per land use and soil group. OnCreate sets the command's caption,
' category and help topic. OnClick captures the focus map and its active view, sets the wait
' cursor and calls GenerateCNWp with silent set to 0. GenerateCNWp checks that the framework and
' the unique ID manager are loaded, asks the framework to pick the polygon layer and lookup table
' with their fields, and hands the resulting layer collection to GenerateCNWk. GenerateCNWk caches
' the lookup table in memory, then walks the selected polygons inside an edit session, writing an
' area-weighted value into each matched feature and saving every 4999 features.
Option Strict Off
Option Explicit On

Imports ApFramework9
Imports ESRI.ArcGIS.Catalog
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Display
Imports ESRI.ArcGIS.Editor
Imports ESRI.ArcGIS.Geoprocessing

''' <summary>
''' The ComClass attribute exposes the command to COM under the three GUID constants below, so
''' changing them makes it a different COM class from any already registered one.
''' </summary>
<ComClass(GenerateCNLayer.ClassId, GenerateCNLayer.InterfaceId, GenerateCNLayer.EventsId)> _
Public Class GenerateCNLayer : Inherits ESRI.ArcGIS.Utility.BaseClasses.BaseCommand

    Public Const ClassId As String = "23C587BB-36A6-4FC5-A9F7-977AFA29895F"
    Public Const InterfaceId As String = "84CE8BD9-EE06-49CE-BEBB-AE210E563851"
    Public Const EventsId As String = "B58A62B0-42BF-470F-BFF9-80C912B4BE3B"

    Private m_app As IApplication
    ''' <summary>
    ''' The document, map, view and cursor fields are filled on each OnClick. GenerateCNWk reads
    ''' m_app, m_mousecursor and m_activeview, so it expects OnClick to have run first.
    ''' </summary>
    Private m_doc As IMxDocument
    Private m_map As IMap
    Private m_activeview As IActiveView
    Private m_hmsConfig As HMSConfig
    Private m_mousecursor As IMouseCursor
    ''' <summary>
    ''' Created with the command and shared by GenerateCNWp, which gets the layers through it, and
    ''' GenerateCNWk, which gets the selection cursor through it.
    ''' </summary>
    Private m_hmsFunctions As HMSFunctions = New HMSFunctions
    Private m_helpTopic As String
    Private m_utilsGen As ApUtilsGen = New ApUtilsGenClass

    Public Sub New()
        MyBase.New()
    End Sub

    Public Overrides Sub OnCreate(ByVal hook As Object)
        m_app = CType(hook, IApplication)
        m_hmsConfig = New HMSConfig(m_app, True, "hms")
        MyBase.m_bitmap = Nothing
        MyBase.m_category = m_hmsConfig.ToolsCategory
        MyBase.m_caption = "Generate CN Layer"
        MyBase.m_message = "Generate CN Layer"
        ' The internal name is the category, an underscore and the caption.
        MyBase.m_name = m_category & "_" & m_caption   'localizable text 
        MyBase.m_toolTip = m_caption
        MyBase.m_helpFile = ApConfig.helpFileName
        ' The help topic comes from the framework configuration under the GenerateCNLayer entry.
        ' The next line falls back to the caption when that lookup returns an empty string.
        m_helpTopic = ApConfig.apProgMgr.GetFunctionParam(ApConfig.configNodeName, "GenerateCNLayer", ApConfig.apProgMgr.GetResString(ApKeyConstants.CNHelpKey), "")
        m_helpTopic = IIf(m_helpTopic = "", MyBase.m_caption, m_helpTopic)
    End Sub

    Public Overrides Sub OnClick()
        Try
            m_doc = m_app.Document
            m_map = m_doc.FocusMap
            ' The focus map object is used through its IActiveView interface. GenerateCNWk
            ' refreshes it when it finishes, whether or not it succeeded.
            m_activeview = m_map

            m_mousecursor = New ESRI.ArcGIS.Framework.MouseCursor
            m_mousecursor.SetCursor(2)

            ' Passing 0 for silent makes GenerateCNWp show the completion or error message box.
            GenerateCNWp(0)
        Catch ex As Exception
            ' An exception whose message equals the user-quit error number is treated as a cancel
            ' and shown to no one. Errors raised inside GenerateCNWp are reported by its own
            ' handler and do not reach here.
            If StrComp(ex.Message, CStr(ApConstant.User_Quit_Error_Number), CompareMethod.Text) <> 0 Then
                MsgBox(ex.Message, MsgBoxStyle.Information, m_caption)
            End If
        Finally
        End Try
    End Sub

    '******************************************************************************
    'Returns:     Nothing
    'Purpose:     Collects the input layers and computes the curve numbers.
    'Called by:   OnClick
    'Calls:       GetApLayersByWrapper, GenerateCNWk
    'Assumes:
    'Effects:     Writes the curve number of each selected soil/land use polygon.
    'Throws:
    'Notes:
    'Modified
    'Date  By  Reason
    '******************************************************************************
    Private Sub GenerateCNWp(ByVal silent As Integer)
        Try
            Dim layerSpec() As Object
            Dim title As String
            Dim fieldSpecs As Collection
            ' Both checks end the command with a message before any dialog opens or any data is
            ' read.
            If ApConfig.apProgMgr Is Nothing Then
                MsgBox("ApFramework9 is not loaded, load the framework and try again!")
                Exit Sub
            End If
            'Ensure UniqueIDMgr is loaded.
            Dim pUID As UID = New UIDClass
            pUID.Value = "ApUniqueIDMgrExt.UniqueIDMgr"
            ' The extension is looked up through the framework's editor by its ProgID.
            Dim pUniqueIDMgr As ApUniqueIDMgrExt.UniqueIDMgr = ApConfig.Editor.FindExtension(pUID)
            If pUniqueIDMgr Is Nothing Then
                MsgBox("UniqueIDMgrExt is not found, load the extension and try again!")
                Exit Sub
            End If

            ' Each of the ten entries is a comma-separated list whose positions pair with the two
            ' layer tags in entry 0, so the polygon layer comes first and the lookup table second.
            ' Entry 6 is left empty. GenerateCNWk finds the layers again by these tags.
            layerSpec = New Object(9) {}
            layerSpec(0) = "SoilLUPoly,CNLookup"
            layerSpec(1) = "1,1"
            layerSpec(2) = "0,0"
            layerSpec(3) = "0,10"
            layerSpec(4) = "4,7"
            layerSpec(5) = "1,1"
            layerSpec(6) = ""
            layerSpec(7) = "cnPoly,CNLookup"
            layerSpec(8) = "Curve Number Polygon,Curve Number Lookup Table"
            layerSpec(9) = "cnPoly,CNLookup"

            title = "Curve Number Generation"

            Dim mapName As String = ApConfig.apProgMgr.GetElementName(ApConfig.apProgMgr.pMxDoc.FocusMap)
            ' The dialog spec passes the title, the full help file path, the help topic, the
            ' string "1", the focus map name and the configuration node name to the layer picker.
            Dim dialogSpec(5) As Object
            dialogSpec(0) = title
            dialogSpec(1) = ApConfigBasic.getAppPath() & ApConfig.helpFileName
            dialogSpec(2) = m_helpTopic
            dialogSpec(3) = CStr(1)
            dialogSpec(4) = mapName
            dialogSpec(5) = ApConfig.configNodeName

            fieldSpecs = New Collection
            ' Each entry starts with a layer tag from layerSpec(0) followed by the field tag
            ' GenerateCNWk looks up.
            fieldSpecs.Add("SoilLUPoly,LANDUSE, 1, 3, 12, 2, 1, LandUse, LandUse, LandUse")
            fieldSpecs.Add("SoilLUPoly,PCTA, 1, 3, 12, 2, 1, PctA, PctA, PctA")
            fieldSpecs.Add("SoilLUPoly,PCTB, 1, 3, 12, 2, 1, PctB, PctB, PctB")
            fieldSpecs.Add("SoilLUPoly,PCTC, 1, 3, 12, 2, 1, PctC, PctC, PctC")
            fieldSpecs.Add("SoilLUPoly,PCTD, 1, 3, 12, 2, 1, PctD, PctD, PctD")
            ' CN is the field GenerateCNWk writes. It reads every other field listed here but does
            ' not change them.
            fieldSpecs.Add("SoilLUPoly,CN, 0, 3, 12, 2, 1, CN, CN, CN")
            fieldSpecs.Add("CNLookup,A, 1, 3, 12, 2, 1, A, A, A")
            fieldSpecs.Add("CNLookup,B, 1, 3, 12, 2, 1, B, B, B")
            fieldSpecs.Add("CNLookup,C, 1, 3, 12, 2, 1, C, C, C")
            fieldSpecs.Add("CNLookup,D, 1, 3, 12, 2, 1, D, D, D")
            ' The LUVALUE tag maps to the lookup table's Value field, which is the key matched
            ' against each polygon's LandUse.
            fieldSpecs.Add("CNLookup,LUVALUE, 1, 3, 12, 2, 1, Value, Value, Value")

            Dim pApLayers As ApLayers
            Dim pError As ApError
            Dim msg As String
            Dim returnres As Long
            ' The wrapper returns a collection whose item 0 holds the chosen layers and whose item
            ' 1 holds an error when no layers came back.
            Dim dCol As dCollection = m_hmsFunctions.GetApLayersByWrapper(ApConfig.apProgMgr, layerSpec, dialogSpec, fieldSpecs)
            If dCol Is Nothing Then
                msg = "Problem with input themes.  Operation cancelled!"
                Dim areEx As New ApplicationException(msg)
                Throw areEx
            Else
                pApLayers = dCol.GetValue(0)
                ' When both the layers and the error are Nothing, the sub ends without any
                ' message.
                If pApLayers Is Nothing Then
                    pError = dCol.GetValue(1)
                    If Not pError Is Nothing Then
                        msg = "Problem with input themes.  Operation cancelled!"
                        ' A user quit in the dialog ends quietly. Any other error is prefixed to
                        ' the cancel message and shown by the Catch below.
                        If pError.Number = ApConstant.User_Quit_Error_Number Then
                            Exit Sub
                        Else
                            msg = pError.toString & " " & msg
                            Dim areEx As New ApplicationException(msg)
                            Throw areEx
                        End If
                    End If
                ElseIf pApLayers.Count = 0 Then
                    msg = "Problem with input layers,Operation cancelled!"
                    Dim areEx As New ApplicationException(msg)
                    Throw areEx
                Else
                    returnres = GenerateCNWk(pApLayers, title)
                    ' A result equal to the user-quit number suppresses both messages.
                    If returnres <> ApConstant.User_Quit_Error_Number AndAlso silent = 0 Then
                        If returnres = 0 Then
                            MsgBox("Curve Number computation is completed!", MsgBoxStyle.Information, title)
                        Else
                            MsgBox("Error occurred while Curve Number computation!", MsgBoxStyle.Information, title)
                        End If
                    End If
                End If
            End If
        Catch ex As Exception
            ' Failures end here as a message box captioned with this sub's name, including those
            ' rethrown by GenerateCNWk after it discards its current batch.
            MsgBox(ex.Message, MsgBoxStyle.Information, "GenerateCNWp")
        End Try
    End Sub

    '******************************************************************************
    'Returns:     Long
    'Purpose:     Computes the area weighted curve number of each selected
    '             soil/land use polygon from the curve number lookup table.
    'Arguments:   layers collection (soil/land use polygons, curve number lookup
    '             table), title
    'Called by:   GenerateCNWp
    'Calls:       GetSelectionFeatureLayer
    'Assumes:
    'Effects:
    'Throws:
    'Notes:
    '       0       Everything is ok
    '       Errors are thrown to the caller.
    'Modified
    'Date  By  Reason
    '******************************************************************************
    Public Function GenerateCNWk(ByVal apLayers As ApLayers, ByVal title As String) As Long
        ' Cursors, the progressor and editStarted are declared outside the Try so the Catch and
        ' Finally blocks can clean them up.
        Dim pStepProgressor As IStepProgressor
        Dim pCatchmentCur As IFeatureCursor
        Dim pCursor As ICursor
        Dim rowCount As Long
        Dim rowIndex As Long
        Dim editStarted As Boolean
        Try
            Dim cnA As Double
            Dim cnB As Double
            Dim cnC As Double
            Dim cnD As Double
            Dim cnValue As Double
            Dim cnIndex As Long
            Dim aIndex As Long
            Dim bIndex As Long
            Dim cIndex As Long
            Dim dIndex As Long
            Dim luIndex As Long
            Dim pctAIndex As Long
            Dim pctBIndex As Long
            Dim pctCIndex As Long
            Dim pctDIndex As Long
            Dim cnLookupApLayer As ApLayer
            Dim soilLUApLayer As ApLayer
            Dim luColIndex As Long
            Dim msg As String

            soilLUApLayer = apLayers.GetApLayerByTagName("SoilLUPoly")
            Dim pSLUVLayer As IFeatureLayer = soilLUApLayer.pLayer
            Dim pSLUVFC As IFeatureClass = pSLUVLayer.FeatureClass

            ' Field indexes are resolved against the actual feature class and table before any
            ' index is read below.
            soilLUApLayer.Fields.UpdateFieldsIndex(pSLUVFC)

            cnLookupApLayer = apLayers.GetApLayerByTagName("CNLookup")

            Dim pLUVTable As ITable = cnLookupApLayer.pTable
            cnLookupApLayer.Fields.UpdateFieldsIndex2(pLUVTable)

            ' These tag names must match the field entries added to fieldSpecs in GenerateCNWp.
            pctAIndex = soilLUApLayer.Fields.GetApFieldByTagName("PCTA").index
            pctBIndex = soilLUApLayer.Fields.GetApFieldByTagName("PCTB").index
            pctCIndex = soilLUApLayer.Fields.GetApFieldByTagName("PCTC").index
            pctDIndex = soilLUApLayer.Fields.GetApFieldByTagName("PCTD").index
            luColIndex = soilLUApLayer.Fields.GetApFieldByTagName("LANDUSE").index
            cnIndex = soilLUApLayer.Fields.GetApFieldByTagName("CN").index

            luIndex = cnLookupApLayer.Fields.GetApFieldByTagName("LUVALUE").index
            aIndex = cnLookupApLayer.Fields.GetApFieldByTagName("A").index
            bIndex = cnLookupApLayer.Fields.GetApFieldByTagName("B").index
            cIndex = cnLookupApLayer.Fields.GetApFieldByTagName("C").index
            dIndex = cnLookupApLayer.Fields.GetApFieldByTagName("D").index

            ' Caches the whole lookup table once, keyed by the land-use value as a string, so each
            ' polygon needs a hash lookup instead of a table query. Each entry is a second
            ' hashtable holding the raw A to D values.
            Dim ht As Hashtable = New Hashtable
            pCursor = pLUVTable.Search(Nothing, False)
            Dim pRow As IRow = pCursor.NextRow
            Do Until pRow Is Nothing
                Dim ht2 As Hashtable = New Hashtable
                ht2.Add("A", pRow.Value(aIndex))
                ht2.Add("B", pRow.Value(bIndex))
                ht2.Add("C", pRow.Value(cIndex))
                ht2.Add("D", pRow.Value(dIndex))
                Dim keyv As Object = pRow.Value(luIndex)
                Dim key As String
                ' Rows with a null land-use value are skipped. Hashtable.Add throws on a repeated
                ' key, so two lookup rows with the same land-use value stop the run here, before
                ' the edit session starts and while editStarted is still False.
                If Not IsDBNull(keyv) Then
                    key = keyv
                    ht.Add(key, ht2)
                End If
                pRow = pCursor.NextRow
            Loop
            ' The cursor is set to Nothing after release so the Finally block does not release it
            ' a second time.
            ReleaseComObject(pCursor)
            pCursor = Nothing

            Dim pDataset As IDataset = pSLUVFC
            Dim pWS As IWorkspace = pDataset.Workspace
            m_utilsGen.Try2RegisterAsVersioned(pDataset, True)
            ' editStarted is set right after StartEditing so the Catch block stops only a session
            ' this method opened. Each batch of edits is grouped in one operation.
            ApConfig.Editor.StartEditing(pWS)
            editStarted = True
            ApConfig.Editor.StartOperation()
            ' Only the currently selected polygons are updated. Their cursor is opened inside the
            ' edit session, so the stores belong to it. A non-zero result stops the run before any
            ' feature is edited.
            Dim returnres As Long = m_hmsFunctions.GetSelectionFeatureLayer(pSLUVLayer, pCatchmentCur, rowCount, Nothing, False)
            If returnres <> 0 Then
                msg = "Could not get the selection set for " & soilLUApLayer.Name & ",Operation cancelled!"
                Dim areEx As New ApplicationException(msg)
                Throw areEx
            End If

            pStepProgressor = m_app.StatusBar.ProgressBar
            pStepProgressor.Show()

            ' The progress range is set only when more than one feature is selected. With one
            ' feature the bar is shown but never stepped, and Finally hides it either way.
            If rowCount > 1 Then
                pStepProgressor.MaxRange = CInt(rowCount)
                pStepProgressor.MinRange = 0
                pStepProgressor.Message = "Computing Curve Number.."
                pStepProgressor.StepValue = 1
                pStepProgressor.Position = 0
            End If

            m_mousecursor.SetCursor(2)
            m_app.StatusBar.Message(0) = "Computing Curve Number.."

            Dim pCatchmentFeat As IFeature = pCatchmentCur.NextFeature

            Dim cnt As Long = 0
            Dim pCancelTracker As ITrackCancel
            ' A new CancelTracker is polled once per feature. When Continue returns False, the
            ' thrown exception reaches the Catch, which discards the current batch.
            pCancelTracker = New CancelTracker
            m_mousecursor.SetCursor(2)
            While Not pCatchmentFeat Is Nothing
                cnt = cnt + 1
                rowIndex = rowIndex + 1
                If (Not pCancelTracker.Continue) Then
                    msg = "Operation cancelled by the user!"
                    Dim areEx As New ApplicationException(msg)
                    Throw areEx
                End If

                ' Matching is by exact, case-sensitive string. A polygon whose land use is null or
                ' missing from the lookup table is left unchanged.
                Dim keyv As Object = pCatchmentFeat.Value(luColIndex)
                Dim key As String
                If Not IsDBNull(keyv) Then
                    key = keyv
                    If ht.ContainsKey(key) Then

                        Dim ht2 As Hashtable = ht.Item(key)
                        ' With Option Strict Off these objects convert to Double implicitly. A
                        ' null in a lookup column or a percentage field cannot convert, and the
                        ' run goes to the Catch.
                        cnA = ht2.Item("A")
                        cnB = ht2.Item("B")
                        cnC = ht2.Item("C")
                        cnD = ht2.Item("D")
                        Dim fValA As Double = pCatchmentFeat.Value(pctAIndex)
                        Dim fValB As Double = pCatchmentFeat.Value(pctBIndex)
                        Dim fValC As Double = pCatchmentFeat.Value(pctCIndex)
                        Dim fValD As Double = pCatchmentFeat.Value(pctDIndex)
                        Dim sum As Double = fValA + fValB + fValC + fValD
                        ' The curve number is the soil-group percentages weighted by the lookup
                        ' values and divided by their sum, so percentages need not total 100. With
                        ' 50, 30, 20, 0 and A=61, B=75, C=83, D=87 it gives (3050+2250+1660+0)/100
                        ' = 69.6. A polygon whose four percentages are all zero has no weighted
                        ' value and keeps its existing CN value.
                        If sum <> 0 Then
                            cnValue = ((fValA * cnA) + (fValB * cnB) + (fValC * cnC) + (fValD * cnD)) / sum
                            pCatchmentFeat.Value(cnIndex) = cnValue
                            pCatchmentFeat.Store()
                        End If
                    End If
                End If

                pCatchmentFeat = pCatchmentCur.NextFeature


                ' Progress steps once per processed feature, and cnt supplies the count shown in
                ' the message.
                If rowCount > 1 Then
                    pStepProgressor.Step()
                    pStepProgressor.Message = "Computing Curve Number " & CStr(cnt) & ".. Hit Esc to Cancel"
                End If

                ' Every 4999 features the operation is closed and the edits saved, then a fresh
                ' session and operation start. With 12000 selected features, saves happen after
                ' features 4999 and 9998, and the last 2002 are saved after the loop.
                If rowIndex = 4999 Then
                    ApConfig.Editor.StopOperation("")
                    ApConfig.Editor.StopEditing(True)
                    ApConfig.Editor.StartEditing(pWS)
                    ApConfig.Editor.StartOperation()
                    rowIndex = 0
                End If
            End While
            ' Closing and saving here commits the last partial batch. Only this path returns 0.
            ApConfig.Editor.StopOperation("")
            ApConfig.Editor.StopEditing(True)
            GenerateCNWk = 0
            ReleaseComObject(pCatchmentCur)
            pCatchmentCur = Nothing
        Catch ex As Exception
            ' On failure or cancel this discards only the edits since the last batch save. Earlier
            ' batches were already saved with StopEditing(True). A session the user had open
            ' before this one could start is left as it is.
            If editStarted AndAlso ApConfig.Editor.EditState = esriEditState.esriStateEditing Then
                ApConfig.Editor.StopOperation("")
                ApConfig.Editor.StopEditing(False)
            End If
            ' The return value is set but the exception is rethrown, so the caller receives the
            ' exception rather than this number.
            GenerateCNWk = ApConstant.Forced_BY_EXCEPTION_Error_Number
            Throw ex
        Finally
            If Not pStepProgressor Is Nothing Then pStepProgressor.Hide()
            ' A cursor still set here was left by a duplicate lookup value, a cancel or a failure.
            If Not pCursor Is Nothing Then ReleaseComObject(pCursor)
            If Not pCatchmentCur Is Nothing Then ReleaseComObject(pCatchmentCur)
            ' Refreshes the view so the new CN values are redrawn, using the active view captured
            ' by OnClick.
            m_activeview.Refresh()
        End Try
    End Function


End Class
