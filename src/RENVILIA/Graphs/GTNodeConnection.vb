' Builds a distance-threshold graph from a point or polygon feature class: each input feature
' becomes a node, and pairs of nodes within a set distance are joined by edges. Callers fill the
' write-only properties and then call Calculate. Calculate checks the settings and reads every
' feature into a GTGraphData holder. It then streams nodes and edges to two delimited text files
' and to a polyline output feature class. Point input joins points by straight distance. Polygon
' input places each node at a centroid or label point, measures the gap between polygon
' boundaries, and also writes node points and shortest boundary-to-boundary link lines to two
' further feature classes.
Option Strict Off
Option Explicit On

Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry

Namespace RENVILIA.Graphs
''' <summary>
''' Holds the settings for one graph build. Each value is set through a write-only property and read
''' only by Calculate.
''' </summary>
Friend Class GTNodeConnection
    Inherits BTProgressMonitor

    ''' <summary>
    ''' Source of the node features; its shape type, point or polygon, picks which branch Calculate
    ''' runs.
    ''' </summary>
    Private FCI As AOAnalysis.UTFeatureClassInterface
    ''' <summary>
    ''' Receives one polyline per edge, drawn between the two node locations; Calculate requires it
    ''' to be a polyline class.
    ''' </summary>
    Private FCIOut As AOAnalysis.UTFeatureClassInterface
    ''' <summary>
    ''' Used only for polygon input: receives the line between the closest points of the two polygon
    ''' boundaries of each edge.
    ''' </summary>
    Private FCIOutLink As AOAnalysis.UTFeatureClassInterface
    ''' <summary>
    ''' Used only for polygon input: receives one point feature per node at its centroid or label
    ''' point.
    ''' </summary>
    Private FCIOutPoint As AOAnalysis.UTFeatureClassInterface
    ''' <summary>
    ''' Name of the input field whose values become node IDs; Calculate converts them with CInt, so
    ''' they must fit an Integer.
    ''' </summary>
    Private sUIDFld As String = ""
    ''' <summary>
    ''' Optional. Left empty, nodes get weight 0 and the node file and point class carry no weight
    ''' column.
    ''' </summary>
    Private sNodeWeightFld As String = ""
    ''' <summary>
    ''' Paths of the node and edge text files; both are opened with FileMode.Create, so existing
    ''' files are overwritten.
    ''' </summary>
    Private sExportNode As String = ""
    Private sExportEdge As String = ""
    ''' <summary>
    ''' Distance threshold. Calculate refuses zero or negative values, and for polygons it also
    ''' sizes the search buffer.
    ''' </summary>
    Private dDist As Double
    ''' <summary>
    ''' True places polygon nodes at the area centroid, False at the label point, which lies inside
    ''' the polygon even when the centroid does not.
    ''' </summary>
    Private bCentroid As Boolean = True

    Friend WriteOnly Property InputFeatureClassInterface() As AOAnalysis.UTFeatureClassInterface
        Set(ByVal Value As AOAnalysis.UTFeatureClassInterface)
            ' A Nothing value is ignored, so an earlier setting stays rather than being cleared;
            ' the other three feature class setters follow the same rule.
            If Not Value Is Nothing Then
                FCI = Value
            End If
        End Set
    End Property
    Friend WriteOnly Property OutputFeatureClassInterface() As AOAnalysis.UTFeatureClassInterface
        Set(ByVal Value As AOAnalysis.UTFeatureClassInterface)
            If Not Value Is Nothing Then
                FCIOut = Value
            End If
        End Set
    End Property
    Friend WriteOnly Property OutputLinkFeatureClassInterface() As AOAnalysis.UTFeatureClassInterface
        Set(ByVal Value As AOAnalysis.UTFeatureClassInterface)
            If Not Value Is Nothing Then
                FCIOutLink = Value
            End If
        End Set
    End Property
    Friend WriteOnly Property OutputPointFeatureClassInterface() As AOAnalysis.UTFeatureClassInterface
        Set(ByVal Value As AOAnalysis.UTFeatureClassInterface)
            If Not Value Is Nothing Then
                FCIOutPoint = Value
            End If
        End Set
    End Property
    ''' <summary>
    ''' Not checked here; Calculate reports an unknown field name when it runs.
    ''' </summary>
    Friend WriteOnly Property SetInputUIDField() As String
        Set(ByVal Value As String)
            sUIDFld = Value
        End Set
    End Property
    Friend WriteOnly Property SetNodeWeightField() As String
        Set(ByVal Value As String)
            sNodeWeightFld = Value
        End Set
    End Property
    Friend WriteOnly Property SetExportNodeFile() As String
        Set(ByVal Value As String)
            sExportNode = Value
        End Set
    End Property
    Friend WriteOnly Property SetExportEdgeFile() As String
        Set(ByVal Value As String)
            sExportEdge = Value
        End Set
    End Property
    Friend WriteOnly Property ThresholdDistance() As Double
        Set(ByVal Value As Double)
            dDist = Value
        End Set
    End Property
    Friend WriteOnly Property UseCentroidPoint() As Boolean
        Set(ByVal Value As Boolean)
            bCentroid = Value
        End Set
    End Property

    ''' <summary>
    ''' Runs the whole build and returns True on a completed run. It returns False when a setting is
    ''' missing or invalid, when a named field is not found, for unsupported input geometry, or
    ''' after the user cancels.
    ''' </summary>
    Friend Function Calculate() As Boolean

        Dim iField As Integer
        Dim iIDFrom As Integer
        Dim iIDTo As Integer
        Dim iNodeWeight As Integer
        Dim iEdgeUID As Integer
        Dim iEdgeLength As Integer
        Dim iLinkLength As Integer
        Dim iEdgeUIDLink As Integer
        Dim iFromNodeLink As Integer
        Dim iToNodeLink As Integer
        Dim iLengthLink As Integer
        Dim iLinkLengthLink As Integer
        Dim iNodeUIDPnt As Integer
        Dim iNodeXPnt As Integer
        Dim iNodeYPnt As Integer
        Dim iNodeWeightPnt As Integer
        Dim iCnt As Integer
        Dim bWeighted As Boolean

        Dim pFeatureBuff As IFeatureBuffer = Nothing
        Dim pFCursorOut As IFeatureCursor = Nothing
        Dim pFeatureOutPntFeatureBuffer As IFeatureBuffer = Nothing
        Dim pFeatureCentroidCursor As IFeatureCursor = Nothing
        Dim pFeatureNeighbourCursor As IFeatureCursor = Nothing
        Dim pFeature As IFeature = Nothing
        Dim pFeatureNeighbour As IFeature
        Dim dDistance As Double
        Dim i As Integer
        Dim j As Integer
        Dim pFS As ISpatialFilter
        Dim pNode As GTGraphData
        Dim iUIDCode As Integer
        Dim fsNode As System.IO.FileStream = Nothing
        Dim fsEdge As System.IO.FileStream = Nothing
        Dim swNode As System.IO.StreamWriter = Nothing
        Dim swEdge As System.IO.StreamWriter = Nothing

        Try

            Dim pLine As IPolyline
            Dim pPntFrom As IPoint
            Dim pPntTo As IPoint
            Dim pShape As IPolygon4
            Dim pTopoOperator As ITopologicalOperator
            Dim pArea As IArea
            Dim pIPointCentroid As IPoint
            Dim pPolyNeighbour As IPolygon4
            Dim pDist2Nbr As AOAnalysis.VUDistanceToShape
            Dim iNeighbourID As Integer
            Dim iNeighbourIndex As Integer
            Dim bRet As Boolean
            Dim dEdgeLength As Double
            Dim pFM As AOAnalysis.UTFieldManager

            bWeighted = False

            ' Checks run in this order and stop at the first failure; only the missing feature
            ' class cases also set ErrorCode.
            If (FCIOut Is Nothing) OrElse (FCIOut.FeatureClass Is Nothing) Then
                ErrorCode = 1
                MsgLog.AddMessage("The output feature class has not been correctly specified.", SEMessageType.mtError)
                Return False
            End If

            If (FCI Is Nothing) OrElse (FCI.FeatureClass Is Nothing) Then
                ErrorCode = 1
                MsgLog.AddMessage("The input feature class has not been correctly specified.", SEMessageType.mtError)
                Return False
            End If

            If Not FCIOut.FeatureClass.ShapeType = esriGeometryType.esriGeometryPolyline Then
                MsgLog.AddMessage("Output feature class is not a polyline feature class.", SEMessageType.mtError)
                Return False
            End If

            ' A zero threshold could never admit an edge anyway, because edges also need a
            ' distance above zero.
            If dDist <= 0.0# Then
                MsgLog.AddMessage("The distance threshold has not been specified correctly.", SEMessageType.mtError)
                Return False
            End If

            ' Point input never touches the link class, so it is required only when the input
            ' holds polygons.
            If FCI.FeatureClass.ShapeType = esriGeometryType.esriGeometryPolygon Then
                If (FCIOutLink Is Nothing) OrElse (FCIOutLink.FeatureClass Is Nothing) Then
                    ErrorCode = 1
                    MsgLog.AddMessage("The output link feature class has not been correctly specified.", SEMessageType.mtError)
                    Return False
                End If
            End If

            StatusMessage = "Creating graph..."


            ' FindField returns -1 for a name it cannot find.
            iField = FCI.FeatureClass.FindField(sUIDFld)
            If iField = -1 Then
                MsgLog.AddMessage("Input UID field could not be found.", SEMessageType.mtError)
                Return False
            End If
            ' An empty weight field name leaves bWeighted False; that flag then decides the node
            ' file columns, the weight given to AddNode and whether a weight field is written.
            If sNodeWeightFld <> "" Then
                iNodeWeight = FCI.FeatureClass.FindField(sNodeWeightFld)
                If iNodeWeight = -1 Then
                    MsgLog.AddMessage("Input weight field could not be found.", SEMessageType.mtError)
                    Return False
                End If
                bWeighted = True
            End If


            ' The loops below address pNode's nodes both by position (0-based, i and j) and by the
            ' external ID read from sUIDFld.
            pNode = New GTGraphData()

            ' Edge IDs start at 1 and rise by one only when an edge is written, so the IDs in the
            ' feature class and the edge file match one to one.
            iUIDCode = 1
            fsNode = New System.IO.FileStream(sExportNode, IO.FileMode.Create)
            fsEdge = New System.IO.FileStream(sExportEdge, IO.FileMode.Create)
            swNode = New System.IO.StreamWriter(fsNode)
            swEdge = New System.IO.StreamWriter(fsEdge)

            ' The header columns must match the per-node lines written below, which add the weight
            ' only when bWeighted is True.
            If bWeighted = True Then
                swNode.WriteLine("NODEID" & G_DELIMITER & "NODEX" & G_DELIMITER & "NODEY" & G_DELIMITER & "NODEWEIGHT")
            Else
                swNode.WriteLine("NODEID" & G_DELIMITER & "NODEX" & G_DELIMITER & "NODEY")
            End If
            ' Point input: nodes sit at the points themselves and edges are straight
            ' point-to-point distances.
            If FCI.FeatureClass.ShapeType = esriGeometryType.esriGeometryPoint Then
                swEdge.WriteLine("EDGEID" & G_DELIMITER & "NODEIDFROM" & G_DELIMITER & "NODEIDTO" & G_DELIMITER & "EDGELENGTH")

                pFM = New AOAnalysis.UTFieldManager(MsgLog)
                pFM.FeatureClassInterface = FCIOut

                ' FROMNODE and TONODE take the field type of the input UID field, so stored node
                ' IDs keep that type.
                iEdgeUID = pFM.GetFieldIndex("EDGEUID", esriFieldType.esriFieldTypeInteger, "", 30)
                iIDFrom = pFM.GetFieldIndex("FROMNODE", FCI.FeatureClass.Fields.Field(iField).Type, "", 30)
                iIDTo = pFM.GetFieldIndex("TONODE", FCI.FeatureClass.Fields.Field(iField).Type, "", 30)
                iEdgeLength = pFM.GetFieldIndex("LENGTH", esriFieldType.esriFieldTypeDouble, "", 30)
                iEdgeUID = pFM.GetFieldIndex("EDGEUID", esriFieldType.esriFieldTypeInteger, "", 30)
                iIDFrom = pFM.GetFieldIndex("FROMNODE", FCI.FeatureClass.Fields.Field(iField).Type, "", 30)
                iIDTo = pFM.GetFieldIndex("TONODE", FCI.FeatureClass.Fields.Field(iField).Type, "", 30)
                iEdgeLength = pFM.GetFieldIndex("LENGTH", esriFieldType.esriFieldTypeDouble, "", 30)

                ' First pass: reads every point into pNode and writes its line to the node file,
                ' in cursor order.
                pFCursorOut = FCI.GetFeatureCursor(Nothing)
                pFeature = pFCursorOut.NextFeature()

                Do Until pFeature Is Nothing
                    pPntFrom = pFeature.Shape
                    If bWeighted = True Then
                        ' CInt rounds a fractional ID and throws on a null or out-of-range value;
                        ' CDbl likewise throws on a null weight.
                        pNode.AddNode(CInt(pFeature.Value(iField)), pPntFrom.X, pPntFrom.Y, CDbl(pFeature.Value(iNodeWeight)))
                    Else
                        pNode.AddNode(CInt(pFeature.Value(iField)), pPntFrom.X, pPntFrom.Y, 0.0#)
                    End If
                    If bWeighted = True Then
                        swNode.WriteLine(pFeature.Value(iField) & G_DELIMITER & pPntFrom.X & G_DELIMITER & pPntFrom.Y & G_DELIMITER & pFeature.Value(iNodeWeight))
                    Else
                        swNode.WriteLine(pFeature.Value(iField) & G_DELIMITER & pPntFrom.X & G_DELIMITER & pPntFrom.Y)
                    End If
                    pFeature = pFCursorOut.NextFeature()
                Loop
                ReleaseCOMObject(pFCursorOut)

                ' DoEvents lets the interface process a pending cancel request before the global
                ' flag is tested.
                System.Windows.Forms.Application.DoEvents()

                If G_CANCEL_ALL_PROCESSING Then
                    Return False
                End If

                ' The node file is complete once all features are read, so it is closed here;
                ' setting the references to Nothing keeps Finally from closing it again.
                swNode.Close()
                fsNode.Close()
                swNode = Nothing
                fsNode = Nothing


                ' Insert(True) returns a buffered insert cursor whose rows may stay in memory
                ' until Flush, hence the flush every 100 inserts and once after the loop.
                pFCursorOut = FCIOut.FeatureClass.Insert(True)
                pFeatureBuff = FCIOut.FeatureClass.CreateFeatureBuffer()

                iCnt = 0
                ' Each unordered pair is tested once, with j always after i, so every edge runs
                ' from the earlier-read node to the later one. With n nodes that is n(n-1)/2
                ' tests, e.g. 1000 nodes give 499500; fewer than two nodes skip the loop.
                For i = 0 To pNode.NodeCnt - 2
                    ' Progress is the share of outer rows started: with 200 nodes, i = 50 reports
                    ' Int(5000 / 200) = 25.
                    InformProgress(CInt(Int(i * 100 / pNode.NodeCnt)))
                    For j = i + 1 To pNode.NodeCnt - 1
                        dDistance = AOAnalysis.ModVectorTools.DistanceBetweenCoords(pNode.NodeX(i), pNode.NodeY(i), pNode.NodeX(j), pNode.NodeY(j))
                        ' Zero distance leaves coincident points unjoined; the threshold is
                        ' inclusive, so a pair exactly dDist apart is joined.
                        If (dDistance > 0.0#) AndAlso (dDistance <= dDist) Then
                            pNode.AddEdge(iUIDCode, pNode.NodeEID(i), pNode.NodeEID(j), dDistance, True, False)

                            ' New point and line objects are made for each edge before being set
                            ' on the shared feature buffer.
                            pPntFrom = New PointClass
                            pPntTo = New PointClass
                            pLine = New PolylineClass
                            pPntFrom.PutCoords(pNode.NodeX(i), pNode.NodeY(i))
                            pPntTo.PutCoords(pNode.NodeX(j), pNode.NodeY(j))
                            pLine.FromPoint = pPntFrom
                            pLine.ToPoint = pPntTo
                            pFeatureBuff.Shape = pLine
                            pFeatureBuff.Value(iEdgeUID) = iUIDCode
                            pFeatureBuff.Value(iIDFrom) = pNode.NodeEID(i)
                            pFeatureBuff.Value(iIDTo) = pNode.NodeEID(j)
                            pFeatureBuff.Value(iEdgeLength) = dDistance
                            pFCursorOut.InsertFeature(pFeatureBuff)

                            iCnt = iCnt + 1
                            ' iCnt counts inserts since the last flush and returns to 0 after each
                            ' one.
                            If iCnt = 100 Then
                                pFCursorOut.Flush()
                                iCnt = 0
                            End If

                            ' Each edge-file line carries the same ID, node IDs and length as the
                            ' inserted feature.
                            swEdge.WriteLine(iUIDCode & G_DELIMITER & pNode.NodeEID(i) & G_DELIMITER & pNode.NodeEID(j) & _
                                             G_DELIMITER & dDistance)
                            iUIDCode = iUIDCode + 1

                        End If
                    Next j

                    ' Cancellation is tested once per outer row, so the current row's inner loop
                    ' always finishes first.
                    System.Windows.Forms.Application.DoEvents()

                    If G_CANCEL_ALL_PROCESSING Then
                        Return False
                    End If
                Next i
                ' Writes the final batch of fewer than 100 rows that the periodic flush has not
                ' reached.
                pFCursorOut.Flush()

                ReleaseCOMObject(pFeatureBuff)
                ReleaseCOMObject(pFCursorOut)
                swEdge.Close()
                fsEdge.Close()
                swEdge = Nothing
                fsEdge = Nothing

            ElseIf FCI.FeatureClass.ShapeType = esriGeometryType.esriGeometryPolygon Then

                ' Polygon edges carry two lengths: EDGELENGTH between the two node points, and
                ' LINKLENGTH, the boundary gap that decided the edge.
                swEdge.WriteLine("EDGEID" & G_DELIMITER & "NODEIDFROM" & G_DELIMITER & "NODEIDTO" & G_DELIMITER & _
                                  "EDGELENGTH" & G_DELIMITER & "LINKLENGTH")

                pFM = New AOAnalysis.UTFieldManager(MsgLog)
                pFM.FeatureClassInterface = FCIOut

                ' Same edge schema as the point case plus LINKLENGTH.
                iEdgeUID = pFM.GetFieldIndex("EDGEUID", esriFieldType.esriFieldTypeInteger, "", 30)
                iIDFrom = pFM.GetFieldIndex("FROMNODE", FCI.FeatureClass.Fields.Field(iField).Type, "", 30)
                iIDTo = pFM.GetFieldIndex("TONODE", FCI.FeatureClass.Fields.Field(iField).Type, "", 30)
                iEdgeLength = pFM.GetFieldIndex("LENGTH", esriFieldType.esriFieldTypeDouble, "", 30)
                iLinkLength = pFM.GetFieldIndex("LINKLENGTH", esriFieldType.esriFieldTypeDouble, "", 30)
                iEdgeUID = pFM.GetFieldIndex("EDGEUID", esriFieldType.esriFieldTypeInteger, "", 30)
                iIDFrom = pFM.GetFieldIndex("FROMNODE", FCI.FeatureClass.Fields.Field(iField).Type, "", 30)
                iIDTo = pFM.GetFieldIndex("TONODE", FCI.FeatureClass.Fields.Field(iField).Type, "", 30)
                iEdgeLength = pFM.GetFieldIndex("LENGTH", esriFieldType.esriFieldTypeDouble, "", 30)
                iLinkLength = pFM.GetFieldIndex("LINKLENGTH", esriFieldType.esriFieldTypeDouble, "", 30)

                ' A new field manager is made for each output class; the link class gets the same
                ' five fields as the edge class, so rows of the two classes correspond by EDGEUID.
                pFM = New AOAnalysis.UTFieldManager(MsgLog)
                pFM.FeatureClassInterface = FCIOutLink


                iEdgeUIDLink = pFM.GetFieldIndex("EDGEUID", esriFieldType.esriFieldTypeInteger, "", 30)
                iFromNodeLink = pFM.GetFieldIndex("FROMNODE", FCI.FeatureClass.Fields.Field(iField).Type, "", 30)
                iToNodeLink = pFM.GetFieldIndex("TONODE", FCI.FeatureClass.Fields.Field(iField).Type, "", 30)
                iLengthLink = pFM.GetFieldIndex("LENGTH", esriFieldType.esriFieldTypeDouble, "", 30)
                iLinkLengthLink = pFM.GetFieldIndex("LINKLENGTH", esriFieldType.esriFieldTypeDouble, "", 30)
                iEdgeUIDLink = pFM.GetFieldIndex("EDGEUID", esriFieldType.esriFieldTypeInteger, "", 30)
                iFromNodeLink = pFM.GetFieldIndex("FROMNODE", FCI.FeatureClass.Fields.Field(iField).Type, "", 30)
                iToNodeLink = pFM.GetFieldIndex("TONODE", FCI.FeatureClass.Fields.Field(iField).Type, "", 30)
                iLengthLink = pFM.GetFieldIndex("LENGTH", esriFieldType.esriFieldTypeDouble, "", 30)
                iLinkLengthLink = pFM.GetFieldIndex("LINKLENGTH", esriFieldType.esriFieldTypeDouble, "", 30)

                ' The point class receives node ID and coordinates and, only when weighted, the
                ' weight.
                pFM = New AOAnalysis.UTFieldManager(MsgLog)
                pFM.FeatureClassInterface = FCIOutPoint


                iNodeUIDPnt = pFM.GetFieldIndex("NODEUID", esriFieldType.esriFieldTypeInteger, "", 30)
                iNodeXPnt = pFM.GetFieldIndex("NODEX", esriFieldType.esriFieldTypeDouble, "", 30)
                iNodeYPnt = pFM.GetFieldIndex("NODEY", esriFieldType.esriFieldTypeDouble, "", 30)
                If bWeighted = True Then
                    iNodeWeightPnt = pFM.GetFieldIndex("NODEWEIGHT", esriFieldType.esriFieldTypeDouble, "", 30)
                End If
                iNodeUIDPnt = pFM.GetFieldIndex("NODEUID", esriFieldType.esriFieldTypeInteger, "", 30)
                iNodeXPnt = pFM.GetFieldIndex("NODEX", esriFieldType.esriFieldTypeDouble, "", 30)
                iNodeYPnt = pFM.GetFieldIndex("NODEY", esriFieldType.esriFieldTypeDouble, "", 30)
                If bWeighted = True Then
                    iNodeWeightPnt = pFM.GetFieldIndex("NODEWEIGHT", esriFieldType.esriFieldTypeDouble, "", 30)
                End If

                pFCursorOut = FCI.GetFeatureCursor(Nothing)
                pFeature = pFCursorOut.NextFeature()

                Dim iFeatureCount As Integer
                ' The polygon array is sized from the feature count before reading, and each
                ' polygon is stored at the same position as its node in pNode, which the edge pass
                ' relies on.
                iFeatureCount = FCI.FeatureCount
                ' One point object serves every node; each centroid or label point query
                ' overwrites its coordinates, which are read out straight after.
                pIPointCentroid = New PointClass

                pFeatureCentroidCursor = FCIOutPoint.FeatureClass.Insert(True)
                pFeatureOutPntFeatureBuffer = FCIOutPoint.FeatureClass.CreateFeatureBuffer()

                Dim pPoly4() As IPolygon4
                ReDim pPoly4(iFeatureCount - 1)
                i = 0
                Do Until pFeature Is Nothing

                    ' ShapeCopy gives a separate geometry to keep for the edge pass, and
                    ' SimplifyPreserveFromTo makes it topologically correct for buffering and
                    ' distance work.
                    pPoly4(i) = pFeature.ShapeCopy
                    pPoly4(i).SimplifyPreserveFromTo()

                    pArea = pFeature.Shape
                    If bCentroid = True Then
                        pArea.QueryCentroid(pIPointCentroid)
                    Else
                        pArea.QueryLabelPoint(pIPointCentroid)
                    End If

                    If bWeighted = True Then
                        pNode.AddNode(CInt(pFeature.Value(iField)), pIPointCentroid.X, pIPointCentroid.Y, CDbl(pFeature.Value(iNodeWeight)))
                    Else
                        pNode.AddNode(CInt(pFeature.Value(iField)), pIPointCentroid.X, pIPointCentroid.Y, 0.0#)
                    End If
                    If bWeighted = True Then
                        swNode.WriteLine(pFeature.Value(iField) & G_DELIMITER & pIPointCentroid.X & G_DELIMITER & pIPointCentroid.Y & _
                                       G_DELIMITER & pFeature.Value(iNodeWeight))
                    Else
                        swNode.WriteLine(pFeature.Value(iField) & G_DELIMITER & pIPointCentroid.X & G_DELIMITER & pIPointCentroid.Y)
                    End If

                    ' The point feature records the same ID, coordinates and weight as the node
                    ' file line just written.
                    pFeatureOutPntFeatureBuffer.Shape = pIPointCentroid
                    pFeatureOutPntFeatureBuffer.Value(iNodeUIDPnt) = pFeature.Value(iField)
                    pFeatureOutPntFeatureBuffer.Value(iNodeXPnt) = pIPointCentroid.X
                    pFeatureOutPntFeatureBuffer.Value(iNodeYPnt) = pIPointCentroid.Y
                    If bWeighted = True Then
                        pFeatureOutPntFeatureBuffer.Value(iNodeWeightPnt) = pFeature.Value(iNodeWeight)
                    End If
                    pFeatureCentroidCursor.InsertFeature(pFeatureOutPntFeatureBuffer)

                    ' iCnt starts at 0 from its declaration here and is reset before the edge
                    ' pass.
                    iCnt = iCnt + 1
                    If iCnt = 100 Then
                        pFeatureCentroidCursor.Flush()
                        iCnt = 0
                    End If

                    ' i is the position shared by pPoly4 and pNode for the current feature.
                    pFeature = pFCursorOut.NextFeature
                    i = i + 1
                Loop

                pFeatureCentroidCursor.Flush()
                ReleaseCOMObject(pFeatureOutPntFeatureBuffer)
                ReleaseCOMObject(pFeatureCentroidCursor)
                ReleaseCOMObject(pFCursorOut)

                System.Windows.Forms.Application.DoEvents()

                If G_CANCEL_ALL_PROCESSING Then
                    Return False
                End If

                swNode.Close()
                fsNode.Close()
                swNode = Nothing
                fsNode = Nothing


                ' Edge pass: two buffered insert cursors stay open together, one for node-to-node
                ' edges and one for boundary links; pFeatureCentroidCursor and its buffer are
                ' reused for the link class.
                pFCursorOut = FCIOut.FeatureClass.Insert(True)
                pFeatureBuff = FCIOut.FeatureClass.CreateFeatureBuffer()

                pFeatureCentroidCursor = FCIOutLink.FeatureClass.Insert(True)
                pFeatureOutPntFeatureBuffer = FCIOutLink.FeatureClass.CreateFeatureBuffer()

                iCnt = 0
                ' For each polygon, candidates are found by intersecting its buffer of width
                ' dDist; this is a coarse filter, and the exact boundary gap then decides the
                ' edge.
                For i = 0 To pPoly4.GetUpperBound(0)
                    ' With 40 polygons, i = 10 reports Int(1000 / 40) = 25 percent.
                    InformProgress(CInt(Int(i * 100 / pPoly4.Length)))
                    pTopoOperator = pPoly4(i)
                    pShape = pTopoOperator.Buffer(dDist)
                    pFS = New SpatialFilter
                    pFS.SpatialRel = esriSpatialRelEnum.esriSpatialRelIntersects
                    pFS.Geometry = pShape
                    pDist2Nbr = New AOAnalysis.VUDistanceToShape
                    ' The distance helper is loaded with polygon i once and then measured against
                    ' each candidate.
                    pDist2Nbr.AddPolygon2(pPoly4(i), True)
                    ' Recycling is off, so each neighbour returned is a separate feature object.
                    pFeatureNeighbourCursor = FCI.FeatureClass.Search(pFS, False)
                    pFeatureNeighbour = pFeatureNeighbourCursor.NextFeature()
                    Do Until pFeatureNeighbour Is Nothing
                        iNeighbourID = CInt(pFeatureNeighbour.Value(iField))
                        ' The candidate's position in pNode gives its node coordinates below; it
                        ' is looked up before the self test, which compares external IDs.
                        iNeighbourIndex = pNode.GetInternalNodeID(iNeighbourID)
                        ' The search also returns polygon i itself, since it lies inside its own
                        ' buffer; an equal ID skips it.
                        If Not iNeighbourID = pNode.NodeEID(i) Then
                            pPolyNeighbour = pFeatureNeighbour.Shape
                            pPolyNeighbour.SimplifyPreserveFromTo()

                            ' Shortest gap between the two boundaries; the helper also keeps the
                            ' two closest points, read later for the link line.
                            dDistance = pDist2Nbr.QueryClosestDistanceFromPoly(pPolyNeighbour, True)

                            ' Touching or overlapping polygons give 0 and are not joined, and the
                            ' threshold is inclusive. Every pair in range is reached twice, once
                            ' from each polygon.
                            If (dDistance > 0.0#) AndAlso (dDistance <= dDist) Then
                                ' Features and file lines are written, and iUIDCode advances, only
                                ' when AddEdge returns True.
                                bRet = pNode.AddEdge(iUIDCode, pNode.NodeEID(i), iNeighbourID, dDistance, True, False)

                                If bRet = True Then
                                    pPntFrom = New PointClass
                                    pPntTo = New PointClass
                                    pLine = New PolylineClass
                                    pPntFrom.PutCoords(pNode.NodeX(i), pNode.NodeY(i))
                                    pPntTo.PutCoords(pNode.NodeX(iNeighbourIndex), pNode.NodeY(iNeighbourIndex))
                                    pLine.FromPoint = pPntFrom
                                    pLine.ToPoint = pPntTo

                                    ' EDGELENGTH is measured between the two node points, while
                                    ' dDistance, stored as LINKLENGTH, is the boundary gap and so
                                    ' can differ greatly from it.
                                    dEdgeLength = AOAnalysis.ModVectorTools.DistanceBetweenCoords(pNode.NodeX(i), pNode.NodeY(i), _
                                                                        pNode.NodeX(iNeighbourIndex), _
                                                                        pNode.NodeY(iNeighbourIndex))

                                    pFeatureBuff.Shape = pLine
                                    pFeatureBuff.Value(iEdgeUID) = iUIDCode
                                    ' 06042006 Now the link is directed!
                                    pFeatureBuff.Value(iIDFrom) = pNode.NodeEID(i)
                                    ' The to-node ID is read by position from iNeighbourIndex, so
                                    ' it must resolve to the same node as iNeighbourID passed to
                                    ' AddEdge.
                                    pFeatureBuff.Value(iIDTo) = pNode.NodeEID(iNeighbourIndex)
                                    pFeatureBuff.Value(iEdgeLength) = dEdgeLength
                                    pFeatureBuff.Value(iLinkLength) = dDistance
                                    pFCursorOut.InsertFeature(pFeatureBuff)

                                    swEdge.WriteLine(iUIDCode & G_DELIMITER & pNode.NodeEID(i) & G_DELIMITER & pNode.NodeEID(iNeighbourIndex) & _
                                                     G_DELIMITER & dEdgeLength & G_DELIMITER & dDistance)

                                    ' Add link coordinates to link file
                                    pPntFrom = New PointClass
                                    pPntTo = New PointClass
                                    pLine = New PolylineClass
                                    ' The link line runs from the closest point on polygon i to
                                    ' the closest point on the neighbour, as kept by the helper's
                                    ' last query.
                                    pPntFrom.PutCoords(pDist2Nbr.ClosestFromPointX, pDist2Nbr.ClosestFromPointY)
                                    pPntTo.PutCoords(pDist2Nbr.ClosestToPointX, pDist2Nbr.ClosestToPointY)
                                    pLine.FromPoint = pPntFrom
                                    pLine.ToPoint = pPntTo
                                    pFeatureOutPntFeatureBuffer.Shape = pLine
                                    ' The link row repeats the edge row's EDGEUID, node IDs and
                                    ' both lengths, so the two classes join on EDGEUID.
                                    pFeatureOutPntFeatureBuffer.Value(iEdgeUIDLink) = iUIDCode
                                    pFeatureOutPntFeatureBuffer.Value(iFromNodeLink) = pNode.NodeEID(i)
                                    pFeatureOutPntFeatureBuffer.Value(iToNodeLink) = pNode.NodeEID(iNeighbourIndex)
                                    pFeatureOutPntFeatureBuffer.Value(iLengthLink) = dEdgeLength
                                    pFeatureOutPntFeatureBuffer.Value(iLinkLengthLink) = dDistance
                                    pFeatureCentroidCursor.InsertFeature(pFeatureOutPntFeatureBuffer)

                                    iCnt = iCnt + 1
                                    ' Both cursors flush together, keeping the edge and link
                                    ' classes in step.
                                    If iCnt = 100 Then
                                        pFCursorOut.Flush()
                                        pFeatureCentroidCursor.Flush()
                                        iCnt = 0
                                    End If

                                    iUIDCode = iUIDCode + 1
                                End If
                            End If
                        End If


                        pFeatureNeighbour = pFeatureNeighbourCursor.NextFeature()

                        ' Here cancellation is tested after every candidate, not only once per
                        ' polygon.
                        System.Windows.Forms.Application.DoEvents()

                        If G_CANCEL_ALL_PROCESSING Then
                            Return False
                        End If
                    Loop
                    ' Each polygon opens a fresh search cursor, so it is released before the next
                    ' one.
                    ReleaseCOMObject(pFeatureNeighbourCursor)
                Next i
                ' Writes the last partial batch of both classes.
                pFCursorOut.Flush()
                pFeatureCentroidCursor.Flush()

                ReleaseCOMObject(pFeatureBuff)
                ReleaseCOMObject(pFCursorOut)
                ReleaseCOMObject(pFeatureOutPntFeatureBuffer)
                ReleaseCOMObject(pFeatureCentroidCursor)

                swEdge.Close()
                fsEdge.Close()
                swEdge = Nothing
                fsEdge = Nothing

            Else
                ' Any other input shape type, such as lines, ends the run here.
                MsgLog.AddMessage("Only point and polygon feature data types are supported as node datasets.", SEMessageType.mtError)
                Return False
            End If

            ' Messages collected in pNode's own log are copied into this object's log, but only
            ' after a completed run; early returns skip this.
            For i = 0 To pNode.MsgLog.MessageCount - 1
                MsgLog.AddMessage(pNode.MsgLog.MessageText(i), pNode.MsgLog.MessageType(i))
            Next i

        Catch ex As Exception

            ' G_ERROR marks the failure globally. In debug mode the error is shown and the method
            ' goes on to return True after Finally; otherwise it is rethrown to the caller after
            ' Finally runs.
            G_ERROR = True
            If G_DEBUG Then
                ShowErrorMessage(ex)
            Else
                Throw
            End If

        Finally

            ' Runs on every exit, including the early Return False paths. It closes the node and
            ' edge files still open, releases the cursors and clears the progress display.
            If Not swNode Is Nothing Then swNode.Close()
            If Not fsNode Is Nothing Then fsNode.Close()
            If Not swEdge Is Nothing Then swEdge.Close()
            If Not fsEdge Is Nothing Then fsEdge.Close()
            ReleaseCOMObject(pFeature)
            ReleaseCOMObject(pFeatureBuff)
            ReleaseCOMObject(pFCursorOut)
            ' Clearing the status text and progress leaves the monitor idle for the next run.
            StatusMessage = ""
            InformProgress(0)

        End Try

        Return True

    End Function
End Class
End Namespace
