' Computes single-source shortest-path costs over a graph with Dijkstra's algorithm and rebuilds
' the path to a requested target, optionally saving it as point and line features. GraphData must
' be assigned before either InitializeNetwork or Calculate is called. Both call CalculateNetwork
' lazily, which fills Cost, PNID, Reached and bProcessed once per instance, indexed by internal
' node position. Calculate then walks the predecessor array back from the target to the source and
' reverses it into PathNodes and PathXY, which the optional feature-class writers consume.
Option Strict Off
Option Explicit On

Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Catalog
Imports ESRI.ArcGIS.CatalogUI
Imports ESRI.ArcGIS.DataSourcesFile
Imports ESRI.ArcGIS.DataSourcesGDB
Imports ESRI.ArcGIS.DataSourcesOleDB
Imports ESRI.ArcGIS.DataSourcesRaster
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.NetworkAnalyst
Imports ESRI.ArcGIS.SpatialAnalyst
Imports ESRI.ArcGIS.Version
Imports GardaTia.RENVILIA.AOAnalysis

Namespace RENVILIA.Graphs
    ''' <summary>
    ''' A functional distance processor that utilizes a graph-theoretic calculation of distance.
    ''' </summary>
    ''' <remarks></remarks>
    Friend Class GTFDCoreProcessor
        Inherits BTProgressMonitor

        ''' <summary>
        ''' Graph holding node coordinates, external IDs, edge weights and per-node edge ranges
        ''' (LUTEdgesF to LUTEdgesT); every calculation reads it directly.
        ''' </summary>
        Private GD As GTGraphData
        ''' <summary>
        ''' Matched against GD.NodeEID in CalculateNetwork to find SNID; a value with no match
        ''' aborts the cost pass.
        ''' </summary>
        Private SNEID As Integer 'Source node external ID
        Private SNID As Integer    'Source node internal ID
        ''' <summary>
        ''' Set only when the Dijkstra loop drains its queue; once True, later calls reuse the
        ''' arrays even if GD has changed since.
        ''' </summary>
        Private bCalculatedCosts As Boolean = False 'flag that cost array has been calculated
        ''' <summary>
        ''' Cost, PNID, bProcessed and Reached share the internal node index range 0 to NodeCnt-1;
        ''' Cost and PNID mean something only where Reached is True.
        ''' </summary>
        Private Cost() As Double
        Private PNID() As Integer   'Array with node ID of previous node on shortest path
        Private bProcessed() As Boolean
        ''' <summary>
        ''' Reached marks nodes ever put in the queue; bProcessed marks nodes whose cost is final.
        ''' </summary>
        Private Reached() As Boolean

        ''' <summary>
        ''' PathNodes hold external node IDs ordered from source to target; PathXY rows follow the
        ''' same order.
        ''' </summary>
        Friend PathNodes() As Integer
        Friend PathCost As Double
        Friend PathXY(,) As Double  'PathX/Y with 0=path node, 1=X or Y


        Private FCIOP As UTFeatureClassInterface = Nothing 'Output Path Feature Class Interface
        Private FCIOL As UTFeatureClassInterface = Nothing 'Output Path as Line Feature Class Interface

        ''' <summary>
        ''' Assigning Nothing is ignored, so an earlier output target stays in place.
        ''' </summary>
        Friend WriteOnly Property OutputLineFeatureClassInterface() As UTFeatureClassInterface
            Set(ByVal Value As UTFeatureClassInterface)
                If Value Is Nothing = False Then
                    FCIOL = Value
                End If
            End Set
        End Property

        Friend WriteOnly Property GraphData() As GTGraphData
            Set(ByVal Value As GTGraphData)
                GD = Value
            End Set
        End Property

        ''' <summary>
        ''' Returns True if costs exist or were just computed; cancellation exits with the default
        ''' False, and a debug-mode exception returns Nothing, which also reads as False.
        ''' </summary>
        Friend Function InitializeNetwork() As Boolean
            Try
                'check network costs have been calculated, calculate if not
                If bCalculatedCosts = False Then
                    CalculateNetwork()
                    If G_CANCEL_ALL_PROCESSING Then Exit Function

                    If bCalculatedCosts = False Then
                        'i.e. Dijkstra's algorithm terminated erroneously
                        MsgLog.AddMessage("A problem was encountered during the execution of the Dijkstra algorithm. The network could not be evaluated. Please check the input data and parameters.", SEMessageType.mtError)
                        Return False
                    End If
                End If
                Return True

            Catch ex As Exception
                G_ERROR = True
                If G_DEBUG Then
                    ShowErrorMessage(ex)
                Else
                    Throw
                End If
                Return Nothing
            End Try
        End Function

        ''' <summary>
        ''' TargetNodeID is an external ID; returns False if it is not found, the cost pass fails,
        ''' or no path reaches it.
        ''' </summary>
        Friend Function Calculate(ByVal TargetNodeID As Integer) As Boolean

            'Perform shortest path analysis using Dijkstra's method
            Dim aryNID() As Integer
            Dim pFCursor As IFeatureCursor = Nothing
            Dim pFBuffer As IFeatureBuffer = Nothing
            Dim FMgr As UTFieldManager
            Dim fnid As Integer
            Dim forder As Integer
            Dim NodeCnt As Integer
            Dim TNID As Integer = Integer.MinValue 'Target node internal ID
            Try
                ' Outputs are reset first so a failed call leaves a single empty entry and zero
                ' cost rather than the previous path.
                Me.PathCost = 0
                ReDim Me.PathNodes(0)
                ReDim Me.PathXY(0, 1)

                ' Linear search over all nodes; the first node with a matching external ID is
                ' used.
                For i As Integer = 0 To GD.NodeCnt - 1
                    If GD.NodeEID(i) = TargetNodeID Then
                        TNID = i
                        Exit For
                    End If
                Next

                If TNID = Integer.MinValue Then
                    MsgLog.AddMessage("Unable to find target node among network nodes. Cannot calculate path.", SEMessageType.mtError)
                    Return False
                End If

                'check network costs have been calculated, calculate if not
                If bCalculatedCosts = False Then
                    CalculateNetwork()
                    If G_CANCEL_ALL_PROCESSING Then Exit Function

                    If bCalculatedCosts = False Then
                        'i.e. Dijkstra's algorithm terminated erroneously
                        MsgLog.AddMessage("A problem was encountered during the execution of the Dijkstra algorithm. The network could not be evaluated. Please check the input data and parameters.", SEMessageType.mtError)
                        Return False
                    End If
                End If


                'Check for path - TargetNode not reached if the
                'distance between Target and single source is infinity.
                If Reached(TNID) = False Then
                    ' The source is marked settled right after its own edges are relaxed, so a
                    ' target equal to the source is reported unreachable unless the source has an
                    ' edge to itself.
                    MsgLog.AddMessage("There is no path connecting the specified source and target nodes in this network.", SEMessageType.mtWarning)
                    Return False
                End If

                ' Holds internal IDs from target back to source, grown in steps of 100 as
                ' predecessors are followed.
                ReDim aryNID(100)

                NodeCnt = 0
                aryNID(NodeCnt) = TNID
                Me.PathCost = Cost(TNID)
                NodeCnt = NodeCnt + 1
                ' Appends the predecessor before testing, so the source is the last entry.
                ' Example: target 7, PNID(7)=4, PNID(4)=2, source 2 gives aryNID 7,4,2 and NodeCnt
                ' 3.
                Do
                    If NodeCnt > aryNID.GetUpperBound(0) Then
                        ReDim Preserve aryNID(aryNID.GetUpperBound(0) + 100)
                    End If
                    aryNID(NodeCnt) = PNID(TNID)
                    TNID = aryNID(NodeCnt)
                    NodeCnt = NodeCnt + 1
                Loop Until TNID = Me.SNID

                ' Reading aryNID from NodeCnt-1 down to 0 reverses it, so in the example PathNodes
                ' hold the external IDs of nodes 2, 4, 7.
                ReDim Me.PathNodes(NodeCnt - 1)
                ReDim Me.PathXY(NodeCnt - 1, 1)
                For i As Integer = 0 To NodeCnt - 1
                    Me.PathNodes(i) = GD.NodeEID(aryNID(NodeCnt - i - 1))
                    Me.PathXY(i, 0) = GD.NodeX(aryNID(NodeCnt - i - 1))
                    Me.PathXY(i, 1) = GD.NodeY(aryNID(NodeCnt - i - 1))
                Next

                ' One point feature per path node, with NODEID as its external ID and NODEORDER
                ' counting from 1 at the source.
                If FCIOP Is Nothing = False AndAlso FCIOP.FeatureClass Is Nothing = False Then
                    'write results to graphic nodes

                    'Set-up Field Manager
                    FMgr = New UTFieldManager(Me.MsgLog)
                    FMgr.FeatureClassInterface = FCIOP

                    fnid = FMgr.GetFieldIndex("NODEID", esriFieldType.esriFieldTypeInteger, "", 30)
                    forder = FMgr.GetFieldIndex("NODEORDER", esriFieldType.esriFieldTypeInteger, "", 30)


                    fnid = FMgr.GetFieldIndex("NODEID", esriFieldType.esriFieldTypeInteger, "", 30)
                    forder = FMgr.GetFieldIndex("NODEORDER", esriFieldType.esriFieldTypeInteger, "", 30)


                    ' Edit session and load-only mode wrap the inserts and are closed in reverse
                    ' order after the flush.
                    FCIOP.StartEditing()
                    FCIOP.StartLoadOnlyMode()

                    ' Insert(True) gives a buffered insert cursor, so Flush is needed to commit
                    ' the rows before the cursor is released.
                    pFCursor = FCIOP.FeatureClass.Insert(True)
                    pFBuffer = FCIOP.FeatureClass.CreateFeatureBuffer

                    Dim pPoint As IPoint
                    Dim i As Integer
                    ' The single feature buffer is reused, with its shape and values overwritten
                    ' before each insert.
                    For i = 0 To PathNodes.GetUpperBound(0)
                        pPoint = New Point
                        pPoint.PutCoords(PathXY(i, 0), PathXY(i, 1))
                        pFBuffer.Shape = pPoint

                        'Set-up other attributes
                        pFBuffer.Value(fnid) = PathNodes(i)
                        pFBuffer.Value(forder) = i + 1
                        pFCursor.InsertFeature(pFBuffer)
                    Next

                    pFCursor.Flush()
                    FMgr = Nothing
                    ReleaseCOMObject(pFBuffer)
                    ReleaseCOMObject(pFCursor)

                    FCIOP.StopLoadOnlyMode()
                    FCIOP.StopEditing()

                End If

                'Also write out line segment
                If FCIOL Is Nothing = False AndAlso FCIOL.FeatureClass Is Nothing = False Then
                    ' Line output needs no field setup; only geometry is written.
                    FCIOL.StartEditing()
                    FCIOL.StartLoadOnlyMode()

                    pFCursor = FCIOL.FeatureClass.Insert(True)
                    pFBuffer = FCIOL.FeatureClass.CreateFeatureBuffer

                    Dim pPolyline As IPolyline
                    Dim pFromPoint, pToPoint As IPoint
                    Dim i As Integer
                    ' One two-point polyline per pair of consecutive path nodes, so N nodes give
                    ' N-1 segments and a one-node path writes none.
                    For i = 0 To PathNodes.GetUpperBound(0) - 1
                        pPolyline = New Polyline
                        pFromPoint = New Point
                        pFromPoint.PutCoords(PathXY(i, 0), PathXY(i, 1))
                        pPolyline.FromPoint = pFromPoint
                        pToPoint = New Point
                        pToPoint.PutCoords(PathXY(i + 1, 0), PathXY(i + 1, 1))
                        pPolyline.ToPoint = pToPoint
                        pFBuffer.Shape = pPolyline

                        pFCursor.InsertFeature(pFBuffer)
                    Next

                    pFCursor.Flush()
                    ReleaseCOMObject(pFBuffer)
                    ReleaseCOMObject(pFCursor)

                    FCIOL.StopLoadOnlyMode()
                    FCIOL.StopEditing()

                End If


            Catch ex As Exception
                G_ERROR = True
                If G_DEBUG Then
                    ShowErrorMessage(ex)
                Else
                    Throw
                End If
                Return False
            Finally
                ' Runs on both success and error paths, releasing whichever cursor and buffer were
                ' last assigned.
                ReleaseCOMObject(pFBuffer)
                ReleaseCOMObject(pFCursor)
            End Try
            Return True
        End Function

        ''' <summary>
        ''' Sets bCalculatedCosts only after the loop ends with an empty queue; any early exit
        ''' leaves it False so callers report failure or recompute.
        ''' </summary>
        Private Sub CalculateNetwork()
            Dim pUOStack As New UTUIDOrderedStackTracker2
            Dim CurrentNodeID As Integer
            Dim Cost_s_u As Double
            Dim EdgeNodeID As Integer
            Try
                ' Fresh arrays start with every node unreached, unprocessed and at cost 0.
                ReDim Me.Cost(GD.NodeCnt - 1)           'single source(s) cost
                ReDim Me.PNID(GD.NodeCnt - 1)        'previous node ID on shortest path
                ReDim Me.bProcessed(GD.NodeCnt - 1)
                ReDim Me.Reached(GD.NodeCnt - 1)        'true if node has been reached

                'Get the source node ID
                Me.SNID = Integer.MinValue
                ' Finds the internal index of the source's external ID; a miss exits before any
                ' costs are computed.
                For CurrentNodeID = 0 To GD.NodeCnt - 1
                    If GD.NodeEID(CurrentNodeID) = Me.SNEID Then
                        Me.SNID = CurrentNodeID
                        Exit For
                    End If
                Next
                If Me.SNID = Integer.MinValue Then
                    MsgLog.AddMessage("Unable to find source node among network nodes. Cannot calculate path.", SEMessageType.mtError)
                    Exit Sub
                End If

                'Step: initialize node u = Source and Cost (s,u) = 0
                CurrentNodeID = Me.SNID
                ' The source's cost is carried in Cost_s_u; Cost(SNID) stays at its initial 0.
                Cost_s_u = 0

                'set status
                Me.StatusMessage = "Computing network..."

                'Step: repeat until queue is empty
                Dim iCnt As Integer
                Do
                    ' Progress counts settled nodes against all nodes, so it stays below 100 when
                    ' some nodes cannot be reached.
                    InformProgress(Int((iCnt * 100) / GD.NodeCnt))

                    'Step: relax edges
                    For EdgeNodeID = GD.LUTEdgesF(CurrentNodeID) To GD.LUTEdgesT(CurrentNodeID)
                        'Step: relax edge
                        Dim v As Integer = GD.EdgeNIDT(EdgeNodeID)    'destination node ID of edge
                        ' Settled nodes are skipped so each node's cost is fixed once. Example: u
                        ' at cost 5, edge weight 3, Cost(v)=10 gives Cost(v)=8 and PNID(v)=u.
                        If Me.bProcessed(v) = False Then    'i.e. v not in S
                            If Me.Reached(v) = True Then    'i.e. v is in Q
                                If Cost_s_u + GD.EdgeWeight(EdgeNodeID) < Me.Cost(v) Then
                                    Me.Cost(v) = Cost_s_u + GD.EdgeWeight(EdgeNodeID)
                                    Me.PNID(v) = CurrentNodeID
                                    pUOStack.ChangeValue(v, Me.Cost(v))
                                End If
                            Else    'i.e. v is not in Q
                                ' First discovery of v sets its cost and predecessor and adds it
                                ' to the ordered tracker.
                                Me.Cost(v) = Cost_s_u + GD.EdgeWeight(EdgeNodeID)
                                Me.PNID(v) = CurrentNodeID
                                Me.Reached(v) = True
                                pUOStack.Add(v, Me.Cost(v))
                            End If
                        End If
                    Next

                    'S = S union u
                    Me.bProcessed(CurrentNodeID) = True

                    ' An empty queue means every node reachable from the source is settled; the
                    ' others keep Reached False.
                    If pUOStack.Count = 0 Then Exit Do

                    'get next node in queue
                    CurrentNodeID = pUOStack.NextID
                    ' The node and cost taken from the ordered tracker become u and Cost(s,u) for
                    ' the next relaxation round.
                    Cost_s_u = pUOStack.NodeData
                    System.Windows.Forms.Application.DoEvents()
                    ' Cancelling leaves bCalculatedCosts False, so a later call runs the whole
                    ' pass again.
                    If G_CANCEL_ALL_PROCESSING Then Exit Sub
                    iCnt += 1
                Loop

                'Network costs successfully calculated.
                Me.bCalculatedCosts = True
                Exit Sub

            Catch ex As Exception
                G_ERROR = True
                If G_DEBUG Then
                    ShowErrorMessage(ex)
                Else
                    Throw
                End If
            Finally
                ' Clears status and progress whether the pass finished, was cancelled or failed.
                StatusMessage = ""
                InformProgress(0)
            End Try
        End Sub


    End Class
End Namespace
