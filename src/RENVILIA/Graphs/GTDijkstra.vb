' Computes shortest paths from one source node over a GTGraphData network using Dijkstra's
' algorithm, then extracts the route to a chosen target and can write it out as point and line
' features. Setting SourceNodeID or GraphData clears bCalculatedCosts. InitializeNetwork or
' CalculateRouteToTargetNode then runs CalculateNetwork once, filling Cost, PNID, Reached and
' bProcessed, all indexed by node position in GD. The route method walks predecessors back from
' the target and reverses them into PathNodes and PathXY. Progress goes through the inherited
' StatusMessage and InformProgress, and the global cancel flag can stop the computation.
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry

Namespace RENVILIA.Graphs
Friend Class GTDijkstra
  Inherits BTProgressMonitor
  Private GD As GTGraphData
  ''' <summary>
  ''' External ID of the source node, matched against GD.NodeEID.
  ''' </summary>
  Private SNEID As Integer
  ''' <summary>
  ''' Position of the source in the graph arrays, or Integer.MinValue when it was not found.
  ''' </summary>
  Private SNID As Integer
  ''' <summary>
  ''' Set only after CalculateNetwork finishes its whole loop.
  ''' </summary>
  Private bCalculatedCosts As Boolean = False
  ''' <summary>
  ''' Accumulated edge weight from the source for each node position. The source keeps 0 from the
  ''' ReDim.
  ''' </summary>
  Friend Cost() As Double
  ''' <summary>
  ''' Predecessor node position on the best path found so far.
  ''' </summary>
  Private PNID() As Integer
  Private bProcessed() As Boolean
  Friend Reached() As Boolean
  ''' <summary>
  ''' External node IDs ordered from source to target.
  ''' </summary>
  Friend PathNodes() As Integer
  Friend PathCost As Double
  ''' <summary>
  ''' Column 0 holds X and column 1 holds Y, row-aligned with PathNodes.
  ''' </summary>
  Friend PathXY(,) As Double
#Region "Class implementation variables"
  Private FCIOP As AOAnalysis.UTFeatureClassInterface = Nothing
  Private FCIOL As AOAnalysis.UTFeatureClassInterface = Nothing
#End Region
  Friend Sub New()
  End Sub
#Region "Class interface implementation"
  Friend WriteOnly Property OutputPointFeatureClassInterface() As GardaTia.RENVILIA.AOAnalysis.UTFeatureClassInterface
    Set(ByVal Value As GardaTia.RENVILIA.AOAnalysis.UTFeatureClassInterface)
      ' Nothing is ignored, so an output that has been assigned cannot be cleared through this
      ' property.
      If Not (Value Is Nothing) Then FCIOP = Value
    End Set
  End Property
  Friend WriteOnly Property OutputLineFeatureClassInterface() As GardaTia.RENVILIA.AOAnalysis.UTFeatureClassInterface
    Set(ByVal Value As GardaTia.RENVILIA.AOAnalysis.UTFeatureClassInterface)
      If Not (Value Is Nothing) Then FCIOL = Value
    End Set
  End Property
  Friend WriteOnly Property SourceNodeID() As Integer
    Set(ByVal Value As Integer)
      ' Reassigning the same ID keeps the computed costs and avoids a rerun.
      If Value = SNEID Then Return   'no change in value
      SNEID = Value
      bCalculatedCosts = False
    End Set
  End Property
  Friend WriteOnly Property GraphData() As GTGraphData
    Set(ByVal Value As GTGraphData)
      ' Any assignment, even of the same object, forces recomputation.
      GD = Value
      bCalculatedCosts = False
    End Set
  End Property
#End Region
#Region "Class iplementation"
  Friend Function InitializeNetwork() As Boolean
    Try
      If Not bCalculatedCosts Then
        Call CalculateNetwork()
        ' Cancellation is checked first so a cancelled run returns False without logging the error
        ' below.
        If G_CANCEL_ALL_PROCESSING Then Return False
        If Not bCalculatedCosts Then
          MsgLog.AddMessage("A problem was encountered during the execution of the Dijkstra algorithm. " & _
                            "The network could not be evaluated. Please check the input data and parameters.", SEMessageType.mtError)
          Return False
        End If
      End If
      Return True
    Catch ex As Exception
      G_ERROR = True
      ' In debug mode the error is shown and the function ends without a Return, yielding False.
      If G_DEBUG Then ShowErrorMessage(ex) Else Throw
    End Try
  End Function
  Friend Function CalculateRouteToTargetNode(ByVal TargetNodeID As Integer) As Boolean
    Dim TargetNId As Integer, RPNID() As Integer, iCnt As Integer
    Dim pField As AOAnalysis.UTFieldManager = Nothing
    Dim i, OrderNDXF, NodeIDNDXF As Integer, ptFB As IFeatureBuffer = Nothing
    Dim ptFC As IFeatureCursor = Nothing
    Dim bEditP As Boolean = False, bEditL As Boolean = False

    Try
      ' Outputs are reset first, so a failed call leaves one-element arrays and a cost of 0.
      PathCost = 0 : ReDim PathNodes(0) : ReDim PathXY(0, 1)

      'Find the target node among the graph nodes
      TargetNId = Integer.MinValue
      ' Linear search by external ID; the first match wins.
      For i = 0 To GD.NodeCnt - 1
        If GD.NodeEID(i) = TargetNodeID Then TargetNId = i : Exit For
      Next
      If TargetNId = Integer.MinValue Then
        MsgLog.AddMessage("Unable to find target node among network nodes. Cannot calculate path.", SEMessageType.mtError)
        Return False
      End If

      If Not bCalculatedCosts Then
        Call CalculateNetwork()
        If G_CANCEL_ALL_PROCESSING Then Return False
        If Not bCalculatedCosts Then
          MsgLog.AddMessage("A problem was encountered during the execution of the Dijkstra algorithm. " & _
                            "The network could not be evaluated. Please check the input data and parameters.", SEMessageType.mtError)
          Return False
        End If
      End If

      'Check if there is a connection between the source and destination nodes
      If Not Reached(TargetNId) AndAlso TargetNId <> SNID Then
        MsgLog.AddMessage("There is no path connecting the specified source and target nodes in this network.", SEMessageType.mtWarning)
        Return False
      End If

      'Find the path between the specified nodes
      ReDim RPNID(100)
      ' Trace for source 0 and the path 0→3→5: RPNID starts as [5], PNID(5)=3 and PNID(3)=0 give
      ' [5,3,0] with iCnt=3, and PathCost is Cost(5). If the target is the source, the loop does
      ' not run and iCnt is 1.
      iCnt = 0 : RPNID(iCnt) = TargetNId : PathCost = Cost(TargetNId) : iCnt += 1
      Do While Not TargetNId = SNID
        ' The buffer grows in steps of 100 entries.
        If iCnt > RPNID.GetUpperBound(0) Then ReDim Preserve RPNID(RPNID.GetUpperBound(0) + 100)
        RPNID(iCnt) = PNID(TargetNId) : TargetNId = RPNID(iCnt) : iCnt += 1
      Loop

      'Copy results to class implementation variables
      ReDim PathNodes(iCnt - 1) : ReDim PathXY(iCnt - 1, 1)
      For i = 0 To iCnt - 1
        ' Reading index iCnt-i-1 reverses the trace, so [5,3,0] becomes positions 0,3,5 and
        ' PathNodes(0) is the source.
        PathNodes(i) = GD.NodeEID(RPNID(iCnt - i - 1))
        PathXY(i, 0) = GD.NodeX(RPNID(iCnt - i - 1))
        PathXY(i, 1) = GD.NodeY(RPNID(iCnt - i - 1))
      Next

      'Output point feature class if defined
      If Not (FCIOP Is Nothing) Then
        If Not (FCIOP.FeatureClass Is Nothing) Then

          'Get field position in output feature class
          pField = New AOAnalysis.UTFieldManager(MsgLog)
          pField.FeatureClassInterface = FCIOP

          'NOTE: use feature class level of functionality
          NodeIDNDXF = pField.GetFieldIndex("NODEID", esriFieldType.esriFieldTypeInteger, "", 30)
          OrderNDXF = pField.GetFieldIndex("NODEORDER", esriFieldType.esriFieldTypeInteger, "", 30)

          'Get field position in output feature class
          NodeIDNDXF = pField.GetFieldIndex("NODEID", esriFieldType.esriFieldTypeInteger, "", 30)
          OrderNDXF = pField.GetFieldIndex("NODEORDER", esriFieldType.esriFieldTypeInteger, "", 30)

          'Initialize feature insertion
          FCIOP.StartEditing() : FCIOP.StartLoadOnlyMode() : bEditP = True
          ' Insert(True) returns a buffering insert cursor, so Flush is needed to write the
          ' buffered features.
          ptFC = FCIOP.FeatureClass.Insert(True)
          ptFB = FCIOP.FeatureClass.CreateFeatureBuffer

          'Output points
          Dim pPoint As ESRI.ArcGIS.Geometry.IPoint

          'Insert features
          For i = 0 To PathNodes.GetUpperBound(0)
            pPoint = New ESRI.ArcGIS.Geometry.Point
            pPoint.PutCoords(PathXY(i, 0), PathXY(i, 1))
            ptFB.Shape = pPoint
            ptFB.Value(NodeIDNDXF) = PathNodes(i)
            ' NODEORDER is the 1-based position along the path from the source.
            ptFB.Value(OrderNDXF) = i + 1
            ptFC.InsertFeature(ptFB)
          Next
          ptFC.Flush() : pField = Nothing

          'Release insert cursor
          ReleaseCOMObject(ptFB) : ReleaseCOMObject(ptFC)

          'Reset the load-only mode
          FCIOP.StopLoadOnlyMode() : FCIOP.StopEditing() : bEditP = False
        End If
      End If

      'Output line feature class if defined
      If Not (FCIOL Is Nothing) Then
        If Not (FCIOL.FeatureClass Is Nothing) Then

          'Initialize feature insertion
          FCIOL.StartEditing() : FCIOL.StartLoadOnlyMode() : bEditL = True
          ptFC = FCIOL.FeatureClass.Insert(True)
          ptFB = FCIOL.FeatureClass.CreateFeatureBuffer

          Dim pPoly As ESRI.ArcGIS.Geometry.IPolyline, pFPnt As ESRI.ArcGIS.Geometry.IPoint, pTPnt As ESRI.ArcGIS.Geometry.IPoint

          'Insert features
          For i = 0 To PathNodes.GetUpperBound(0) - 1
            pPoly = New ESRI.ArcGIS.Geometry.Polyline
            pFPnt = New ESRI.ArcGIS.Geometry.Point : pFPnt.PutCoords(PathXY(i, 0), PathXY(i, 1)) : pPoly.FromPoint = pFPnt
            pTPnt = New ESRI.ArcGIS.Geometry.Point : pTPnt.PutCoords(PathXY(i + 1, 0), PathXY(i + 1, 1)) : pPoly.ToPoint = pTPnt
            ptFB.Shape = pPoly
            ptFC.InsertFeature(ptFB)
          Next
          ptFC.Flush()

          'Release cursors
          ReleaseCOMObject(ptFB) : ReleaseCOMObject(ptFC)

          'Reset the load-only mode
          FCIOL.StopLoadOnlyMode() : FCIOL.StopEditing() : bEditL = False

        End If
      End If
    Catch ex As Exception
      G_ERROR = True
      If G_DEBUG Then ShowErrorMessage(ex) Else Throw
      ' Reached only in debug mode, because otherwise the exception is rethrown.
      Return False
    Finally
      ' This also runs on success. Editing is stopped here only when an exception left a flag set.
      ReleaseCOMObject(ptFB) : ReleaseCOMObject(ptFC)
      If bEditP Then FCIOP.StopLoadOnlyMode() : FCIOP.StopEditing()
      If bEditL Then FCIOL.StopLoadOnlyMode() : FCIOL.StopEditing()
    End Try
    Return True
  End Function
  Private Sub CalculateNetwork()
    ' Acts as the frontier: nodes are added with a tentative cost, updated by ChangeValue, and
    ' NextID and NodeData supply the next node and its cost.
    Dim ODNID As Integer, VisitedNodesStack As New UTUIDOrderedStackTracker2
    Dim currCost As Double, i, EdgeNID As Integer, Cnt As Integer

    Try
      'Initialize auxiliary and output variables
      ReDim Cost(GD.NodeCnt - 1) : ReDim PNID(GD.NodeCnt - 1) : ReDim bProcessed(GD.NodeCnt - 1) : ReDim Reached(GD.NodeCnt - 1)

      'Find the start node among the graph nodes
      SNID = Integer.MinValue
      For i = 0 To GD.NodeCnt - 1
        If GD.NodeEID(i) = SNEID Then SNID = i : Exit For
      Next
      ' Leaves bCalculatedCosts False, so the callers also log their generic failure message.
      If SNID = Integer.MinValue Then MsgLog.AddMessage("Unable to find source node among network nodes. Cannot calculate path.", SEMessageType.mtError) : Exit Sub

      'Use this graph node as the starting one
      ODNID = SNID : currCost = 0.0#

      'Setup status message
      Me.StatusMessage = "Computing network..."

      'Loop through the nodes in the graph starting from the specified node
      Do
        '--------------------------------------------------------------------------
        'Update progress
        '--------------------------------------------------------------------------
        Me.InformProgress(CInt(Int(Cnt * 100 / GD.NodeCnt)))

        '--------------------------------------------------------------------------
        'Search the edges emanating from the current node
        '--------------------------------------------------------------------------
        For i = GD.LUTEdgesF(ODNID) To GD.LUTEdgesT(ODNID)
          EdgeNID = GD.EdgeNIDT(i)

          'Process only those nodes that have not been previously finalised
          If Not bProcessed(EdgeNID) Then

            If Reached(EdgeNID) Then

              'Node was previously reached, check if connected through the current node 
              'gives shorter distance (i.e. cost)
              If currCost + GD.EdgeWeight(i) < Cost(EdgeNID) Then
                Cost(EdgeNID) = currCost + GD.EdgeWeight(i) : PNID(EdgeNID) = ODNID
                VisitedNodesStack.ChangeValue(EdgeNID, Cost(EdgeNID))
              End If

            Else
              'This is the first time the node is reached, so update status
              Cost(EdgeNID) = currCost + GD.EdgeWeight(i) : PNID(EdgeNID) = ODNID : Reached(EdgeNID) = True
              VisitedNodesStack.Add(EdgeNID, Cost(EdgeNID))
            End If
          End If
        Next
        '--------------------------------------------------------------------------
        'Set origin node as processed
        bProcessed(ODNID) = True

        '--------------------------------------------------------------------------
        'Set next node to process
        '--------------------------------------------------------------------------
        If VisitedNodesStack.Count = 0 Then Exit Do
        ODNID = VisitedNodesStack.NextID() : currCost = VisitedNodesStack.NodeData
        ' DoEvents keeps the UI responsive and lets the cancel flag change. A cancelled run exits
        ' with bCalculatedCosts still False.
        System.Windows.Forms.Application.DoEvents()
        If G_CANCEL_ALL_PROCESSING Then Exit Sub
        Cnt += 1
      Loop

      '--------------------------------------------------------------------------
      'Set flag to indicate process was completed successfully
      bCalculatedCosts = True

    Catch ex As Exception
      G_ERROR = True
      If G_DEBUG Then ShowErrorMessage(ex) Else Throw
    Finally
      ' Clears the status text and progress on success, cancellation or error.
      Me.StatusMessage = "" : Me.InformProgress(0)
    End Try
  End Sub
#End Region

End Class
End Namespace
