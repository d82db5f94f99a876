' Builds a meteorologic model file for the focus map: each subbasin gets one chosen design gage
' and its design rainfall value. OnCreate sets the command's captions and help topic. OnClick
' checks that the framework extension is loaded and calls DesignGageWp with silent 0. DesignGageWp
' describes the Subbasin layer and its two fields, asks the framework dialog for the layers, and
' passes them to DesignGageWk. DesignGageWk reads configuration, shows a gage picker, copies
' template files beside the .met file and writes one block per feature. DesignGageWk uses m_app,
' m_mousecursor and m_activeview, which OnCreate and OnClick set, so those must run first; its
' exceptions reach DesignGageWp's message box.
Imports ESRI.ArcGIS
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Catalog
Imports ESRI.ArcGIS.CatalogUI
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Display

Imports System
Imports System.Collections
Imports System.IO
Imports System.Math
Imports System.Data.OleDb
Imports System.Runtime.InteropServices
Imports System.Windows.Forms
Imports System.Drawing
Imports Microsoft.VisualBasic
Imports VB = Microsoft.VisualBasic


<ComClass(DesignGage.ClassId, DesignGage.InterfaceId, DesignGage.EventsId)> _
Public Class DesignGage
    Inherits ESRI.ArcGIS.Utility.BaseClasses.BaseCommand

#Region "Class Constants"
    ''' <summary>
    ''' The ComClass attribute uses these three identifiers for the COM class, its interface and its
    ''' events when the command is registered, so they must stay fixed once deployed.
    ''' </summary>
    Public Const ClassId As String = "F59B0EBB-0DF4-4884-B12B-3F611C8033AA"
    Public Const InterfaceId As String = "8FD4DE98-AD80-4E96-AB03-6AB9CFAC1B03"
    Public Const EventsId As String = "D2E5DE18-FD46-4A37-B71C-A2658B04E242"
#End Region

    ''' <summary>
    ''' The hook passed to OnCreate; the status bar, the document and the extension lookup all go
    ''' through it.
    ''' </summary>
    Private m_app As IApplication
    Private m_doc As IMxDocument
    Private m_map As IMap
    Private m_activeview As IActiveView
    Private m_hmsConfig As HMSConfig
    ''' <summary>
    ''' Created in OnClick and set again in DesignGageWk, so DesignGageWk expects OnClick to have
    ''' run first.
    ''' </summary>
    Private m_mousecursor As IMouseCursor
    ''' <summary>
    ''' Supplies the layer-selection wrapper used in DesignGageWp and the unit lookup used in
    ''' DesignGageWk.
    ''' </summary>
    Private m_hmsFunctions As HMSFunctions = New HMSFunctions
    Private m_helpTopic As String
    Private m_utilsGen As New ApFramework9.ApUtilsGen

    Public Sub New()
        MyBase.New()
    End Sub

    Public Overrides Sub OnCreate(ByVal hook As Object)
        m_app = hook

        ' The configuration object is built here once per command, and its ToolsCategory feeds the
        ' category and name below.
        m_hmsConfig = New HMSConfig(m_app, True, "hms")
        m_bitmap = Nothing
        m_category = m_hmsConfig.ToolsCategory
        m_caption = "Design Gage"
        m_message = "Design Gage"
        ' Joins category and caption with an underscore; a category "Tools" would give the name
        ' "Tools_Design Gage".
        m_name = m_category & "_" & m_caption
        m_toolTip = m_caption
        m_helpFile = apConfig.helpFileName

        m_helpTopic = apconfig.apProgMgr.GetFunctionParam(ApConfig.configNodeName, "DesignGage", _
            apconfig.apProgMgr.GetResString(ApFramework9.ApKeyConstants.ApFramework111), "")
        m_helpTopic = IIf(m_helpTopic = "", m_caption, m_helpTopic)
        ' Whatever the lookup gave, the topic ends as this fixed text, which DesignGageWp turns
        ' into the anchor "Meteorologic_Model".
        m_helpTopic = "Meteorologic Model"

    End Sub

    Public Overrides Sub OnClick()
        Try

            ' Document, focus map and active view are read again on every click, because the focus
            ' map can change between clicks; the map is used as its IActiveView.
            m_doc = m_app.Document
            m_map = m_doc.FocusMap
            m_activeview = m_map

            m_mousecursor = New MouseCursor
            m_mousecursor.SetCursor(2)

            Dim aPrjWkMgr As ApFramework9.ApProgWorkMgr
            Dim pUid As New ESRI.ArcGIS.esriSystem.UIDClass
            pUid = New ESRI.ArcGIS.esriSystem.UIDClass
            pUid.Value = "ApFramework9.ApProgWorkMgr"
            ' The extension is found by the ProgID string held in the UID; when it is absent, the
            ' command stops before any dialog opens.
            aPrjWkMgr = m_app.FindExtensionByCLSID(pUid)
            If aPrjWkMgr Is Nothing Then
                MsgBox("ApFramework9.ApProgWorkMgr is not loaded.")
                Exit Sub
            End If

            ' Passing 0 means the completion or failure message boxes in DesignGageWp are shown.
            DesignGageWp(0)
            Return

        Catch ex As System.Exception
            ' Exceptions whose message equals the user-quit number, compared as text and ignoring
            ' case, are swallowed silently; any other message is shown.
            If StrComp(ex.Message, CStr(ApConstant.User_Quit_Error_Number), CompareMethod.Text) <> 0 Then MsgBox(ex.Message, MsgBoxStyle.Information, m_caption)
        Finally

        End Try
    End Sub

    ''' <summary>
    ''' silent = 0 shows the final status message; any other value suppresses it, though error boxes
    ''' still appear.
    ''' </summary>
    Private Sub DesignGageWp(ByVal [silent] As Integer)
        Try
            Dim pApLayers As ApFramework9.ApLayers
            Dim pError As ApFramework9.ApError
            Dim pDic As ApFramework9.dCollection
            Dim sDesignRainfallField As String
            Dim msg As String
            Dim fieldSpecs As Collection
            Dim Result As Long
            If apConfig.apProgMgr Is Nothing Then
                MsgBox("ApFramework9 is not loaded, load the framework and try again!")
                Exit Sub
            End If

            Dim layerTags As String
            Dim inputFlags As String
            Dim creationTypes As String
            Dim layerTypes As String
            Dim geometryTypes As String
            Dim featureTypes As String
            Dim layerFilter As String

            ' Each layer property is a string; the positional layerSpec array below hands them to
            ' the framework in a fixed order of ten slots.
            layerTags = "Subbasin"

            inputFlags = "1"

            creationTypes = "0"
            layerTypes = "0"

            geometryTypes = "4"
            featureTypes = "1"
            layerFilter = ""

            Dim defaultNames As String = "Subbasin"
            Dim layerCaptions As String = "Subbasin"
            Dim layerNames As String = "Subbasin"

            ' Slot order matters: tags, input flags, creation types, layer types, geometry types,
            ' feature types, filter, default names, captions, names.
            Dim layerSpec(9) As Object

            layerSpec(0) = layerTags
            layerSpec(1) = inputFlags
            layerSpec(2) = creationTypes
            layerSpec(3) = layerTypes
            layerSpec(4) = geometryTypes
            layerSpec(5) = featureTypes
            layerSpec(6) = layerFilter
            layerSpec(7) = defaultNames
            layerSpec(8) = layerCaptions
            layerSpec(9) = layerNames

            Dim Tool_Title As String = "Design Gage"

            Dim sMapName As String
            sMapName = apConfig.apProgMgr.GetElementName(apConfig.apProgMgr.pMxDoc.FocusMap)

            Dim dialogMode As String
            dialogMode = CStr(1)

            ' Six positional slots: title, help link, an empty slot, dialog mode, map name and
            ' configuration node name.
            Dim dialogSpec(0 To 5) As Object
            dialogSpec(0) = Tool_Title
            ' Help link is the app path, help file and a fixed page, with spaces in the topic
            ' replaced, so "Meteorologic Model" becomes the anchor "Meteorologic_Model".
            dialogSpec(1) = ApConfigBasic.getAppPath & apConfig.helpFileName & "::/BrinoDor4.2.htm#" & Replace(Trim(m_helpTopic), " ", "_")
            dialogSpec(2) = ""
            dialogSpec(3) = dialogMode
            dialogSpec(4) = sMapName
            dialogSpec(5) = apConfig.configNodeName

            ' This lookup and its "DesignRain" fallback are repeated in DesignGageWk, which finds
            ' the field by this same tag, so the two must stay in step.
            sDesignRainfallField = apConfig.apProgMgr.GetFunctionParam(ApConfig.configNodeName, "DesignGage", "DesignRainfallField", "")
            sDesignRainfallField = IIf(sDesignRainfallField = "", "DesignRain", sDesignRainfallField)

            fieldSpecs = New Collection

            With fieldSpecs
                ' Each field spec is one comma-joined string. It starts with the layer tag
                ' "Subbasin", joined with a bare comma, and then the field name; the remaining
                ' values are joined with comma plus space.
                .Add("Subbasin" & "," & "NAME" & ", " + "1" + ", " + "4" + ", " + "20" & ", " & "0" & ", " & "1" & ", " & "Name" & ", " & "Name" & ", " & "Name")
                .Add("Subbasin" & "," & sDesignRainfallField & ", " + "1" + ", " + "3" + ", " + "12" & ", " & "2" & ", " & "1" & ", " & "RainDesign" & ", " & "RainDesign" & ", " & "RainDesign")
            End With

            ' The returned collection holds the chosen layers at index 0 and an error object at
            ' index 1.
            pDic = m_hmsFunctions.GetApLayersByWrapper(apconfig.apProgMgr, layerSpec, dialogSpec, fieldSpecs)

            If pDic Is Nothing Then
                msg = "Problem with input themes.  Operation cancelled!"
                Throw New System.ApplicationException(msg)
            End If

            'check if clicked OK or Cancel
            'If the ApLayers is empty in the dcollection then Cancel is clicked
            pApLayers = pDic.GetValue(0)
            ' No layers with a cancel error means the user pressed Cancel, so the method exits
            ' quietly. Any other error is thrown. No layers and no error falls through with
            ' nothing done.
            If pApLayers Is Nothing Then
                pError = pDic.GetValue(1)
                If Not pError Is Nothing Then
                    msg = "Problem with input themes.  Operation cancelled!"
                    If pError.Number <> apConfig.OPERATION_CANCELLED_ERROR Then
                        msg = pError.toString & " " & msg
                        Throw New System.ApplicationException(msg)
                    Else
                        Exit Sub
                    End If
                End If
            Else
                ' A non-null but empty layer set is treated as a failure rather than a cancel.
                If pApLayers.Count = 0 Then
                    msg = "Problem with input themes.  Operation cancelled!"
                    Throw New System.ApplicationException(msg)
                End If

                Result = DesignGageWk(pApLayers, Tool_Title)

                ' A cancelled result shows nothing; 0 reports completion; any other number reports
                ' an error, in each case only when silent is 0.
                If Not Result = apConfig.OPERATION_CANCELLED_ERROR Then
                    If Result = 0 Then
                        If [silent] = 0 Then
                            MsgBox("Design gage definition is completed!", MsgBoxStyle.Information, Tool_Title)
                        End If
                    Else
                        If [silent] = 0 Then
                            MsgBox("Error occurred during design gage definition!", MsgBoxStyle.Information, Tool_Title)
                        End If
                    End If
                End If
            End If

        Catch exc As Exception
            ' Exceptions thrown above or rethrown from DesignGageWk end here, shown under the
            ' title "DesignGageWp", so OnClick's handler does not see them.
            MsgBox(exc.Message, MsgBoxStyle.Information, "DesignGageWp")
        End Try

    End Sub

    ''' <summary>
    ''' Writes the met file for the focus map and copies the template storm-data and gage files
    ''' beside it. Returns OPERATION_CANCELLED_ERROR when the user declines the overwrite or the
    ''' gage choice, or when a subbasin has a null name; on an exception it stops an edit session
    ''' opened during the run, leaving the user's own session open, and rethrows.
    ''' </summary>
    Public Function DesignGageWk(ByVal apLayers As ApFramework9.ApLayers, ByVal title As String) As Long
        Dim value As Object
        Dim pGaugeField As ApFramework9.ApField
        Dim pNameID As Object
        Dim pNameField As ApFramework9.ApField
        Dim pDS As ESRI.ArcGIS.Geodatabase.IDataset
        Dim gagename As String
        Dim sDesignRainfallField As String
        Dim pApLayer As ApFramework9.ApLayer
        Dim pFeatureClass As ESRI.ArcGIS.Geodatabase.IFeatureClass
        Dim pFeatureLayer As ESRI.ArcGIS.Carto.IFeatureLayer
        Dim msg As String
        Dim pFeature As IFeature
        Dim TotalSteps As Long
        Dim pFeatCursor As IFeatureCursor
        Dim FileMet As System.IO.FileStream = Nothing
        Dim file As System.IO.FileInfo
        Dim FileTo As System.IO.FileInfo
        Dim x As MSXML2.IXMLDOMNode
        Dim BasinString As System.IO.StreamWriter
        Dim gageHash As Hashtable
        Dim gageHashNode As MSXML2.IXMLDOMNode
        Dim hmsUnit As String
        Dim hmsversion As String
        Dim FeatureCount As Long
        Dim pStepProgressor As IStepProgressor
        Dim pTrackCancel As ITrackCancel
        Dim pWorkspace As ESRI.ArcGIS.Geodatabase.IWorkspace
        Dim nullFlag As Boolean
        Dim bGageFileExists As Boolean
        Dim gFileTo As String
        Dim bUserEditing As Boolean

        Try
            ' An edit session open before the run is the user's, and is left as it is.
            bUserEditing = apConfig.Editor.EditState = ESRI.ArcGIS.Editor.esriEditState.esriStateEditing
            Dim strRasterPath As String
            Dim strBasinRasterPath As String
            Dim strBasinName As String

            strRasterPath = apconfig.apProgMgr.GetRasterLocation(ApConfig.configNodeName, m_map.Name)
            ' Adds a trailing backslash when missing, so a location "...\Rasters" becomes
            ' "...\Rasters\" and file names can be appended directly.
            strRasterPath = IIf(Right(strRasterPath, 1) = "\", strRasterPath, strRasterPath & "\")

            strBasinName = apconfig.apProgMgr.pMap.Name

            ' The met file is named after the map; a map "Basin1" gives "<raster
            ' location>Basin1.met".
            strBasinRasterPath = strRasterPath & strBasinName & ".met"

            file = New System.IO.FileInfo(strBasinRasterPath)
            If file.Exists Then
                If MsgBox(strBasinRasterPath & " already exists. Do you want to overwrite?", MsgBoxStyle.YesNo, "Overwrite") = MsgBoxResult.No Then
                    DesignGageWk = apConfig.OPERATION_CANCELLED_ERROR
                    Exit Function
                Else
                    ' The old file is deleted once the user agrees, so the stream opened below
                    ' starts from an empty file.
                    file.Delete()
                End If
            End If

            ' From here on the writer is open; early exits below still reach the Finally block,
            ' which closes it, leaving whatever has been written so far.
            FileMet = New System.IO.FileStream(strBasinRasterPath, System.IO.FileMode.OpenOrCreate, System.IO.FileAccess.Write)
            BasinString = New System.IO.StreamWriter(FileMet)

            ' The storm-data template keeps one fixed name for every map and is copied only when
            ' the target does not exist yet, so an existing copy is never overwritten.
            file = New System.IO.FileInfo(apConfig.appPath & "hmsdesign.dss")
            If file.Exists Then
                FileTo = New System.IO.FileInfo(strRasterPath & "hmsdesign.dss")
                If Not FileTo.Exists Then
                    file.CopyTo(strRasterPath & "hmsdesign.dss")
                End If
            End If

            ' The gage template is copied under the map's name. bGageFileExists becomes True only
            ' when the copy happens during this run, so the final message names a gage file only
            ' in that case.
            file = New System.IO.FileInfo(apConfig.appPath & "hmsdesign.gage")

            If file.Exists Then
                gFileTo = strRasterPath & strBasinName & ".gage"
                FileTo = New System.IO.FileInfo(gFileTo)
                If Not FileTo.Exists Then
                    file.CopyTo(gFileTo)
                    bGageFileExists = True
                End If
            End If

            pApLayer = apLayers.GetApLayerByTagName("Subbasin")
            pFeatureLayer = pApLayer.pLayer
            pFeatureClass = pFeatureLayer.FeatureClass
            ' Field positions are refreshed against the current feature class before the name and
            ' rainfall fields are looked up, so their Index values fit the features read below.
            pApLayer.Fields.UpdateFieldsIndex(pFeatureClass)

            sDesignRainfallField = apConfig.apProgMgr.GetFunctionParam(ApConfig.configNodeName, "DesignGage", "DesignRainfallField", "")
            sDesignRainfallField = IIf(sDesignRainfallField = "", "DesignRain", sDesignRainfallField)

            pNameField = pApLayer.Fields.GetApFieldByTagName("NAME")
            pGaugeField = pApLayer.Fields.GetApFieldByTagName(sDesignRainfallField)

            hmsversion = apConfig.apProgMgr.GetFunctionParam(ApConfig.configNodeName, "HMSModel", "HMSVersion", "")
            ' With no configured version, "3.2.0" is written into the file header.
            hmsversion = IIf(hmsversion = "", "3.2.0", hmsversion)

            gageHash = New Hashtable

            gageHashNode = apconfig.apProgMgr.GetFunctionParamNode(ApConfig.configNodeName, "DesignGage", "DesignGages", "")

            ' Each child node gives a key from its first attribute and a value from its second.
            ' Hashtable.Add throws on a repeated key, which sends the run to the Catch block.
            For ii As Integer = 0 To gageHashNode.childNodes.length - 1
                x = gageHashNode.childNodes.item(ii)
                gageHash.Add(x.attributes.item(0).text, x.attributes.item(1).text)
            Next

            ' An earlier picker kept in the shared slot is closed before a new one takes its
            ' place.
            If Not HMSGageSelectionForms.GageSelectionForm Is Nothing Then
                HMSGageSelectionForms.GageSelectionForm.Close()
            End If

            HMSGageSelectionForms.GageSelectionForm = New GageSelection(gageHash)
            ' ShowDialog blocks until the picker closes; afterwards bOK and the combo text tell
            ' whether and which gage was chosen.
            HMSGageSelectionForms.GageSelectionForm.ShowDialog()

            If HMSGageSelectionForms.GageSelectionForm Is Nothing Then
                DesignGageWk = apConfig.OPERATION_CANCELLED_ERROR
                Exit Function
            ElseIf Not HMSGageSelectionForms.GageSelectionForm.bOK Then
                DesignGageWk = apConfig.OPERATION_CANCELLED_ERROR
                Exit Function
            Else
                ' A single gage name is used for every subbasin written below.
                gagename = HMSGageSelectionForms.GageSelectionForm.cboGages.Text
            End If

            ' A null filter returns every feature, and FeatureCount with a null filter counts them
            ' all for the progress range.
            pFeatCursor = pFeatureClass.Search(Nothing, False)
            FeatureCount = pFeatureClass.FeatureCount(Nothing)

            pStepProgressor = m_app.StatusBar.ProgressBar
            pStepProgressor.Show()
            If FeatureCount > 1 Then
                pStepProgressor.MaxRange = FeatureCount
                pStepProgressor.MinRange = 0
                pStepProgressor.Message = "Defining meteorologic model."
                pStepProgressor.StepValue = 1
                pStepProgressor.Position = 0
            End If

            m_mousecursor.SetCursor(2)
            m_app.StatusBar.Message(0) = "Defining meteorologic model."

            pFeature = pFeatCursor.NextFeature

            pDS = pFeatureClass
            pWorkspace = pDS.Workspace
            ' The unit text is read from the PROJUNIT field of the table "BasinHeader" plus the
            ' project ID in the layer's workspace.
            hmsUnit = m_hmsFunctions.ReturnHMSUnit(pWorkspace, "BasinHeader" & m_hmsConfig.ProjectID, "PROJUNIT")

            TotalSteps = 0
            pTrackCancel = New ESRI.ArcGIS.Display.CancelTracker

            With BasinString
                .WriteLine("Meteorology: " & strBasinName)
                .WriteLine("   Description: Subbasin precipitation")
                ' Invariant culture keeps the month name in English whatever the machine locale
                ' is; the time uses 24-hour format.
                .WriteLine("   Last Modified Date: " & System.DateTime.Now.ToString("d MMMM yyyy", Globalization.CultureInfo.InvariantCulture))
                .WriteLine("   Last Modified Time: " & System.DateTime.Now.ToString("HH:mm:ss"))
                .WriteLine("   Version: " & hmsversion)
                .WriteLine("   Unit System: " & hmsUnit)
                .WriteLine("   Precipitation Method: Specified Average")
                .WriteLine("   Basin Model List: " & strBasinName)
                .WriteLine("End:")
                .WriteLine("")
                .WriteLine("Precip Method Parameters: Specified Average")
                .WriteLine("   Allow Depth Override: Yes")
                .WriteLine("   Set Missing Data to Zero: Yes")
                .WriteLine("End:")
                .WriteLine("")
            End With

            While Not pFeature Is Nothing
                TotalSteps = TotalSteps + 1

                ' Continue is checked once per feature; when it is False the thrown exception goes
                ' through the Catch block and on to DesignGageWp's message box.
                If pTrackCancel.Continue = False Then
                    msg = "Operation cancelled by the user!"
                    Throw New System.ApplicationException(msg)
                End If

                value = pFeature.Value(pGaugeField.Index)
                pNameID = pFeature.Value(pNameField.Index)

                ' Features with a null name write nothing and only raise the flag; the rest of the
                ' loop still runs.
                If IsDBNull(pNameID) Then
                    nullFlag = True
                Else
                    With BasinString
                        .WriteLine("Subbasin: " & pNameID)
                        ' A null rainfall is written as an empty value, giving "Total Storm
                        ' Precipitation: " with nothing after it.
                        If IsDBNull(value) Then value = ""
                        .WriteLine("   Gage: " & gagename)
                        ' Invariant formatting writes 2.5 as "2.5" even on machines that use a
                        ' decimal comma.
                        .WriteLine("   Total Storm Precipitation: " & Convert.ToString(value, Globalization.CultureInfo.InvariantCulture))
                        .WriteLine("End:")
                        .WriteLine("")
                    End With
                End If

                pFeature = pFeatCursor.NextFeature
                If FeatureCount > 1 Then
                    pStepProgressor.Step()
                    pStepProgressor.Message = "Defining meteorologic model " & TotalSteps & ".. Hit Esc to Cancel"
                End If
            End While
            Call ReleaseComObject(pFeatCursor)
            ' Setting the cursor to Nothing stops the Finally block from releasing it a second
            ' time.
            pFeatCursor = Nothing

            'Show null subbasin msg
            If nullFlag = True Then
                ' The met file keeps the entries written for named subbasins, but the run reports
                ' a cancelled result.
                MsgBox("Subbasins with Null name are skipped and no entry is made in the met file!", MsgBoxStyle.OkOnly, title)
                DesignGageWk = apConfig.OPERATION_CANCELLED_ERROR
                Exit Function
            Else
                If bGageFileExists Then
                    msg = "Following met and gage files are successfully created!"
                    msg = msg & vbCrLf & "Met file " & strBasinRasterPath & "."
                    msg = msg & vbCrLf & "Gage file " & gFileTo & "."
                    MsgBox(msg, MsgBoxStyle.OkOnly, title)
                Else
                    MsgBox("Met file " & strBasinRasterPath & " is successfully created!", MsgBoxStyle.OkOnly, title)
                End If

                DesignGageWk = apConfig.OPERATION_CANCELLED_ERROR
            End If

        Catch excError As Exception

            'cancel active edit operations and handle error
            With apConfig
                ' An edit session opened during the run is stopped without saving its edits.
                If .Editor.EditState = ESRI.ArcGIS.Editor.esriEditState.esriStateEditing AndAlso Not bUserEditing Then
                    ' Stops only a session that is open now and was not open when the run began;
                    ' its edits are discarded.
                    .Editor.StopOperation("")
                    .Editor.StopEditing(False)
                End If
            End With

            DesignGageWk = ApConstant.Forced_BY_EXCEPTION_Error_Number
            Throw excError

        Finally
            ' Runs on every exit path, including the early cancel returns, so the progress bar is
            ' always hidden afterwards.
            If Not pStepProgressor Is Nothing Then
                pStepProgressor.Hide()
            End If

            If Not pFeatCursor Is Nothing Then
                Call ReleaseComObject(pFeatCursor)
                pFeatCursor = Nothing
            End If

            If Not (BasinString Is Nothing) Then
                ' The writer is flushed and closed before the underlying stream, so buffered text
                ' reaches the file first.
                BasinString.Flush()
                BasinString.Close()
                BasinString = Nothing
            End If

            If Not (FileMet Is Nothing) Then
                FileMet.Close()
                FileMet = Nothing
            End If

            ' Redraws the map view that OnClick stored.
            m_activeview.Refresh()

        End Try

    End Function

End Class
