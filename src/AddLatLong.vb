' Adds a command that writes each point feature's latitude and longitude into two text fields as
' degrees_minutes_seconds. OnCreate sets the captions and help topic. OnClick caches the focus map
' and calls AddLatLongWp, which builds a layer and field request, lets the framework's program
' manager resolve it, and passes the chosen layers to AddLatLongWk. AddLatLongWk projects each
' feature the cursor returns to NAD 1983 geographic coordinates, splits the values and stores them
' inside one edit operation. m_map, m_activeview and m_mousecursor are set only in OnClick, so
' OnClick must run before AddLatLongWk.
Option Explicit On
Imports Microsoft.VisualBasic
Imports System
Imports VB = Microsoft.VisualBasic
Imports System.IO

Imports ESRI.ArcGIS.ADF.CATIDs
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.ArcMapUI
Imports Microsoft.Win32
Imports ApFramework9
Imports ESRI.ArcGIS.Utility
Imports ESRI.ArcGIS.Utility.BaseClasses
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.DataSourcesRaster
Imports ESRI.ArcGIS.SpatialAnalyst
Imports System.Runtime.InteropServices
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.Editor

Imports ESRI.ArcGIS.DataSourcesFile
Imports ESRI.ArcGIS.Display
Imports ESRI.ArcGIS.Catalog
Imports ESRI.ArcGIS.CatalogUI
Imports ESRI.ArcGIS.DataSourcesGDB
Imports ESRI.ArcGIS.GeoAnalyst
Imports System.Drawing.Imaging
Imports System.Drawing
Imports ESRI.APWR.ApHydro

<ComClass(AddLatLong.ClassId, AddLatLong.InterfaceId, AddLatLong.EventsId)> _
Public Class AddLatLong
    Inherits BaseCommand

    ''' <summary>
    ''' These three GUIDs are the COM class, interface and events identities given to ComClass.
    ''' Changing them makes COM clients see a different class.
    ''' </summary>
    Public Const ClassId As String = "55566f3b-7ca4-432b-ba56-7a040ebdd854"
    Public Const InterfaceId As String = "d5e875a3-8932-4c51-9a60-e866fb70baed"
    Public Const EventsId As String = "8afeae85-b162-4931-a802-6b590af9173b"

    Private m_app As IApplication
    Private m_doc As IMxDocument
    Private m_map As IMap
    Private m_activeview As IActiveView
    ''' <summary>
    ''' Supplies the tools category that OnCreate uses for m_category and, through it, for m_name.
    ''' </summary>
    Private m_hmsConfig As HMSConfig
    Private m_mousecursor As IMouseCursor
    Private m_hmsFunctions As HMSFunctions = New HMSFunctions
    ''' <summary>
    ''' Set in OnCreate and read in AddLatLongWp, where it becomes the anchor of the help link.
    ''' </summary>
    Private m_helpTopic As String
    Private m_utilsGen As ApFramework9.ApUtilsGen = New ApFramework9.ApUtilsGenClass

    ''' <summary>
    ''' The hook is kept as the application. Any failure is shown as a warning and not rethrown, so
    ''' the command keeps whatever captions were already set.
    ''' </summary>
    Public Overrides Sub OnCreate(ByVal hook As Object)
        Try
            m_app = hook
            m_hmsConfig = New HMSConfig(m_app, True, "hms")
            m_bitmap = Nothing
            m_category = m_hmsConfig.ToolsCategory
            m_caption = "Add Latitude Longitude"
            m_message = "Add Latitude Longitude"
            m_name = m_category & "_" & m_caption   'localizable text 
            m_toolTip = m_caption    'localizable text 
            m_helpFile = ApConfig.helpFileName

            m_helpTopic = CStr(ApConfig.apProgMgr.GetFunctionParam(ApConfig.configNodeName, "AddLatitudeLongitude", ApConfig.apProgMgr.GetResString(ApKeyConstants.ApKeyHelpTopic), ""))
            ' An empty configured topic falls back to the caption. For example, "Add Latitude
            ' Longitude" later becomes the anchor "Add_Latitude_Longitude".
            m_helpTopic = IIf(m_helpTopic = "", m_caption, m_helpTopic)

        Catch ex As Exception
            ApConfigBasic.ShowMsg("ApCommand creation failure: " & ex.Message, MsgBoxStyle.Exclamation, "Warning", False, -1)
        End Try
    End Sub

    Public Overrides Sub OnClick()
        Try
            m_doc = m_app.Document
            m_map = m_doc.FocusMap
            ' The focus map object is also used as the active view, which AddLatLongWk refreshes
            ' at the end.
            m_activeview = m_map
            'Set Mouse Cursor..
            m_mousecursor = New MouseCursorClass
            m_mousecursor.SetCursor(2)
            ' Passing 0 means not silent, so the result text from AddLatLongWk is shown.
            Call AddLatLongWp(0)
        Catch ex As Exception
            'Cancelled by the user...
            If StrComp(ex.Message, ApConstant.User_Quit_Error_Number, vbTextCompare) <> 0 Then
                ' A user-quit error is matched against the message text, so a cancellation
                ' produces no message box.
                MsgBox(ex.Message, MsgBoxStyle.Information, m_caption)
            End If
        Finally

        End Try
    End Sub
    ''' <summary>
    ''' A nonzero silent value suppresses only the final result box. Errors are still shown by the
    ''' Catch block.
    ''' </summary>
    Private Sub AddLatLongWp(ByVal silent As Integer)
        Try
            ' Every later step goes through apProgMgr, so nothing can run without it.
            If (ApConfig.apProgMgr Is Nothing) Then
                MsgBox("ApFramework9 is not loaded, load the framework and try again!")
                Exit Sub
            End If

            Dim apField As ApField
            Dim apFields As ApFields
            Dim apLayers As ApLayers
            Dim apLayer As ApLayer

            'Create Layers object..
            apLayers = New ApLayers
            ' Requests one point layer tagged "Point". AddLatLongWk later finds it by this tag.
            apLayer = apLayers.Create("Point", True, 0, _
                ApLayerCreation.apLyrNew, Nothing, _
                esriGeometryType.esriGeometryPoint, _
                esriFeatureType.esriFTSimple, False, , , , , , , "", -1)

            apFields = apLayer.Fields

            ' LATDMS and LONGDMS are string fields marked must-exist. AddLatLongWk reads their
            ' indexes by these same tags, so the tags must match in both places.
            apField = apFields.Create("LATDMS", ApFieldMustExist.apMustExist, _
                             esriFieldType.esriFieldTypeString, Nothing, Nothing, 0, 0, , 1)
            Call apFields.Add(apField, apField.TagName)

            apField = apFields.Create("LONGDMS", ApFieldMustExist.apMustExist, _
                             esriFieldType.esriFieldTypeString, Nothing, Nothing, 0, 0, , 1)
            Call apFields.Add(apField, apField.TagName)

            Call apLayers.Add(apLayer, apLayer.TagName)

            Dim dCol As dCollection
            dCol = New dCollectionClass
            'value=value passed in Add method
            'index=Function param bame in .config file
            dCol.Add(Caption, ApConfig.apProgMgr.GetResString(CType(101, ApKeyConstants)))
            Dim sHelpString As String
            ' The help link is built as the application path, then the help file, then "::/", a
            ' page and "#", followed by the topic with its spaces replaced by underscores.
            sHelpString = ApConfigBasic.getAppPath() & ApConfig.helpFileName & "::/GARNEMEX-GeoHMS4.2.htm#" & Replace(Trim(m_helpTopic), " ", "_")
            dCol.Add(sHelpString, ApConfig.apProgMgr.GetResString(CType(136, ApKeyConstants)))

            dCol.Add("", ApConfig.apProgMgr.GetResString(CType(102, ApKeyConstants)))         'GarnemexOutputLevel
            dCol.Add(1, ApConfig.apProgMgr.GetResString(CType(105, ApKeyConstants)))       'WatershedOutputLevel
            dCol.Add(m_map.Name, ApConfig.apProgMgr.GetResString(CType(103, ApKeyConstants)))
            dCol.Add(ApConfig.configNodeName("BrinoDor.xml"), ApConfig.apProgMgr.GetResString(CType(132, ApKeyConstants)))

            ' The returned collection holds the resolved layers at index 0. When no layers are
            ' returned, index 1 holds the error.
            dCol = ApConfig.apProgMgr.GetApLayersByCollection(apLayers, dCol)
            If (dCol Is Nothing) Then
                Dim s As String = "Problem with input themes.  Operation cancelled!"
                Throw New ApplicationException(s)
            End If

            apLayers = dCol.GetValue(0)
            If (apLayers Is Nothing) Then
                'If the layers are not selected in the dialog.Just return..
                Dim theError As ApError
                theError = dCol.GetValue(1)
                ' A user quit exits quietly. Any other error is thrown with its text placed before
                ' the cancel message. When no error object is present, the method simply ends.
                If (Not theError Is Nothing) Then
                    Dim s As String = "Problem with input themes.  Operation cancelled!"
                    If (theError.Number <> ApConstant.User_Quit_Error_Number) Then
                        s = theError.toString & " " & s
                        Throw New ApplicationException(s)
                    End If
                    Exit Sub
                End If
            Else
                ' Resolving to an empty layer set is treated as a failure rather than a no-op.
                If (apLayers.Count = 0) Then
                    Dim s As String = "Problem with input layers,Operation cancelled!"
                    Throw New ApplicationException(s)
                End If

                ' The result is either the success message or the exception text from
                ' AddLatLongWk, because that method reports failures by return value.
                Dim ret As String = Me.AddLatLongWk(apLayers, Caption)
                If (ret <> "" AndAlso silent = 0) Then
                    MsgBox(ret, MsgBoxStyle.Information, Caption)
                End If
            End If

        Catch ex As Exception
            ' All failures end here as a message box and are not rethrown to OnClick.
            MsgBox(ex.Message, MsgBoxStyle.Information, "GageThiessenWp")
        End Try
    End Sub

    ''' <summary>
    ''' Returns a message string instead of throwing. On failure it returns the exception's full
    ''' ToString text, after discarding any open edits.
    ''' </summary>
    Public Function AddLatLongWk(ByVal apLayers As ApLayers, ByVal title As String) As String
        Dim stepProg As IStepProgressor
        Dim pCursor As IFeatureCursor
        Dim pRecordCount As Long
        Dim isSelectedSet As Boolean
        Dim pSelectionSet As ISelectionSet
        Try
            'Get input layer..
            Dim apLayer As ApLayer, pFeatLayer As IFeatureLayer
            apLayer = apLayers.GetApLayerByTagName("Point")
            pFeatLayer = apLayer.pLayer
            Dim pFClass As IFeatureClass = pFeatLayer.FeatureClass

            ' The field indexes are found through the tags given in AddLatLongWp, not through
            ' fixed field positions.
            Dim latFldIndex As Long = apLayer.Fields.GetApFieldByTagName("LATDMS").index
            Dim longFldIndex As Long = apLayer.Fields.GetApFieldByTagName("LONGDMS").index

            Dim trackCancel As ITrackCancel = New CancelTrackerClass

            m_mousecursor.SetCursor(2)
            Dim statusBar As IStatusBar = m_app.StatusBar
            stepProg = statusBar.ProgressBar
            stepProg.Show()
            ' A nonzero return counts as failure. The call fills in the cursor, the record count,
            ' the selection set and the isSelectedSet flag.
            Dim ret As Long = m_hmsFunctions.GetSelectionFeatureLayer(pFeatLayer, pCursor, pRecordCount, pSelectionSet, isSelectedSet)
            If (ret) Then
                Dim s As String
                s = "Could not get the selection set for " & apLayer.Name & ",Operation cancelled!"
                Throw New ApplicationException(s)
            End If

            ' The progressor is given a range only when there is more than one record. The loop's
            ' Step calls use the same condition.
            If (pRecordCount > 1) Then
                stepProg.MaxRange = pRecordCount
                stepProg.MinRange = 0
                stepProg.Message = "Adding latitude and logitude for points.."
                stepProg.StepValue = 1
                stepProg.Position = 0
            End If

            m_mousecursor.SetCursor(2)
            m_app.StatusBar.Message(0) = "Adding latitude and logitude for points.."

            Dim pDs As IDataset = pFClass
            Dim pWorkspace As IWorkspace = pDs.Workspace

            Call m_utilsGen.Try2RegisterAsVersioned(pDs, True)


            ' Every Store in the loop falls inside this single operation, so StopEditing(False) in
            ' the Catch block discards all of them, including on cancel.
            ApConfig.Editor.StartEditing(pWorkspace)
            ApConfig.Editor.StartOperation()

            Dim pFeature As IFeature
            pFeature = pCursor.NextFeature()
            Dim countPoints As Long
            Dim degrees As Long
            Dim minutes As Long
            Dim secs As Double
            Dim cancelMessage As String
            Dim pPnt As IPoint
            countPoints = 0
            Dim pEnv As ESRI.ArcGIS.Geometry.SpatialReferenceEnvironment = New ESRI.ArcGIS.Geometry.SpatialReferenceEnvironmentClass

            Dim pGeoCoordSys As ESRI.ArcGIS.Geometry.IGeographicCoordinateSystem = pEnv.CreateGeographicCoordinateSystem(ESRI.ArcGIS.Geometry.esriSRGeoCSType.esriSRGeoCS_NAD1983)
            Dim pSpatialReference As ESRI.ArcGIS.Geometry.ISpatialReference
            pSpatialReference = pGeoCoordSys
            ' The false origin of -180, -90 with 1,000,000 units per degree gives coordinates a
            ' resolution of one millionth of a degree.
            pSpatialReference.SetFalseOriginAndUnits(-180.0#, -90.0#, 1000000)
            Dim pLatLonFormat As ILatLonFormat = New LatLonFormatClass
            While Not (pFeature Is Nothing)
                countPoints = countPoints + 1
                If Not trackCancel.Continue Then
                    cancelMessage = "Operation cancelled by the user!"
                    Throw New ApplicationException(cancelMessage)
                End If

                ' ShapeCopy lets the projection change only the copy and not the stored geometry.
                ' tempPnt refers to the same copied point.
                pPnt = pFeature.ShapeCopy
                Dim tempPnt As IPoint = pPnt
                tempPnt.Project(pSpatialReference)
                'Calculate Latitude(y)
                pLatLonFormat.GetDMS(tempPnt.Y, degrees, minutes, secs)
                ' Rounding can produce 60. For example, 29.999999 gives 29° 59' 59.9964", which
                ' rounds to 60 seconds and then carries to "30_0_0". Math.Sign makes the degree
                ' carry move away from zero, so -29 becomes -30.
                secs = Math.Round(secs, 0)
                ' 60 seconds carry into the minutes, 60 minutes into the degrees.
                If secs = 60 Then secs = 0 : minutes = minutes + 1
                If minutes = 60 Then minutes = 0 : degrees = degrees + Math.Sign(tempPnt.Y)
                ' Stored as degrees_minutes_seconds text, for example "30_0_0".
                pFeature.Value(latFldIndex) = CStr(degrees) & "_" & CStr(minutes) & "_" & CStr(secs)

                'Calculate Longitude(x)
                pLatLonFormat.GetDMS(tempPnt.X, degrees, minutes, secs)
                secs = Math.Round(secs, 0)
                If secs = 60 Then secs = 0 : minutes = minutes + 1
                If minutes = 60 Then minutes = 0 : degrees = degrees + Math.Sign(tempPnt.X)
                pFeature.Value(longFldIndex) = CStr(degrees) & "_" & CStr(minutes) & "_" & CStr(secs)

                ' Writes the feature inside the open edit operation. The write is kept only when
                ' StopEditing(True) runs.
                pFeature.Store()

                ' The cursor advances before the progress step, so countPoints already counts the
                ' feature just stored.
                pFeature = pCursor.NextFeature()
                If (pRecordCount > 1) Then
                    stepProg.Step()
                    stepProg.Message = "Adding latitude and logitude for points.." & CStr(countPoints) & ".. Hit Esc to Cancel"

                End If
            End While
            'This will free extra feature which is created on the last iteration form above loop.
            If Not (pCursor Is Nothing) Then
                ReleaseComObject(pCursor)
                pCursor = Nothing
            End If

            stepProg.Hide()
            ApConfig.Editor.StopOperation("")
            ' True saves the edits. It is reached only after every feature has been stored without
            ' an exception.
            ApConfig.Editor.StopEditing(True)
            If Not (pCursor Is Nothing) Then
                ReleaseComObject(pCursor)
                pCursor = Nothing
            End If
            ' When isSelectedSet is false, the selection set returned earlier is passed back to
            ' the layer through ReAssignSelectionSet.
            If (Not isSelectedSet) Then
                m_hmsFunctions.ReAssignSelectionSet(m_map, pFeatLayer, pSelectionSet)
            End If
            AddLatLongWk = "Latitude and Longitude added successfully!"

        Catch ex As Exception
            ' Cancellation and errors both arrive here, and any edits still open are discarded.
            If ApConfig.Editor.EditState = esriEditState.esriStateEditing Then
                ApConfig.Editor.StopOperation("")
                ApConfig.Editor.StopEditing(False)
            End If
            AddLatLongWk = ex.ToString()
        Finally
            ' The progressor is hidden, the cursor released and the view refreshed whether the run
            ' succeeded, failed or was cancelled.
            If Not stepProg Is Nothing Then
                stepProg.Hide()
            End If
            If Not (pCursor Is Nothing) Then ReleaseComObject(pCursor)
            ' Redraws the view so the updated attributes appear, whether or not the run succeeded.
            Call m_activeview.Refresh()
        End Try
    End Function

End Class
