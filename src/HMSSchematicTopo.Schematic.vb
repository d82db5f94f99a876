Option Strict Off
Option Explicit On

Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ApFramework9

''' <summary>
''' The schematic half of the HMS Schematic command: the HMSNode and HMSLink layers of the HMS
''' basin model, built from the river network, the subbasins, their centroids and the project point.
''' </summary>
Partial Class HMSSchematicTopo

    ''' <summary>The node type of a subbasin, and the link types of a subbasin and a reach.</summary>
    Private Const C_SUBBASIN As String = "Subbasin"
    Private Const C_REACH As String = "Reach"

    ''' <summary>
    ''' How far, in map units, a point may lie from a river end and still be on it. The rivers of a
    ''' network share their end points, so a tenth of a unit is enough.
    ''' </summary>
    Private Const C_SEARCH_TOL As Double = 0.1

    ''' <summary>
    ''' Builds the schematic. The river end at the project point is the sink; the rivers draining to
    ''' it (followed upstream by TO_NODE = FROM_NODE) get ISDONE 1, the others 0 and stay out. A
    ''' river node that rivers enter is a junction, the start of a head river a source. A river fed
    ''' from the heads is a reach from its start node to its end node; a head river is no reach, its
    ''' subbasin drains through it. Each subbasin is a node at its centroid, linked to the node at
    ''' the end of its most downstream river. Every node and link gets its name (Name, else R or W
    ''' and the OID), its type and DSName, the name of the element downstream of it. The elements
    ''' that cannot be placed are written to the log and counted in sMsg; a cancelled layer dialog
    ''' leaves sMsg blank.
    ''' </summary>
    Private Function doSchematic(ByRef sMsg As String) As Boolean
        Dim timeS As DateTime = DateTime.Now
        Dim lngS As Long = timeS.Ticks

        Dim cApLayers As ApLayers
        Dim fcPoint As IFeatureClass, fcCentroid As IFeatureClass, fcRiver As IFeatureClass
        Dim fcSubbasin As IFeatureClass, fcLink As IFeatureClass, fcNode As IFeatureClass
        Dim pFCursor As IFeatureCursor
        Dim pFeature As IFeature
        Dim pPoint As IPoint
        Dim nodeType As String = ""
        Dim nodeID As Long
        Dim nProblems As Integer = 0

        Dim allRivers As New List(Of IFeature)
        Dim htRivers As New Hashtable       ' OID -> river draining to a sink
        Dim htReaches As New Hashtable      ' OID -> True for a reach
        Dim htPoints As New Hashtable       ' node id -> point
        Dim htTypes As New Hashtable        ' node id -> node type
        Dim htNames As New Hashtable        ' node id -> element name
        Dim htOutflow As New Hashtable      ' node id -> the river leaving it
        Dim htInflow As New Hashtable       ' node id -> True when a river ends there
        Dim htSubRiver As New Hashtable     ' subbasin OID -> one of its rivers
        Dim htRiverSub As New Hashtable     ' river OID -> its subbasin OID

        sMsg = ""
        Try
            m_progMgr = apProgMgr
            m_utilsGen = m_progMgr.pUtils

            Select Case FindLayers(cApLayers)
                Case 1
                    sMsg = "HMSNode" & m_HMSConfig.ProjectID & " and HMSLink" & m_HMSConfig.ProjectID & " already exist."
                    Return False
                Case 2
                    Return False
            End Select
            fcPoint = LayerClass(cApLayers, "ProjectPoint")
            fcCentroid = LayerClass(cApLayers, "Centroid")
            fcRiver = LayerClass(cApLayers, "River")
            fcSubbasin = LayerClass(cApLayers, "Subbasin")
            fcLink = LayerClass(cApLayers, "HMSLink")
            fcNode = LayerClass(cApLayers, "HMSNode")

            ' The two layers are created with no fields. SrcOID is the OID of the subbasin or river
            ' that an element stands for: the basin file finds its row by it.
            AddTextField(fcNode, "Name") : AddTextField(fcNode, "NodeType") : AddTextField(fcNode, "DSName") : AddTextField(fcNode, "SrcOID")
            AddTextField(fcLink, "Name") : AddTextField(fcLink, "LinkType") : AddTextField(fcLink, "DSName") : AddTextField(fcLink, "SrcOID")

            pFCursor = fcRiver.Search(Nothing, False)
            pFeature = pFCursor.NextFeature
            While Not pFeature Is Nothing
                allRivers.Add(pFeature)
                pFeature = pFCursor.NextFeature
            End While

            ' The sink: a project point at the end of a river; its node is that river's TO_NODE.
            pFCursor = fcPoint.Search(Nothing, False)
            pFeature = pFCursor.NextFeature
            While Not pFeature Is Nothing
                pPoint = pFeature.ShapeCopy
                Dim sinkRiver As IFeature = Nothing
                If isRelPoint(pPoint, 0, fcRiver, C_SEARCH_TOL, nodeType) Then sinkRiver = RiverEndingAt(allRivers, pPoint)
                If sinkRiver Is Nothing Then
                    write2Log("Project point " & pPoint.X & "," & pPoint.Y & " is not at the end of a river.", True, -1, True)
                Else
                    nodeID = CLng(m_utilsGen.GetValue(sinkRiver, "TO_NODE"))
                    htPoints(nodeID) = pPoint
                    htTypes(nodeID) = nodeType
                    htNames(nodeID) = "Outlet" & nodeID
                End If
                pFeature = pFCursor.NextFeature
            End While
            If htTypes.Count = 0 Then
                sMsg = "No river ends at the project point."
                Return False
            End If

            ' The rivers draining to the sinks, walked upstream.
            Dim upNodes As New Queue(Of Long)
            For Each id As Long In htTypes.Keys
                upNodes.Enqueue(id)
            Next
            While upNodes.Count > 0
                nodeID = upNodes.Dequeue()
                For Each pRiver As IFeature In allRivers
                    If htRivers.ContainsKey(pRiver.OID) OrElse CLng(m_utilsGen.GetValue(pRiver, "TO_NODE")) <> nodeID Then Continue For
                    Dim fromID As Long = CLng(m_utilsGen.GetValue(pRiver, "FROM_NODE"))
                    Dim pLine As IPolyline = pRiver.ShapeCopy
                    htRivers(pRiver.OID) = pRiver
                    htInflow(nodeID) = True
                    htOutflow(fromID) = pRiver
                    If Not htPoints.ContainsKey(nodeID) Then htPoints(nodeID) = pLine.ToPoint
                    If Not htPoints.ContainsKey(fromID) Then htPoints(fromID) = pLine.FromPoint
                    upNodes.Enqueue(fromID)
                Next
            End While
            For Each pRiver As IFeature In allRivers
                pRiver.Value(fcRiver.FindField("ISDONE")) = IIf(htRivers.ContainsKey(pRiver.OID), 1, 0)
                pRiver.Store()
                If Not htRivers.ContainsKey(pRiver.OID) Then write2Log("River " & pRiver.OID & " does not drain to the project point.", True, -1, True)
            Next

            Dim sWhere As String = GetOIDs(htRivers)
            For Each pRiver As IFeature In htRivers.Values
                If IsFromHead(pRiver, fcRiver, sWhere) Then htReaches(pRiver.OID) = True
            Next

            ' A node that rivers enter is a junction, any other a source.
            For Each id As Long In htPoints.Keys
                If htTypes.ContainsKey(id) Then Continue For
                If isRelPoint(htPoints(id), IIf(htInflow.ContainsKey(id), 15, 1), fcRiver, C_SEARCH_TOL, nodeType) Then
                    htTypes(id) = nodeType
                    htNames(id) = IIf(nodeType = HMSConfig.C_SOURCE, "Source", "J") & id
                Else
                    write2Log("River node " & id & " does not fit the river network.", True, -1, True)
                    nProblems = nProblems + 1
                End If
            Next

            For Each id As Long In htTypes.Keys
                Dim dsName As String = Nothing
                If htOutflow.ContainsKey(id) Then dsName = DownstreamOf(htOutflow(id), fcRiver, htReaches, htNames)
                StoreElement(fcNode, htPoints(id), "NodeType", htNames(id), htTypes(id), dsName)
            Next
            For Each pRiver As IFeature In htRivers.Values
                If htReaches.ContainsKey(pRiver.OID) Then
                    StoreElement(fcLink, pRiver.ShapeCopy, "LinkType", ElementName(fcRiver, pRiver, "R"), C_REACH, htNames(CLng(m_utilsGen.GetValue(pRiver, "TO_NODE"))), pRiver.OID)
                End If
            Next

            ' The subbasin of a river is the one that holds its middle.
            For Each pRiver As IFeature In htRivers.Values
                pPoint = New PointClass
                CType(pRiver.Shape, ICurve).QueryPoint(esriSegmentExtension.esriNoExtension, 0.5, True, pPoint)
                pFCursor = HMSFunctions.SpatialQuery(fcSubbasin, pPoint, esriSpatialRelEnum.esriSpatialRelIntersects)
                pFeature = pFCursor.NextFeature
                If Not pFeature Is Nothing Then
                    htRiverSub(pRiver.OID) = pFeature.OID
                    htSubRiver(pFeature.OID) = pRiver
                End If
            Next

            ' Each subbasin drains to the node at the end of its rivers, found downstream along them.
            pFCursor = fcSubbasin.Search(Nothing, False)
            pFeature = pFCursor.NextFeature
            While Not pFeature Is Nothing
                Dim pCentroid As IFeature = Nothing
                If htSubRiver.ContainsKey(pFeature.OID) Then
                    pCentroid = HMSFunctions.SpatialQuery(fcCentroid, pFeature.ShapeCopy, esriSpatialRelEnum.esriSpatialRelContains).NextFeature
                End If
                If pCentroid Is Nothing Then
                    write2Log("Subbasin " & pFeature.OID & " has no centroid or no river draining to the project point.", True, -1, True)
                    nProblems = nProblems + 1
                Else
                    nodeID = CLng(m_utilsGen.GetValue(htSubRiver(pFeature.OID), "TO_NODE"))
                    While htOutflow.ContainsKey(nodeID) AndAlso htRiverSub(CType(htOutflow(nodeID), IFeature).OID) = pFeature.OID
                        nodeID = CLng(m_utilsGen.GetValue(htOutflow(nodeID), "TO_NODE"))
                    End While
                    Dim sName As String = ElementName(fcSubbasin, pFeature, "W")
                    Dim pLink As IPointCollection = New Polyline
                    pLink.AddPoint(pCentroid.ShapeCopy)
                    pLink.AddPoint(htPoints(nodeID))
                    StoreElement(fcNode, pCentroid.ShapeCopy, "NodeType", sName, C_SUBBASIN, htNames(nodeID), pFeature.OID)
                    StoreElement(fcLink, pLink, "LinkType", sName, C_SUBBASIN, htNames(nodeID), pFeature.OID)
                End If
                pFeature = pFCursor.NextFeature
            End While

            write2Log("HMS schematic: " & htTypes.Count & " river nodes, " & htReaches.Count & " reaches.", True, lngS, True)
            If nProblems > 0 Then
                sMsg = nProblems & " element(s) could not be placed in the schematic, see the log."
                Return False
            End If
            Return True
        Catch ex As Exception
            write2Log(Me.GetType.ToString & ", " & ex.ToString, True, -1, True)
            sMsg = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' The feature class of the layer bound to the tag.
    ''' </summary>
    Private Function LayerClass(ByVal cApLayers As ApLayers, ByVal tag As String) As IFeatureClass
        Dim pFeatureLayer As IFeatureLayer = cApLayers.GetApLayerByTagName(tag).pLayer
        Return pFeatureLayer.FeatureClass
    End Function

    ''' <summary>
    ''' Adds a text field of 50 characters.
    ''' </summary>
    Private Sub AddTextField(ByVal fc As IFeatureClass, ByVal fieldName As String)
        Dim pFieldEdit As IFieldEdit = New FieldClass
        pFieldEdit.Name_2 = fieldName
        pFieldEdit.Type_2 = esriFieldType.esriFieldTypeString
        pFieldEdit.Length_2 = 50
        fc.AddField(pFieldEdit)
    End Sub

    ''' <summary>
    ''' The river whose end lies within the search tolerance of the point, or Nothing.
    ''' </summary>
    Private Function RiverEndingAt(ByVal rivers As List(Of IFeature), ByVal pPoint As IPoint) As IFeature
        Dim pTopOp As ITopologicalOperator = pPoint
        Dim pRel As IRelationalOperator = pTopOp.Buffer(C_SEARCH_TOL)
        For Each pRiver As IFeature In rivers
            Dim pLine As IPolyline = pRiver.ShapeCopy
            If Not pRel.Disjoint(pLine.ToPoint) Then Return pRiver
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' The element that the river leaving a node takes the flow to: the river itself when it is a
    ''' reach, else the node at its end.
    ''' </summary>
    Private Function DownstreamOf(ByVal pRiver As IFeature, ByVal fcRiver As IFeatureClass, ByVal htReaches As Hashtable, ByVal htNames As Hashtable) As String
        If htReaches.ContainsKey(pRiver.OID) Then Return ElementName(fcRiver, pRiver, "R")
        Return htNames(CLng(m_utilsGen.GetValue(pRiver, "TO_NODE")))
    End Function

    ''' <summary>
    ''' The feature's Name, or the prefix and its OID when it has none.
    ''' </summary>
    Private Function ElementName(ByVal fc As IFeatureClass, ByVal pFeature As IFeature, ByVal prefix As String) As String
        Dim i As Integer = fc.FindField("Name")
        If i >= 0 AndAlso Not IsDBNull(pFeature.Value(i)) AndAlso Trim(pFeature.Value(i)) <> "" Then Return Trim(pFeature.Value(i))
        Return prefix & pFeature.OID
    End Function

    ''' <summary>
    ''' Stores a node or link with its name, its type in typeField, the name downstream of it and the
    ''' OID of the subbasin or river it stands for.
    ''' </summary>
    Private Sub StoreElement(ByVal fc As IFeatureClass, ByVal pShape As IGeometry, ByVal typeField As String, _
                             ByVal sName As String, ByVal sType As String, ByVal dsName As String, Optional ByVal srcOID As Object = Nothing)
        Dim pFeature As IFeature = fc.CreateFeature
        pFeature.Shape = pShape
        pFeature.Value(fc.FindField("Name")) = sName
        pFeature.Value(fc.FindField(typeField)) = sType
        pFeature.Value(fc.FindField("DSName")) = dsName
        If Not srcOID Is Nothing Then pFeature.Value(fc.FindField("SrcOID")) = CStr(srcOID)
        pFeature.Store()
    End Sub

End Class
