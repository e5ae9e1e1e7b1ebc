' Builds a minimum spanning tree over a GTGraphData graph that must be set first, in the manner of
' Kruskal's algorithm. It repeatedly takes the cheapest unused edge and gives each node a tree
' label. Unlabelled nodes join or open a tree, two different trees are merged, and an edge whose
' ends share a label is skipped. The chosen edges' external IDs end up in SpanningTreeEdgeIDs in
' the order chosen. Optional point and line classes then receive the nodes that joined a tree and
' the chosen edges as straight lines.
Option Strict On
Option Explicit On
Imports GardaTia.RENVILIA.AOAnalysis
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry

Namespace RENVILIA.Graphs
Friend Class GTMinimumSpanningTree
    Inherits BTProgressMonitor
    Private GD As GTGraphData
    ''' <summary>
    ''' External edge IDs (EdgeEID) of the tree; the array holds a single 0 until the search loop
    ''' ends and is then resized to the chosen edges.
    ''' </summary>
    Friend SpanningTreeEdgeIDs() As Integer
    Private FCIOP, FCIOL As UTFeatureClassInterface
    '********************************
    Friend Sub New()
        MyBase.New()
        FCIOP = Nothing
        FCIOL = Nothing
    End Sub
    ''' <summary>
    ''' Both output setters ignore Nothing, so a class once set cannot be cleared.
    ''' </summary>
    Friend WriteOnly Property OutputPointFeatureClassInterface() As UTFeatureClassInterface
        Set(ByVal Value As UTFeatureClassInterface)
            If Not Value Is Nothing Then FCIOP = Value
        End Set
    End Property
    Friend WriteOnly Property OutputLineFeatureClassInterface() As UTFeatureClassInterface
        Set(ByVal Value As UTFeatureClassInterface)
            If Not Value Is Nothing Then FCIOL = Value
        End Set
    End Property
    Friend WriteOnly Property GraphData() As GTGraphData
        Set(ByVal Value As GTGraphData)
            GD = Value
        End Set
    End Property
    ''' <summary>
    ''' Returns False on cancel, because Exit Function leaves the default, or after an exception
    ''' shown in debug mode; outside debug mode exceptions are rethrown.
    ''' </summary>
    Friend Function Calculate() As Boolean
        Dim k, fid, OldID, i1, i2, iNew, iCycle, iFieldIndex As Integer
        Dim NodeCycles As Integer()
        Dim UsedEdge() As Boolean
        Dim bCycle, bNotDone As Boolean
        Dim iNodeCnt As Integer = 0
        Dim FM As UTFieldManager
        Dim MinPath As Double
        Dim MinPathEdgeID As Integer
        Dim OLDE As UTUIDTracker
        Dim NIDS As UTUIDTracker
        Dim F As IFeatureBuffer
        Dim FC As IFeatureCursor
        Dim L As IPolyline
        Dim PT1, PT2 As IPoint
        Dim iLastSolutionCount As Integer = -1
        '-----------------------------------
        OLDE = New UTUIDTracker
        NIDS = New UTUIDTracker
        FC = Nothing
        F = Nothing
        bCycle = False
        Try
            ' NodeCycles holds each node's tree label, with 0 meaning not yet in a tree; UsedEdge
            ' flags edge-table rows already taken out of the search.
            ReDim NodeCycles(GD.NodeCnt - 1)
            ReDim UsedEdge(GD.EdgeCnt - 1)

            ReDim SpanningTreeEdgeIDs(0)
            StatusMessage = "Minimum spanning tree..."
            'cycle through all nodes to find minimum spanning tree assignments
            While Not bCycle
                InformProgress(CInt(Int(iNodeCnt * 100 / GD.NodeCnt)))
                'get minimum pathway edge from current graph tree
                MinPath = Double.MaxValue
                MinPathEdgeID = -1
                For k = 0 To GD.EdgeCnt - 1
                    If UsedEdge(k) = False AndAlso GD.EdgeWeight(k) < MinPath Then
                        MinPath = GD.EdgeWeight(k)
                        MinPathEdgeID = k
                    End If
                Next k
                ' No unused row is left, so every edge was tried before all nodes joined one tree.
                If MinPathEdgeID = -1 Then
                    MsgLog.AddMessage("Unable to allocate all nodes to the minimum spanning tree. Is the network fully connected?", SEMessageType.mtWarning)
                    Exit While
                End If
                'check that both nodes are not members of a tree
                i1 = GD.EdgeNIDF(MinPathEdgeID)
                i2 = GD.EdgeNIDT(MinPathEdgeID)
                fid = GD.EdgeEID(MinPathEdgeID)
                ' Example with four nodes and edges A-B weight 1, C-D weight 2, B-C weight 3: A-B
                ' opens tree 1 (count 2), C-D opens tree 2 (count 4), B-C merges tree 2 into tree
                ' 1, and the loop ends with all four nodes labelled 1.
                If NodeCycles(i1) = 0 And NodeCycles(i2) = 0 Then
                    iCycle += 1
                    NodeCycles(i1) = iCycle
                    NodeCycles(i2) = iCycle
                    iNodeCnt += 2
                    OLDE.Add(fid)
                    NIDS.Add(MinPathEdgeID)
                ElseIf NodeCycles(i1) > 0 And NodeCycles(i2) > 0 Then
                    If NodeCycles(i1) <> NodeCycles(i2) Then
                        'now merge trees
                        If NodeCycles(i1) > NodeCycles(i2) Then
                            OldID = NodeCycles(i1)
                            For k = 0 To GD.NodeCnt - 1
                                If NodeCycles(k) = OldID Then NodeCycles(k) = NodeCycles(i2)
                            Next k
                        Else
                            OldID = NodeCycles(i2)
                            For k = 0 To GD.NodeCnt - 1
                                If NodeCycles(k) = OldID Then NodeCycles(k) = NodeCycles(i1)
                            Next k
                        End If
                        OLDE.Add(fid)
                        NIDS.Add(MinPathEdgeID)
                    End If
                    ' A merge or a skipped edge adds no nodes, so -1 keeps the stall test below
                    ' from reading it as no progress.
                    iLastSolutionCount = -1
                Else
                    If NodeCycles(i1) > 0 Then
                        NodeCycles(i2) = NodeCycles(i1)
                    Else
                        NodeCycles(i1) = NodeCycles(i2)
                    End If
                    iNodeCnt += 1
                    OLDE.Add(fid)
                    NIDS.Add(MinPathEdgeID)
                End If
                'remove edge id from data set
                For k = 0 To GD.EdgeCnt - 1
                    If GD.EdgeEID(k) = fid Then
                        UsedEdge(k) = True
                    End If
                Next
                'stop scan if network is disconnected
                If iNodeCnt = iLastSolutionCount Then
                    MsgLog.AddMessage("Unable to allocate all nodes to the minimum spanning tree. Is the network fully connected?", SEMessageType.mtWarning)
                    Exit While
                End If
                iLastSolutionCount = iNodeCnt

                'check if cycle is finished
                bNotDone = False
                For k = 0 To GD.NodeCnt - 1
                    If NodeCycles(k) > 1 Then
                        bNotDone = True
                        Exit For
                    End If
                Next k
                If iNodeCnt = GD.NodeCnt AndAlso bNotDone = False Then bCycle = True
                System.Windows.Forms.Application.DoEvents()
                If G_CANCEL_ALL_PROCESSING Then Exit Function
            End While

            'copy over edge ids to array
            ReDim SpanningTreeEdgeIDs(OLDE.Count - 1)
            For k = 0 To OLDE.Count - 1
                SpanningTreeEdgeIDs(k) = OLDE.GetValue(k)
            Next
            MsgLog.AddMessage(CStr(OLDE.Count) & " edges in minimum spanning tree", SEMessageType.mtPlainText)

            'write nodes
            If Not FCIOP Is Nothing AndAlso Not FCIOP.FeatureClass Is Nothing Then
                FM = New UTFieldManager(MsgLog)
                FM.FeatureClassInterface = FCIOP
                iFieldIndex = FM.GetFieldIndex("NODEID", esriFieldType.esriFieldTypeInteger, "", 30)
                FCIOP.StartEditing()
                FCIOP.StartLoadOnlyMode()
                Try
                FC = FCIOP.FeatureClass.Insert(True)
                F = FCIOP.FeatureClass.CreateFeatureBuffer()
                ' Only nodes that joined a tree are written, each with its external ID in NODEID.
                For k = 0 To NodeCycles.GetUpperBound(0)
                    If NodeCycles(k) > 0 Then
                        PT1 = New PointClass
                        PT1.PutCoords(GD.NodeX(k), GD.NodeY(k))
                        F.Shape = PT1
                        F.Value(iFieldIndex) = GD.NodeEID(k)
                        FC.InsertFeature(F)
                    End If
                Next k
                FC.Flush()
                FM = Nothing
                ReleaseCOMObject(F)
                ReleaseCOMObject(FC)
                Finally
                FCIOP.StopLoadOnlyMode()
                FCIOP.StopEditing()
                End Try
            End If
            'write edge network ID
            If Not FCIOL Is Nothing AndAlso Not FCIOL.FeatureClass Is Nothing Then
                FM = New UTFieldManager(MsgLog)
                FM.FeatureClassInterface = FCIOL
                iFieldIndex = FM.GetFieldIndex("EDGEID", esriFieldType.esriFieldTypeInteger, "", 30)
                FCIOL.StartEditing()
                FCIOL.StartLoadOnlyMode()
                Try
                FC = FCIOL.FeatureClass.Insert(True)
                F = FCIOL.FeatureClass.CreateFeatureBuffer()
                For k = 0 To OLDE.Count - 1
                    ' Maps the external ID back to its edge-table row; -1 means no row was found,
                    ' which is reported and that edge skipped.
                    iNew = GD.GetInternalEdgeID(OLDE.GetValue(k))
                    If iNew = -1 Then
                        MsgLog.AddMessage("An error was encountered relating the solution to the original graph data.", SEMessageType.mtError)
                    Else
                        L = New PolylineClass
                        PT1 = New PointClass : PT1.PutCoords(GD.NodeX(GD.EdgeNIDF(iNew)), GD.NodeY(GD.EdgeNIDF(iNew)))
                        L.FromPoint = PT1
                        PT2 = New PointClass : PT2.PutCoords(GD.NodeX(GD.EdgeNIDT(iNew)), GD.NodeY(GD.EdgeNIDT(iNew)))
                        L.ToPoint = PT2

                        F.Shape = L
                        F.Value(iFieldIndex) = GD.EdgeEID(iNew)
                        FC.InsertFeature(F)
                    End If
                Next k
                FC.Flush()
                ReleaseCOMObject(F)
                ReleaseCOMObject(FC)
                Finally
                FCIOL.StopLoadOnlyMode()
                FCIOL.StopEditing()
                End Try
            End If
        Catch ex As Exception
            G_ERROR = True
            If G_DEBUG Then
                ShowErrorMessage(ex)
                Return False
            Else
                Throw
            End If
        Finally
            ' These run on every exit, so a cancel or an exception still resets the status and
            ' progress.
            StatusMessage = ""
            InformProgress(0)
            ReleaseCOMObject(F)
            ReleaseCOMObject(FC)
        End Try
        Return True
    End Function
End Class
End Namespace
