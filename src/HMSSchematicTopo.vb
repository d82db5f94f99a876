' Provides an ArcMap command that builds an HMS basin schematic for the active project, along with
' the spatial and attribute tests that decide which river points become schematic nodes. OnCreate
' must run first, because it keeps the application hook and builds the HMSConfig that OnClick
' reads and writes. OnClick takes the focus map, puts the project ID into that config, then calls
' doSchematic and reports the outcome in a message box. FindLayers resolves the input layers and
' the per-project link and node outputs through the framework. isRelPoint and isNetPoint classify
' candidate points against the river lines, and GetOIDs and IsFromHead trace reaches upstream
' within a chosen set.
#Region "Imports"
Imports ESRI.ArcGIS.Catalog
Imports ESRI.ArcGIS.CatalogUI
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.ArcMapUI
Imports ESRI.ArcGIS.Carto
Imports System.IO
Imports System.Runtime.InteropServices
Imports System.Runtime.InteropServices.Marshal
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.DataSourcesFile
Imports ESRI.ArcGIS.DataSourcesGDB
Imports ESRI.ArcGIS.CartoUI
Imports ApFramework9

#End Region

''' <summary>
''' Exposed as a COM class so the ArcMap framework can create it as a command, using the three GUID
''' constants below as its class, interface and events identity.
''' </summary>
<ComClass(HMSSchematicTopo.ClassId, HMSSchematicTopo.InterfaceId, HMSSchematicTopo.EventsId)> _
Public Class HMSSchematicTopo
    Inherits ESRI.ArcGIS.Utility.BaseClasses.BaseCommand

#Region "GUID"
    ' These GUIDs provide the COM identity for this class 
    ' and its COM interfaces. If you change them, existing 
    ' clients will no longer be able to access the class.
    Public Const ClassId As String = "23AA006E-C5E5-4211-A258-5449D61E9745"
    Public Const InterfaceId As String = "DB8ECDD4-6FE6-4B76-A956-03D81252B0B2"
    Public Const EventsId As String = "799A13EC-B033-43F6-88DA-115448008E13"
#End Region

#Region "Member Variables"
    ''' <summary>
    ''' Set once in OnCreate. The document, map and active view fields below are refreshed from it
    ''' at the start of every OnClick, so they reflect the map that has focus at click time.
    ''' </summary>
    Dim m_app As IApplication
    Dim m_doc As IMxDocument
    Dim m_map As IMap
    Dim m_activeview As IActiveView
    ''' <summary>
    ''' Created in OnCreate and shared across calls. OnClick writes ProjectID into it before
    ''' FindLayers reads that ID to name the output layers.
    ''' </summary>
    Dim m_HMSConfig As HMSConfig
    Dim m_mousecursor As IMouseCursor
    Dim m_HMSFunctions As New HMSFunctions
    Dim m_helpTopic As String
    Dim m_progMgr As ApFramework9.ApProgWorkMgr
    Dim m_utilsGen As ApFramework9.ApUtilsGen
    Dim m_text As String
#End Region

    Public Sub New()
    End Sub

    ''' <summary>
    ''' Depends on OnCreate having set m_app and m_HMSConfig, because both are used here without a
    ''' null check.
    ''' </summary>
    Public Overrides Sub OnClick()
        Dim sMsg As String
        Dim processOK As Boolean

        Dim strProjectID As String

        ' The configured help topic is looked up only while the field is still blank, and the
        ' caption is used when the configuration returns nothing.
        If m_helpTopic = "" Then
            m_helpTopic = _
              apProgMgr.GetFunctionParam(configNodeName, _
                                        "HMSSchematic", _
                                        apProgMgr.GetResString(ApKeyConstants.apkFunctionHelpTopic), "")
            m_helpTopic = IIf(m_helpTopic = "", m_caption, m_helpTopic)
        End If
        ' This fixed topic replaces whatever was read above. FindLayers turns it into the help
        ' anchor, for example "GARNEMEX_HMS_Basin_Schematic".
        m_helpTopic = "GARNEMEX HMS Basin Schematic"

        m_doc = m_app.Document
        m_map = m_doc.FocusMap
        m_activeview = m_map

        ' Reads the active project ID from the "GenerateProject" function settings, passing the
        ' map name as the last argument of the lookup.
        strProjectID = _
            apProgMgr.GetFunctionParam(configNodeName, _
                                     "GenerateProject", _
                                     "ActiveProjectID", m_map.Name)

        Dim sID As String = strProjectID
        ' A blank ID becomes 999 and is then accepted as numeric. A non-numeric value such as a
        ' map name leaves ProjectID at whatever it held before, so output layer names keep the
        ' earlier suffix.
        sID = IIf(sID = "", 999, sID)
        If IsNumeric(sID) Then
            m_HMSConfig.ProjectID = CLng(sID)
        End If

        ' On failure, a message is shown only when sMsg is non-blank after this call. Otherwise
        ' the command ends silently.
        processOK = doSchematic(sMsg)
        If processOK Then
            ShowMsg("HMS Schematic is created.", MsgBoxStyle.OkOnly, "", False, -1)
        Else
            If Trim(sMsg) <> "" Then
                ShowMsg("HMS Schematic: " & sMsg, MsgBoxStyle.OkOnly, "", False, -1)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Called by the framework with the application object as the hook. Everything OnClick needs
    ''' from the host is captured here.
    ''' </summary>
    Public Overrides Sub OnCreate(ByVal hook As Object)
        m_app = hook
        m_HMSConfig = New HMSConfig(m_app, True, "hms")

        ' Setting the bitmap to Nothing leaves the command without an icon.
        Me.m_bitmap = Nothing

        'common property values
        m_category = m_HMSConfig.ToolsCategory
        m_caption = "HMS Schematic"
        m_message = "HMS Schematic"

        m_name = "HMSSchematic"
        m_toolTip = Me.m_caption
        m_helpFile = ApConfig.helpFileName
    End Sub

    
    ''' <summary>
    ''' Classifies a candidate point by buffering it with searchTol and counting river features that
    ''' intersect the buffer. The intType branch sets nodeType and decides whether the point belongs
    ''' to the network. Any intType without a case leaves nodeType unchanged and returns False. For
    ''' example, intType 15 with three intersecting reaches, none having both ends inside the
    ''' buffer, returns True as a junction.
    ''' </summary>
    Private Function isRelPoint(ByVal pPoint As ESRI.ArcGIS.Geometry.IPoint, _
                            ByVal intType As Integer, _
                            ByVal fcRiver As IFeatureClass, _
                            ByVal searchTol As Double, _
                            ByRef nodeType As String) As Boolean
        Dim timeS As DateTime = DateTime.Now
        Dim lngS As Long = timeS.Ticks
        Dim intNum As Integer, ok As Boolean

        Dim pGeo As IGeometry
        Dim pRel As IRelationalOperator
        Dim pSPF As ISpatialFilter
        Dim pTopOp As ITopologicalOperator

        ok = False
        pTopOp = pPoint
        ' The buffer polygon serves as both the search shape and, via pRel, the relational
        ' operator isNetPoint uses to test line endpoints. A larger tolerance therefore catches
        ' more reaches and more endpoints.
        pGeo = pTopOp.Buffer(searchTol)
        pRel = pGeo
        pSPF = New SpatialFilter
        pSPF.Geometry = pGeo
        pSPF.GeometryField = fcRiver.ShapeFieldName
        pSPF.SpatialRel = esriSpatialRelEnum.esriSpatialRelIntersects

        intNum = fcRiver.FeatureCount(pSPF)
        ok = False

        Try
            Select Case intType
                Case 15 'junction
                    nodeType = HMSConfig.C_JUNCTION
                    ok = intNum >= 2 'main river is disconnected
                    If intNum >= 2 Then
                        ok = isNetPoint(pRel, pSPF, fcRiver, 3)
                    End If
                ' With exactly one intersecting reach the point is accepted as a sink without any
                ' endpoint test. With two or more, at least one reach must end (to point) inside
                ' the buffer.
                Case 0 'end point
                    nodeType = HMSConfig.C_SINK
                    ok = intNum >= 1 'main river is disconnected
                    If intNum >= 2 Then
                        ok = isNetPoint(pRel, pSPF, fcRiver, 2)
                    End If
                Case 3 'reach intersection or end point
                    nodeType = HMSConfig.C_JUNCTION
                    ok = intNum >= 2 'main river is disconnected
                    If intNum >= 2 Then
                        ok = _
                            isNetPoint(pRel, pSPF, fcRiver, 3)
                    End If
                ' A source needs at least one reach whose from point lies inside the buffer. Zero
                ' intersecting reaches leave ok False.
                Case 1 'start node
                    nodeType = HMSConfig.C_SOURCE
                    If intNum >= 1 Then
                        ok = _
                            isNetPoint(pRel, pSPF, fcRiver, 1)
                    End If
                Case 2 'reach intersection
                    nodeType = HMSConfig.C_JUNCTION
                    ok = intNum >= 2 'main river is disconnected
                    If intNum >= 2 Then
                        ok = _
                            isNetPoint(pRel, pSPF, fcRiver, 3)
                    End If
                Case 4 'reach node
                    nodeType = HMSConfig.C_JUNCTION
                    ok = intNum >= 2 'main river is disconnected
                    If intNum >= 2 Then
                        ok = _
                            isNetPoint(pRel, pSPF, fcRiver, 3)
                    End If
            End Select

        Catch ex As Exception
            ok = False
        End Try

        ' Get the ending time and display the elapsed time.
        write2Log("x,y=" & pPoint.X & "," & pPoint.Y & " InNet=" & ok, True, lngS, True)
        Return ok
    End Function

    ''' <summary>
    ''' Re-runs the same spatial filter and checks each reach's endpoints against the buffer.
    ''' chkType 3 returns True unless some reach has both ends inside the buffer. chkType 1 returns
    ''' True if any reach starts inside it, and chkType 2 if any reach ends inside it. Other values
    ''' return False. With no matching features, chkType 3 yields True and the others yield False.
    ''' </summary>
    Private Function isNetPoint( _
                            ByRef pSprel As ESRI.ArcGIS.Geometry.IRelationalOperator, _
                            ByRef pSPF As ESRI.ArcGIS.Geodatabase.ISpatialFilter, _
                            ByRef fcRiver As ESRI.ArcGIS.Geodatabase.IFeatureClass, _
                            ByVal chkType As Integer) _
                                            As Boolean
        Dim ok As Boolean

        Dim pFC As IFeatureCursor
        Dim pFeature As IFeature
        Dim pPoint As IPoint, pToPoint As IPoint
        Dim pLine As IPolyline

        ok = True
        Try
            ' Recycling is off and ShapeCopy is used, so each polyline is an independent copy
            ' while the loop keeps references to it.
            pFC = fcRiver.Search(pSPF, False)
            pFeature = pFC.NextFeature
            If chkType = 3 Then
                ok = True
                While Not pFeature Is Nothing
                    pLine = pFeature.ShapeCopy

                    pPoint = New PointClass
                    pToPoint = New PointClass
                    pLine.QueryFromPoint(pPoint)
                    pLine.QueryToPoint(pToPoint)
                    ' A reach with both ends inside the buffer is short enough to lie entirely
                    ' within the tolerance. One such reach rejects the whole point as a junction.
                    If Not pSprel.Disjoint(pPoint) And Not pSprel.Disjoint(pToPoint) Then
                        ok = False
                        Exit While
                    End If
                    pFeature = pFC.NextFeature
                End While
            Else
                ok = False
                While Not pFeature Is Nothing
                    pLine = pFeature.ShapeCopy

                    pPoint = New PointClass
                    pToPoint = New PointClass
                    pLine.QueryFromPoint(pPoint)
                    pLine.QueryToPoint(pToPoint)
                    If chkType = 1 Then
                        '20120501 corrected
                        If Not pSprel.Disjoint(pPoint) Then
                            ok = True
                            Exit While
                        End If
                    ElseIf chkType = 2 Then
                        '20120501 corrected
                        If Not pSprel.Disjoint(pToPoint) Then
                            ok = True
                            Exit While
                        End If
                    End If
                    pFeature = pFC.NextFeature
                End While
            End If

        Catch ex As Exception
            write2Log(Me.GetType.ToString & ", " & ex.ToString, True, -1, True)
            ok = False
        Finally
            ' The cursor is released on every path, including after an exception, so the feature
            ' class is not left with an open search.
            If Not pFC Is Nothing Then
                ReleaseComObject(pFC)
            End If
            pFC = Nothing

        End Try

        Return ok
    End Function
    ''' <summary>
    ''' Joins the OIDs of the features stored as hashtable values into a comma list, for example
    ''' "4,9,17", for use in an SQL IN clause such as the one in IsFromHead. The order follows
    ''' hashtable enumeration. An empty table gives "". An exception ends the loop and returns
    ''' whatever was joined so far.
    ''' </summary>
    Private Function GetOIDs(ByVal htFeatures As Collections.Hashtable) As String
        Dim timeS As DateTime = DateTime.Now
        Dim lngS As Long = timeS.Ticks

        Dim pFeature As IFeature, sWhere As String = ""
        Try
            For Each pFeature In htFeatures.Values
                If sWhere = "" Then
                    sWhere = pFeature.OID
                Else
                    sWhere = sWhere & "," & pFeature.OID
                End If
            Next
        Catch ex As Exception
        End Try

        Return sWhere
    End Function
    ''' <summary>
    ''' Defines the layers this command needs and resolves them through the framework. It returns 0
    ''' on success, 1 when the framework reports eData_Already_Exists, and 2 on any other failure.
    ''' On success cApLayers is replaced by the resolved set. When 1 is returned it is left as
    ''' Nothing.
    ''' </summary>
    Private Function FindLayers( _
                                             ByRef cApLayers As ApLayers) As Integer
        Try
            Dim cLayer As ApLayer
            Dim cFields As ApFields
            Dim cField As ApField
            Dim cApError As ApError

            Dim htLayers As dCollection
            Dim cAllApLayers As dCollection

            FindLayers = 0
            'Define layers to analysis
            '-----------------------------------------------------------------------
            cApLayers = New ApLayers
            ' ProjectPoint, Centroid, River and Subbasin use eSkip, so they are looked up as
            ' existing GIS data and never created here.
            cLayer = cApLayers.Create( _
                    LayerName:="ProjectPoint", _
                    bGISLayer:=True, _
                    LayerType:=ApLayerType.eGISDtaLayer, _
                    LayerCreation:=ApLayerCreation.eSkip, _
                    Fields:=Nothing, _
                    GeometryType:=esriGeometryType.esriGeometryPoint, _
                    FeatureType:=esriFeatureType.esriFTSimple, _
                    hasZ:=False, _
                    basMapLayerName:="", _
                    LayerFile:="", _
                    layFileInResourceDir:="", _
                    htmHelpFile:="")
            cApLayers.Add(cLayer, cLayer.TagName)

            cLayer = cApLayers.Create( _
                    LayerName:="Centroid", _
                    bGISLayer:=True, _
                    LayerType:=ApLayerType.eGISDtaLayer, _
                    LayerCreation:=ApLayerCreation.eSkip, _
                    Fields:=Nothing, _
                    GeometryType:=esriGeometryType.esriGeometryPoint, _
                    FeatureType:=esriFeatureType.esriFTSimple, _
                    hasZ:=False, _
                    basMapLayerName:="", _
                    LayerFile:="", _
                    layFileInResourceDir:="", _
                    htmHelpFile:="")
            cApLayers.Add(cLayer, cLayer.TagName)

            cLayer = cApLayers.Create( _
                    LayerName:="River", _
                    bGISLayer:=True, _
                    LayerType:=ApLayerType.eGISDtaLayer, _
                    LayerCreation:=ApLayerCreation.eSkip, _
                    Fields:=Nothing, _
                    GeometryType:=esriGeometryType.esriGeometryPolyline, _
                    FeatureType:=esriFeatureType.esriFTSimple, _
                    hasZ:=False, _
                    basMapLayerName:="", _
                    LayerFile:="", _
                    layFileInResourceDir:="", _
                    htmHelpFile:="")
            cFields = cLayer.Fields
            ' ISHEAD and ISDONE are declared with eFieldAlreadyExists, so the River layer must
            ' already carry both small-integer fields. IsFromHead later reads ISHEAD.
            cField = cFields.Create("ISHEAD", _
                        FieldMustExist:=ApFieldMustExist.eFieldAlreadyExists, _
                        FieldType:=esriFieldType.esriFieldTypeSmallInteger, _
                        FieldPrecision:=0, _
                        FieldScale:=0, _
                        FieldLength:=1)
            cFields.Add(cField, cField.TagName)
            cField = cFields.Create("ISDONE", _
                        FieldMustExist:=ApFieldMustExist.eFieldAlreadyExists, _
                        FieldType:=esriFieldType.esriFieldTypeSmallInteger, _
                        FieldPrecision:=0, _
                        FieldScale:=0, _
                        FieldLength:=1)
            cFields.Add(cField, cField.TagName)
            cApLayers.Add(cLayer, cLayer.TagName)

            cLayer = cApLayers.Create( _
                    LayerName:="Subbasin", _
                    bGISLayer:=True, _
                    LayerType:=ApLayerType.eGISDtaLayer, _
                    LayerCreation:=ApLayerCreation.eSkip, _
                    Fields:=Nothing, _
                    GeometryType:=esriGeometryType.esriGeometryPolygon, _
                    FeatureType:=esriFeatureType.esriFTSimple, _
                    hasZ:=False, _
                    basMapLayerName:="", _
                    LayerFile:="", _
                    layFileInResourceDir:="", _
                    htmHelpFile:="")
            cApLayers.Add(cLayer, cLayer.TagName)

            '20120323 create the link layer and Node layer
            '-----------------------------------------------------------------------
            cLayer = cApLayers.Create( _
                    LayerName:="HMSLink", _
                    bGISLayer:=False, _
                    LayerType:=ApLayerType.eGISDtaLayer, _
                    LayerCreation:=ApLayerCreation.eCreateFile, _
                    Fields:=Nothing, _
                    GeometryType:=esriGeometryType.esriGeometryPolyline, _
                    FeatureType:=esriFeatureType.esriFTSimple, _
                    hasZ:=False, _
                    basMapLayerName:="HMSLink" & m_HMSConfig.ProjectID, _
                    LayerFile:="" _
                    )
            cApLayers.Add(cLayer, cLayer.TagName)

            cLayer = cApLayers.Create( _
                    LayerName:="HMSNode", _
                    bGISLayer:=False, _
                    LayerType:=ApLayerType.eGISDtaLayer, _
                    LayerCreation:=ApLayerCreation.eCreateFile, _
                    Fields:=Nothing, _
                    GeometryType:=esriGeometryType.esriGeometryPoint, _
                    FeatureType:=esriFeatureType.esriFTSimple, _
                    hasZ:=False, _
                    basMapLayerName:="HMSNode" & m_HMSConfig.ProjectID, _
                    LayerFile:="")
            cApLayers.Add(cLayer, cLayer.TagName)
            '-----------------------------------------------------------------------
            htLayers = New dCollection
            'did not change to layer name
            '-----------------------------------------------------------------------

            htLayers.Add(Value:=m_caption, Index:=apProgMgr.GetResString(ApKeyConstants.apkFunctionName))
            ' Builds the help path from the application path, the help file name and the topic
            ' anchor taken from m_helpTopic.
            htLayers.Add(Value:=getAppPath() & ApConfig.helpFileName & "::/BrinoDor4.2.htm#" & Replace(Trim(m_helpTopic), " ", "_"), Index:=m_progMgr.GetResString(ApKeyConstants.apkFunctionHelpFile))
            htLayers.Add(Value:="", Index:=m_progMgr.GetResString(ApKeyConstants.apkFunctionHelpTopic))
            htLayers.Add(Value:=0, Index:=m_progMgr.GetResString(ApKeyConstants.apkFunctionStep))
            htLayers.Add(Value:=m_map.Name, Index:=m_progMgr.GetResString(ApKeyConstants.apkFunctionDataSource))
            htLayers.Add(Value:=configNodeName, Index:=m_progMgr.GetResString(ApKeyConstants.apkFunctionResultDataSource))

            ' The returned collection holds the resolved ApLayers under key "0" and, when
            ' resolution fails, an ApError under key "1". The checks below read both keys in that
            ' order.
            cAllApLayers = m_progMgr.GetApLayersByCollection( _
                    ApLayers:=cApLayers, _
                    htLayers:=htLayers)

            '-----------------------------------------------------------------------
            cApLayers = cAllApLayers.Value(CStr(0))
            If cApLayers Is Nothing Then
                cApError = cAllApLayers.Value(CStr(1))
                If Not cApError Is Nothing Then
                    If cApError.Number = ApReturnCode.eData_Already_Exists Then
                        FindLayers = 1
                    Else
                        Throw New ApplicationException(cApError.Description)
                    End If
                Else
                    ' A failure that comes without an ApError is turned into an exception so that
                    ' the Catch block reports it as code 2.
                    Throw New ApplicationException("")
                End If
            End If
            '-----------------------------------------------------------------------
            Exit Function
        Catch e As Exception
            FindLayers = 2
        End Try
    End Function

    ''' <summary>
    ''' Walks upstream from a river reach, limited to the OIDs in sWhere. It finds reaches whose
    ''' TO_NODE equals this reach's FROM_NODE and follows recursively each one whose ISHEAD is 0. It
    ''' returns True only if every upstream path within the set ends at a reach with a nonzero
    ''' ISHEAD. For example, reach A with FROM_NODE 5 is True if reach B has TO_NODE 5 and ISHEAD 1.
    ''' </summary>
    Private Function IsFromHead(ByVal pFeatureRiver As ESRI.ArcGIS.Geodatabase.IFeature, _
                                ByVal fcRiver As ESRI.ArcGIS.Geodatabase.IFeatureClass, _
                                ByVal sWhere As String) As Boolean

        Dim ok As Boolean
        Dim pQF As IQueryFilter = New QueryFilterClass
        Dim pFCursor As IFeatureCursor

        Dim pTFeature As IFeature
        Dim sFromNodeValue As Integer
        Dim pFromNode As String


        ok = True
        Try
            pFromNode = m_utilsGen.GetValue(pFeatureRiver, "FROM_NODE")
            sFromNodeValue = CInt(pFromNode)

            pQF.WhereClause = fcRiver.OIDFieldName & " in (" & _
                sWhere & ") AND TO_NODE=" & sFromNodeValue
            pFCursor = fcRiver.Search(pQF, False)

            pTFeature = pFCursor.NextFeature
            ' No upstream reach within the set means the path stops before reaching a head, so the
            ' result is False.
            If pTFeature Is Nothing Then
                ok = False
                Exit Try
            End If
            While Not pTFeature Is Nothing
                Dim pHead As String = m_utilsGen.GetValue(pTFeature, "ISHEAD")
                ' A reach marked as a head ends that branch successfully. Only reaches that are
                ' not heads are followed further, and the first failing branch stops the scan.
                If pHead = 0 Then
                    ok = IsFromHead(pTFeature, fcRiver, sWhere)
                    If Not ok Then
                        Exit While
                    End If
                End If

                pTFeature = pFCursor.NextFeature
            End While

        Catch ex As Exception
            ok = False
        Finally
            ' Each recursion level releases its own cursor, so nested calls do not leave earlier
            ' searches open.
            If Not pFCursor Is Nothing Then
                ReleaseComObject(pFCursor)
                pFCursor = Nothing
            End If
        End Try

        Return ok
    End Function


End Class
