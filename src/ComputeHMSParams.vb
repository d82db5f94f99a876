Imports ESRI.ArcGIS.ArcMapUI
Imports System.Runtime.InteropServices
Imports System.Drawing
Imports ApFramework9

<ComClass("46b3d499-923c-43e8-bdc3-02febddefe83", "df2084da-c753-4f56-b8d8-fa746903dcf4", "5c3ccc8b-0931-4bfc-882f-5c217fd9c806"), _
 ProgId("QuareVik.ComputeHMSParams")> _
Public Class ComputeHMSParams
    Implements ESRI.ArcGIS.SystemUI.ICommand
#Region "Private vars"
    Private m_hmsFunctions As HMSFunctions = New HMSFunctions
    Private m_utilsGen As ApFramework9.ApUtilsGen = New ApFramework9.ApUtilsGen

    Private m_paramApFields As ApFramework9.ApFields
    Private m_paramGridTags As Hashtable
    Private m_paramCompMethods As Hashtable
    Private m_app As ESRI.ArcGIS.Framework.IApplication
    Private m_hmsConfig As HMSConfig
    Private m_mousecursor As ESRI.ArcGIS.Framework.IMouseCursor
    Private m_doc As ESRI.ArcGIS.ArcMapUI.IMxDocument
    Private m_map As ESRI.ArcGIS.Carto.IMap
    Private m_helpFile As String
    Private m_helpTopic As String
#End Region


    ' COM Registration Function(s) - Component Category Manager
    <ComRegisterFunction(), ComVisible(False)> _
    Public Shared Sub RegisterFunction(ByVal registerType As Type)
        ArcGISCategoryRegistration(registerType)
    End Sub
    <ComUnregisterFunction(), ComVisible(False)> _
    Public Shared Sub UnregisterFunction(ByVal registerType As Type)
        ArcGISCategoryUnregistration(registerType)
    End Sub

    Private Shared Sub ArcGISCategoryRegistration(ByVal registerType As Type)
        ' The doubled braces print literal braces, so the key reads
        ' "HKEY_CLASSES_ROOT\CLSID\{46b3d499-923c-43e8-bdc3-02febddefe83}", the ClassId given in
        ' the ComClass attribute.
        Dim regKey As String = String.Format("HKEY_CLASSES_ROOT\CLSID\{{{0}}}", registerType.GUID)
        ESRI.ArcGIS.ADF.CATIDs.MxCommands.Register(regKey)
    End Sub
    Private Shared Sub ArcGISCategoryUnregistration(ByVal registerType As Type)
        Dim regKey As String = String.Format("HKEY_CLASSES_ROOT\CLSID\{{{0}}}", registerType.GUID)
        ESRI.ArcGIS.ADF.CATIDs.MxCommands.Unregister(regKey)
    End Sub

    Public ReadOnly Property Bitmap() As Integer Implements ESRI.ArcGIS.SystemUI.ICommand.Bitmap
        Get

        End Get
    End Property
    Public ReadOnly Property Caption() As String Implements ESRI.ArcGIS.SystemUI.ICommand.Caption
        Get
            Return "Subbasin Parameters from Raster"
        End Get
    End Property
    Public ReadOnly Property Category() As String Implements ESRI.ArcGIS.SystemUI.ICommand.Category
        Get
            Return "GeoHMS9"
        End Get
    End Property
    Public ReadOnly Property Checked() As Boolean Implements ESRI.ArcGIS.SystemUI.ICommand.Checked
        Get

        End Get
    End Property
    Public ReadOnly Property Enabled() As Boolean Implements ESRI.ArcGIS.SystemUI.ICommand.Enabled
        Get
            Return True
        End Get
    End Property
    Public ReadOnly Property HelpContextID() As Integer Implements ESRI.ArcGIS.SystemUI.ICommand.HelpContextID
        Get

        End Get
    End Property
    Public ReadOnly Property HelpFile() As String Implements ESRI.ArcGIS.SystemUI.ICommand.HelpFile
        Get
            Return m_helpFile
        End Get
    End Property
    Public ReadOnly Property Message() As String Implements ESRI.ArcGIS.SystemUI.ICommand.Message
        Get
            Return "Subbasin Parameters from Raster"
        End Get
    End Property
    Public ReadOnly Property Name() As String Implements ESRI.ArcGIS.SystemUI.ICommand.Name
        Get
            Return "Subbasin Parameters from Raster"
        End Get
    End Property
    Public Sub OnClick() Implements ESRI.ArcGIS.SystemUI.ICommand.OnClick
        Try
            Try
                ' Stop quietly when the document is not saved, before any config or layer work
                ' starts.
                If Not apProgMgr.pUtils.IsDocumentSaved(m_app, "Please save the ArcMap document before continuing.", Tooltip, False) Then Exit Sub
                m_hmsConfig = New HMSConfig(Nothing, True, "hms")

                m_doc = m_app.Document
                m_map = m_doc.FocusMap

                'get the mousecursor for showing the working cursor when processing
                m_mousecursor = New ESRI.ArcGIS.Framework.MouseCursor

                'figure out which parameters to compute from raster
                Dim paramNode As MSXML2.IXMLDOMNode = apProgMgr.GetFunctionParamNode(configNodeName(""), "WshParams", "ApFields[@TagName='ApFields']")

                'this collection will contain the ApFields for the parameters that we need to compute
                If Not paramNode Is Nothing Then
                    m_paramApFields = apProgMgr.GetApFields(paramNode) 'this contains the id fields merge raster to subbasin
                Else
                    MsgBox("WshParams node not defined under ApFunctions!")
                    Exit Sub
                End If

                SubBasinParamsWp()
            Catch ex As Exception
                ' The minimum-requirements message is swallowed on purpose, so only other failures
                ' reach the user.
                If StrComp(ex.Message, ApFramework9.ApKeyConstants.apMsgMinimumRequirements, CompareMethod.Text) <> 0 Then
                    MsgBox(ex.Message, MsgBoxStyle.Information, Caption)
                End If
            Finally
            End Try
        Catch ex As Exception
            ShowMsg("ApCommand activation failure: " & ex.Message, MsgBoxStyle.Exclamation, "Warning", False, -1)
        End Try
    End Sub

    Public Sub OnCreate(ByVal hook As Object) Implements ESRI.ArcGIS.SystemUI.ICommand.OnCreate
        Try
            m_app = hook
            m_helpFile = helpFileName


            'get the help topic from the config file
            m_helpTopic = apProgMgr.GetFunctionParam(configNodeName(""), "ComputeSubbasinParameters", apProgMgr.GetResString(ApFramework9.ApKeyConstants.apHelpTopic))
            ' An empty help topic falls back to the caption, so the help anchor built later is
            ' never blank.
            m_helpTopic = IIf(m_helpTopic = "", Caption, m_helpTopic)
        Catch ex As Exception
            ShowMsg("ApCommand creation failure: " & ex.Message, MsgBoxStyle.Exclamation, "Warning", False, -1)
        End Try

    End Sub

    Public ReadOnly Property Tooltip() As String Implements ESRI.ArcGIS.SystemUI.ICommand.Tooltip
        Get
            Return "Compute Subbasin Parameters from " & _
            "Raster"
        End Get
    End Property
    Private Sub SubBasinParamsWp(Optional ByVal silent As Integer = 0)
        Dim usercapsparams As dCollection = Nothing
        Dim apField As ApField = Nothing
        Dim apFields As ApFields = Nothing
        Dim apLayers As ApLayers
        Dim apLayer As ApLayer = Nothing
        Dim apLayerNew As ApLayer
        Dim paramField As ApField
        Dim errDesc As String
        Dim errItem As ApError = Nothing

        Try

            If apProgMgr Is Nothing Then
                MsgBox("ApFramework9 is not loaded, load the framework and try again!")
                Exit Sub
            End If

            'to start with need to create the subbasin layer locally and the params fields
            apLayers = New ApFramework9.ApLayers()
            ' The "Subbasin" tag and the "HYDROID" field tag are looked up again by name in
            ' SubbasinParamsWk, so they must stay in step.
            apLayer = apLayers.Create("Subbasin")
            apFields = apLayer.Fields
            apField = apFields.Create("HYDROID")
            apFields.Add(apField, apField.TagName)


            apLayers.Add(apLayer, apLayer.TagName)

            m_paramGridTags = New Hashtable
            m_paramCompMethods = New Hashtable()
            'we need to get the input layers from this form: 1 layer will be the grid layer, then another layer as muti-layer for the output datasets
            For Each paramField In m_paramApFields
                'depending on the param fill in the dCollection with the proper layers
                usercapsparams = paramField.GetAdditionalParams()

                'layer for the parameter grid
                apLayerNew = apLayers.Create(CStr(usercapsparams.GetValueString("APLAYER")), True, ApFramework9.ApLayerType.ApParameterLayer, , , , , True)
                apLayers.Add(apLayerNew, apLayerNew.TagName)
                'add to the hashtable the layer param name to the grid tag
                m_paramGridTags.Add(apLayerNew.TagName, paramField.TagName)
                m_paramCompMethods.Add(apLayerNew.TagName, usercapsparams.GetValueString("COMPMETHOD"))
                'append the parameter field to the subbasin feature layer
                apField = apFields.Create(paramField.TagName, ApFramework9.ApFieldMustExist.ApFieldMustExistIgnore, ESRI.ArcGIS.Geodatabase.esriFieldType.esriFieldTypeDouble, , , 0, 2)
                apFields.Add(apField, apField.TagName)
            Next

            Dim inputParams As dCollection = New ApFramework9.dCollection()
            inputParams.Add(Caption, apProgMgr.GetResString(ApKeyConstants.apDlgTitle))
            ' Spaces in the topic become underscores for the page anchor, e.g. "Compute Params"
            ' gives "#Compute_Params".
            inputParams.Add(getAppPath() & helpFileName & "::/BrinoDor4.2.htm#" & _
                            Replace(Trim(m_helpTopic), " ", "_"), apProgMgr.GetResString(ApKeyConstants.apDlgIntHelpFile))
            inputParams.Add("", apProgMgr.GetResString(ApKeyConstants.apDlgMessage))
            inputParams.Add(1, apProgMgr.GetResString(ApKeyConstants.apDlgLayerCount))
            inputParams.Add(m_map.Name, apProgMgr.GetResString(ApKeyConstants.apDlgLayerName))
            inputParams.Add(configNodeName("BrinoDor.xml"), apProgMgr.GetResString(ApKeyConstants.apDlgConfigNode))

            inputParams = apProgMgr.GetApLayersByCollection(apLayers, inputParams)

            If inputParams Is Nothing Then
                'problem with themes
                errDesc = "Problem with input themes.  Operation cancelled!"
                Throw New ApplicationException(errDesc)
            End If

            ' Slot 0 holds the chosen layers and slot 1 the error. When the layers are Nothing
            ' with no error item, nothing is run and nothing is shown.
            apLayers = CType(inputParams.GetValue(0), ApLayers)
            If apLayers Is Nothing Then
                errItem = CType(inputParams.GetValue(1), ApError)
                If Not errItem Is Nothing Then
                    errDesc = "Problem with input themes.  Operation cancelled!"
                    ' A minimum-requirements error ends the command without a message. Any other
                    ' error is raised with its text.
                    If errItem.Number <> ApFramework9.ApKeyConstants.apMsgMinimumRequirements Then
                        errDesc = errItem.toString() & " " & errDesc
                        Throw New ApplicationException(errDesc)
                    End If
                    Exit Sub
                End If
            Else
                If apLayers.Count = 0 Then
                    'no themes 
                    errDesc = "Problem with input layers,Operation cancelled!"
                    Throw New ApplicationException(errDesc)
                End If

                Dim msg As String
                'now we have the info required from the user proceed with the rest of the 
                'computations

                msg = SubbasinParamsWk(apLayers, Caption)

                ' A nonzero silent suppresses the result box, while errors still go through the
                ' catch.
                If (msg <> "" AndAlso silent = 0) Then 'display the msg
                    MsgBox(msg, MsgBoxStyle.Information, Caption)
                End If
            End If

        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Information, "deprEvaluationWp")
        End Try
    End Sub


    ''' <summary>
    ''' derives subbasin parameters from grid data
    ''' </summary>
    ''' <remarks>Modification to cancel processing</remarks>
    Public Function SubbasinParamsWk(ByVal apLayers As ApFramework9.ApLayers, ByVal title As String) As String
        Dim pcursor As ESRI.ArcGIS.Geodatabase.ICursor = Nothing

        Try
            Dim errorMsg As String = Nothing
            Dim apFieldSubbasinID As ApFramework9.ApField

            Dim apLayer As ApFramework9.ApLayer
            Dim paramLayer As ApFramework9.ApLayer
            Dim fLayer As ESRI.ArcGIS.Carto.IFeatureLayer
            Dim fc As ESRI.ArcGIS.Geodatabase.IFeatureClass

            'these variables will identify the layer & grid name 
            Dim fullGridName As String
            Dim layerID As String
            'loop through the params list and get the corresponding layers to use

            apLayer = apLayers.GetApLayerByTagName("Subbasin")
            'these are the most commonly used objects
            fLayer = CType(apLayer.pLayer, ESRI.ArcGIS.Carto.IFeatureLayer) 'assumes that all input themes are of the same

            'proceed with the updates

            fc = fLayer.FeatureClass
            ' Field indexes must be filled here, because paramApField.index is used when writing
            ' values below.
            apLayer.Fields.UpdateFieldsIndex(fc) 'this will populate index field for all fields for the current fc

            apFieldSubbasinID = apLayer.Fields.GetApFieldByTagName("HYDROID") 'was GRIDCODE
            'write the temp file for storing all the results from ZonalStatistics

            Dim tmpPath As String
            Dim tmpTableName As String
            tmpPath = System.IO.Path.GetTempPath() 'this is where all the tmp files will be saved

            Dim gp As ESRI.ArcGIS.Geoprocessing.IGPUtilities2 = New ESRI.ArcGIS.Geoprocessing.GPUtilities
            Dim trackCancel As ESRI.ArcGIS.esriSystem.ITrackCancel = New ESRI.ArcGIS.Carto.TrackCancel

            ' Hashtable keys come back in no set order, so the grids are not processed in the
            ' order they were configured.
            For Each layerID In m_paramGridTags.Keys
                Dim paramGridTag As String
                Dim iCount As Long = 0

                'the temp file name is common to all processes, so get a new one every loop
                tmpTableName = System.IO.Path.GetFileNameWithoutExtension(System.IO.Path.GetTempFileName()) 'get a new one every time
                tmpTableName = tmpPath & "\" & tmpTableName

                paramLayer = apLayers.GetApLayerByTagName(layerID)
                ' Parameter layers the user left unset have no pLayer and are skipped, leaving
                ' their fields untouched.
                If Not paramLayer.pLayer Is Nothing Then
                    fullGridName = paramLayer.TargetLocation & paramLayer.TargetDatasets & "\" & paramLayer.Name
                    m_mousecursor.SetCursor(2)
                    m_app.StatusBar.Message(0) = "Computing Zonal Statistics for " & fullGridName

                    Dim outTable As ESRI.ArcGIS.Geodatabase.ITable = ESRI.APWR.ApHydro.RasterHelper.ZonalStatsAsTableGP(fc, apFieldSubbasinID.Name, fullGridName, tmpTableName, errorMsg, False)
                    ' The first failing grid stops the run. Fields filled for earlier grids keep
                    ' their new values.
                    If errorMsg <> "" Then
                        SubbasinParamsWk = errorMsg
                        Exit Function
                    End If

                    'join source to table so the values can be added to the catchment attribute table
                    ' first cast it as IDataset so we can get the table name for the field suffix
                    Dim pTblDataset As ESRI.ArcGIS.Geodatabase.IDataset = CType(outTable, ESRI.ArcGIS.Geodatabase.IDataset)
                    ' Subbasins are matched on HYDROID against the zone "VALUE" field of the
                    ' statistics table.
                    ESRI.APWR.ApHydro.GDBHelper.JoinTableToLayer(CType(fLayer, ESRI.ArcGIS.Carto.IGeoFeatureLayer), outTable, apFieldSubbasinID.Name, "VALUE", errorMsg)

                    'Now get the results from the joined table and copy them to the subbasin layer
                    Dim qFilter As ESRI.ArcGIS.Geodatabase.IQueryFilter
                    qFilter = Nothing

                    Dim fDisplayTable As ESRI.ArcGIS.Carto.IDisplayTable = CType(fLayer, ESRI.ArcGIS.Carto.IDisplayTable)
                    'the joined fields are named source_table:field_name
                    Dim tmpTable As ESRI.ArcGIS.Geodatabase.ITable = fDisplayTable.DisplayTable
                    ' Recycling is off, so each row is a separate object while features are
                    ' fetched and stored inside the loop.
                    pcursor = tmpTable.Search(qFilter, False)
                    Dim pRow As ESRI.ArcGIS.Geodatabase.IRow = pcursor.NextRow

                    paramGridTag = CStr(m_paramGridTags(layerID))

                    Dim paramApField As ApFramework9.ApField
                    paramApField = apLayer.Fields.GetApFieldByTagName(paramGridTag)

                    'also get the method from the hash table
                    Dim compMethod As String 'it's going to be one of the following:min, max, mean, median, majority
                    compMethod = CStr(m_paramCompMethods(layerID))


                    m_mousecursor.SetCursor(2)
                    m_app.StatusBar.Message(0) = "Assigning  values to " & paramApField.Name

                    'start the edit session for all the set operations below
                    gp.SetupEditSession(fc)

                    ' Rows come from the layer's joined display table, so their OIDs are the
                    ' subbasin feature OIDs.
                    Do Until pRow Is Nothing

                        ' Cancellation is checked once per row. Values stored before the cancel
                        ' stay written: the edit session is saved and closed, and the join is
                        ' removed, as after the last row.
                        If Not trackCancel.Continue() Then

                            errorMsg = "Operation cancelled by the user!"
                            SubbasinParamsWk = errorMsg
                            ReleaseComObject(pcursor)
                            pcursor = Nothing
                            gp.CleanupEditSession(False)
                            ESRI.APWR.ApHydro.GDBHelper.RemoveAllJoinsLayer(fLayer, errorMsg)
                            Exit Function

                        End If
                        Dim catchmentFeature As ESRI.ArcGIS.Geodatabase.IFeature
                        catchmentFeature = fc.GetFeature(pRow.OID)

                        If Not pTblDataset Is Nothing Then
                            ' Joined fields are named "table:field", e.g. a table browsed as
                            ' "tmp1A" with method "MEAN" gives "tmp1A:MEAN". compMethod must
                            ' therefore match a column the zonal statistics table actually has.
                            catchmentFeature.Value(paramApField.index) = pRow.Value(tmpTable.FindField(pTblDataset.BrowseName & ":" & compMethod))
                            catchmentFeature.Store()
                        End If

                        iCount = iCount + 1
                        ' Every 5000 rows the edit session is closed and reopened, and messages
                        ' are pumped and the GC is forced. This keeps edits and COM wrappers from
                        ' piling up over a large subbasin layer.
                        If iCount = 5000 Then
                            gp.CleanupEditSession(False)
                            System.Windows.Forms.Application.DoEvents()
                            System.GC.Collect()
                            System.GC.WaitForPendingFinalizers()
                            gp.SetupEditSession(fc)
                            iCount = 0
                        End If

                        pRow = pcursor.NextRow

                    Loop
                    ' The cursor is released before the joins are removed. It is set to Nothing so
                    ' the Finally block does not release it a second time.
                    If Not pcursor Is Nothing Then
                        ReleaseComObject(pcursor)
                        pcursor = Nothing
                    End If
                    gp.CleanupEditSession(False)
                    ' Removing the join restores the layer's own fields, so the next grid's join
                    ' gets clean "table:field" names.
                    ESRI.APWR.ApHydro.GDBHelper.RemoveAllJoinsLayer(fLayer, errorMsg)
                End If

            Next

            SubbasinParamsWk = "Subbasin parameters from raster successfully completed!"
        Catch ex As Exception
            ' The full exception text is returned as the message, and the caller shows it as if it
            ' were a result.
            SubbasinParamsWk = ex.ToString
        Finally
            ' This covers the exception exits, where the loop's own release never runs.
            If Not pcursor Is Nothing Then
                ReleaseComObject(pcursor)
                pcursor = Nothing
            End If
            ' Forcing collection and finalizers frees the COM wrappers left by the geoprocessing
            ' and cursor work.
            System.Windows.Forms.Application.DoEvents() 'let things go on
            System.GC.Collect()
            System.GC.WaitForPendingFinalizers()
        End Try
    End Function

End Class
