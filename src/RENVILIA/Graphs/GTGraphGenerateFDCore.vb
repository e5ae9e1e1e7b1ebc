' Builds a visibility graph from polygon outlines and saves it as XML: each vertex of each
' exterior ring becomes a node, and each node is joined to every stored vertex that a
' line-of-sight calculation, with all rings as barriers, reports as visible from it. Calculate
' runs three passes that share the ring array XY and the node-ID array XY2: it loads the rings,
' numbers their vertices into GD and a coordinate lookup, and then traces sight lines into edges.
' The input class and the output file must be set before Calculate. Node and edge feature output,
' and line-of-sight polygon output, are optional and are switched on by their setters.
' TestLOSPolys repeats the ring load and writes visibility polygons for one ring only.
Option Explicit On
Imports System.Xml.Serialization
Imports GardaTia.RENVILIA.AOAnalysis
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry

Namespace RENVILIA.Graphs
Friend Class GTGraphGenerateFDCore
    Inherits BTProgressMonitor
    Private FCIP As UTFeatureClassInterface 'polygons
    Private FCIE As UTFeatureClassInterface 'output graph edges
    Private FCIN As UTFeatureClassInterface 'output graph nodes
    Private FCIL As UTFeatureClassInterface 'output line of sight polygons
    ''' <summary>
    ''' Set only by OutputFeatureClassInterface, and only when it receives both a node class and an
    ''' edge class; it controls all node and edge feature writing.
    ''' </summary>
    Private bWriteOutput As Boolean = False
    ''' <summary>
    ''' Set by the line-of-sight setter; it turns on polygon output and, in Calculate, leaves the
    ''' sight-line processor's radial and parallel options untouched.
    ''' </summary>
    Private bWriteLOSPolys As Boolean = False
    Private sOutFile As String
    ''' <summary>
    ''' Graph filled by Calculate and serialized to sOutFile; TestLOSPolys replaces it with an empty
    ''' graph and clears it at the end.
    ''' </summary>
    Private GD As GTGraphData
    Private SC As GTPolygonSegmentCollection
    Private bBidirectional As Boolean = True
    '*********************************
    Friend Sub New()
        MyBase.New()
    End Sub
    Friend WriteOnly Property InputFeatureClassInterface() As UTFeatureClassInterface
        Set(ByVal Value As UTFeatureClassInterface)
            FCIP = Value
        End Set
    End Property
    ''' <summary>
    ''' If either class is Nothing the call changes nothing, so node and edge output are always
    ''' switched on together.
    ''' </summary>
    Friend Sub OutputFeatureClassInterface(ByRef NodeFCI As UTFeatureClassInterface, ByVal EdgeFCI As UTFeatureClassInterface)
        If Not NodeFCI Is Nothing And Not EdgeFCI Is Nothing Then
            FCIN = NodeFCI
            FCIE = EdgeFCI
            bWriteOutput = True
        End If
    End Sub
    Friend WriteOnly Property OutputLineofSightFeatureClassInterface() As UTFeatureClassInterface
        Set(ByVal Value As UTFeatureClassInterface)
            FCIL = Value
            bWriteLOSPolys = True
        End Set
    End Property
    Friend WriteOnly Property OutputFile() As String
        Set(ByVal Value As String)
            sOutFile = Value
        End Set
    End Property
    ''' <summary>
    ''' Returns False when the input or output file is missing, on cancel, or when G_ERROR is set
    ''' after the edge pass, because Exit Function leaves the default False; otherwise returns True,
    ''' including after an exception shown in debug mode.
    ''' </summary>
    Friend Function Calculate() As Boolean
        If FCIP Is Nothing OrElse FCIP.FeatureClass Is Nothing Then
            MsgLog.AddMessage("Input polygon feature source has not been correctly defined.", SEMessageType.mtError)
            Return False
        End If
        If sOutFile = "" Then
            MsgLog.AddMessage("The output graph file has not been correctly specified." & sOutFile, SEMessageType.mtError)
            Return False
        End If
        ' AL holds each stored ring's row count. XY holds each ring's coordinate array, with one
        ' row per point, X in column 0 and Y in column 1, and XY2 holds the matching node IDs.
        Dim AL As Integer()
        Dim XY() As Array
        Dim XY2() As Array
        Dim UT As UTCoordinateUIDLookup
        Dim XYC(,) As Double
        Dim i, j, i2, iLastNode, UID As Integer
        Dim iCoords As Integer
        Dim iTotalPoints As Integer
        Dim iFeatureCnt As Integer
        Dim iInsertCnt As Integer
        Dim FM As UTFieldManager
        Dim iEdgeID As Integer
        Dim F As IFeature = Nothing
        Dim FC As IFeatureCursor = Nothing
        Dim FCP As IFeatureCursor = Nothing
        Dim FB As IFeatureBuffer = Nothing
        Dim FBP As IFeatureBuffer = Nothing
        Dim GDS As IGeoDataset
        Dim GBAG As IGeometryBag
        Dim GCOL As IGeometryCollection
        Dim L As IPolyline
        Dim PT, PT2 As IPoint
        Dim POR As IPointCollection
        Dim P As IPoint
        Dim PG As IPolygon4
        Dim RG As IRing
        Dim iStatusCnt As Integer = 1
        Dim iNodeID As Integer = 0
        Dim FID_ind As Integer
        Dim HP As New GardaTia.RENVILIA.Geometry.CGSegmentIntersection
        PT = New PointClass
        PT2 = New PointClass
        Try
            StatusMessage = "Loading polygons..."
            InformProgress(0)
            GD = New GTGraphData()
            If bWriteOutput Then
                ' gather field indexes
                FM = New UTFieldManager(MsgLog)
                FM.FeatureClassInterface = FCIN
                ' The NODEID field index is looked up once here and reused for every node feature
                ' written below.
                FID_ind = FM.GetFieldIndex("NODEID", esriFieldType.esriFieldTypeInteger, "", 30)
            End If
            FC = FCIP.GetFeatureCursor(Nothing)
            iTotalPoints = FCIP.FeatureCount
            F = FC.NextFeature()
            ' There is one slot per feature, plus one from ReDim's inclusive bound, and the arrays
            ' grow by 100 when polygons have several exterior rings.
            ReDim XY(iTotalPoints)
            ReDim AL(iTotalPoints)
            iCoords = 0
            Dim iSegment As Integer
            While Not F Is Nothing
                ' Progress is features read over feature count, so 50 of 200 features gives 25.
                InformProgress(CInt(Int(iFeatureCnt * 100 / iTotalPoints)))
                If Not F.Shape Is Nothing Then
                    If F.Shape.IsEmpty = False Then
                        PG = CType(F.Shape, IPolygon4)
                        PG.SimplifyPreserveFromTo()
                        ' Only exterior rings are read, so holes become neither nodes nor
                        ' barriers.
                        GBAG = PG.ExteriorRingBag
                        GCOL = GBAG
                        For i = 0 To GCOL.GeometryCount - 1
                            RG = CType(GCOL.Geometry(i), IRing)
                            XYC = GetCoordinateArray(RG)
                            If iSegment > XY.GetUpperBound(0) Then
                                ReDim Preserve XY(XY.GetUpperBound(0) + 100)
                                ReDim Preserve AL(AL.GetUpperBound(0) + 100)
                            End If
                            XY(iSegment) = XYC
                            AL(iSegment) = XYC.GetUpperBound(0) + 1
                            iSegment += 1
                            ' Adds one less than the row count because the last row is treated
                            ' below as the closing repeat of the first, so a square stored as 5
                            ' rows adds 4; the total sizes the coordinate lookup.
                            iCoords += XYC.GetUpperBound(0)
                        Next i
                    End If
                End If
                ReleaseCOMObject(F)
                iFeatureCnt += 1
                F = FC.NextFeature
                ' A cancel here returns False without writing the graph file.
                If G_CANCEL_ALL_PROCESSING Then Exit Function
                System.Windows.Forms.Application.DoEvents()
            End While
            ReleaseCOMObject(FC)

            StatusMessage = "Loading nodes..."
            InformProgress(0)
            If bWriteOutput Then
                FC = FCIN.FeatureClass.Insert(True)
                FB = FCIN.FeatureClass.CreateFeatureBuffer()
                FCIN.StartEditing()
                FCIN.StartLoadOnlyMode()
                iInsertCnt = 0
            End If
            ' XY2(i) will hold the node IDs of ring i, row for row with XY(i).
            ReDim XY2(iSegment - 1)
            GDS = CType(FCIP.FeatureClass, IGeoDataset)
            ' The lookup maps a vertex coordinate back to its node ID, which the edge pass uses to
            ' turn visible points into edges.
            UT = New UTCoordinateUIDLookup(iCoords, GDS.Extent.XMin, GDS.Extent.XMax)
            For i = 0 To iSegment - 1
                InformProgress(CInt(Int(i * 100 / iSegment)))
                XYC = CType(XY(i), Double(,))
                ' There is one slot per row; the last slot, for the closing point, is filled after
                ' the loop with the first vertex's ID.
                Dim NodeIDs(XYC.GetUpperBound(0)) As Integer
                For j = 0 To XYC.GetUpperBound(0) - 1
                    ' Node IDs run from 0 in ring order, so a square ring stored first takes IDs 0
                    ' to 3 and its closing slot reuses 0.
                    UT.AddPoint(XYC(j, 0), XYC(j, 1), iNodeID)
                    GD.AddNode(iNodeID, XYC(j, 0), XYC(j, 1), 0)
                    NodeIDs(j) = iNodeID
                    iNodeID += 1
                    If bWriteOutput Then
                        PT = New PointClass
                        PT.PutCoords(XYC(j, 0), XYC(j, 1))
                        FB.Shape = PT
                        FB.Value(FID_ind) = NodeIDs(j)
                        FC.InsertFeature(FB)
                        iInsertCnt += 1
                        ' Pending inserts are flushed every 500 features, with a final flush after
                        ' the loop.
                        If iInsertCnt = 500 Then
                            FC.Flush()
                            iInsertCnt = 0
                        End If
                    End If
                Next j
                NodeIDs(NodeIDs.GetUpperBound(0)) = NodeIDs(0)
                XY2(i) = NodeIDs
                If G_CANCEL_ALL_PROCESSING Then Exit Function
                System.Windows.Forms.Application.DoEvents()
            Next i
            If bWriteOutput Then
                FC.Flush()
                ReleaseCOMObject(FC)
                FB = Nothing
                FCIN.StopLoadOnlyMode()
                FCIN.StopEditing()
            End If

            'cycle to find all connections
            StatusMessage = "Defining edges..."
            InformProgress(0)
            ' Edge IDs start at 1 and advance only when AddEdge accepts an edge, so accepted edges
            ' get consecutive IDs.
            iEdgeID = 1
            If bWriteOutput Then
                FC = FCIE.FeatureClass.Insert(True)
                FB = FCIE.FeatureClass.CreateFeatureBuffer()
                FCIE.StartEditing()
                FCIE.StartLoadOnlyMode()
                iInsertCnt = 0
            End If
            If bWriteLOSPolys Then
                FCP = FCIL.FeatureClass.Insert(True)
                FBP = FCIL.FeatureClass.CreateFeatureBuffer()
                FCIL.StartEditing()
                FCIL.StartLoadOnlyMode()
            End If
            For i = 0 To iSegment - 1
                InformProgress(CInt(Int(i * 100 / iSegment)))
                XYC = CType(XY(i), Double(,))
                ' Each distinct vertex is a sight-line source; the closing row is skipped because
                ' it repeats vertex 0.
                For j = 0 To XYC.GetUpperBound(0) - 1
                    If bWriteOutput = True Then
                        PT = New PointClass
                        PT.PutCoords(XYC(j, 0), XYC(j, 1))
                    End If
                    ' The source node's ID, read from the XY2 row built in the node pass.
                    iLastNode = CInt(XY2(i)(j))
                    Dim L2 As New VULineOfSight2DProcessor
                    If Not bWriteLOSPolys Then
                        L2.OmitRadialCoordinates = True
                        L2.IncludeParallelCoordinates = True
                    End If
                    ' Extent width plus height is never less than the extent's diagonal, so the
                    ' radius reaches every input point: a 300 by 400 extent gives 700 against a
                    ' diagonal of 500.
                    L2.Radius = GDS.Extent.Width + GDS.Extent.Height
                    L2.SetSourcePoint(XYC(j, 0), XYC(j, 1))
                    ' Every ring, the source's own included, is passed as a barrier.
                    For i2 = 0 To iSegment - 1
                        L2.AddBarrierCoords(XY(i2))
                    Next i2
                    If L2.Calculate Then
                        Dim XYV As Double(,) = L2.ResultVisibilityCoords
                        If bWriteLOSPolys Then
                            ' The visibility polygon takes the returned coordinates in their order
                            ' and is closed before insertion.
                            PG = New PolygonClass
                            POR = PG
                            For k As Integer = 0 To XYV.GetUpperBound(0)
                                P = New PointClass
                                P.PutCoords(XYV(k, 0), XYV(k, 1))
                                POR.AddPoint(P)
                            Next
                            PG.Close()
                            FBP.Shape = PG
                            FCP.InsertFeature(FBP)
                        End If
                        For k As Integer = 0 To XYV.GetUpperBound(0)
                            ' Only coordinates that match a stored vertex give an ID of 0 or more;
                            ' other boundary points of the visible area are skipped, and so is the
                            ' source node itself.
                            UID = UT.GetID(XYV(k, 0), XYV(k, 1))
                            If UID >= 0 AndAlso iLastNode <> UID Then
                                ' Every edge gets weight 1; the line feature below is written
                                ' whether or not AddEdge accepted the edge.
                                If GD.AddEdge(iEdgeID, iLastNode, UID, 1, True, True) Then iEdgeID += 1
                                If bWriteOutput Then
                                    PT2 = New PointClass
                                    PT2.PutCoords(XYV(k, 0), XYV(k, 1))
                                    L = New PolylineClass
                                    ' PT is the source point set at the top of this vertex loop.
                                    L.FromPoint = PT
                                    L.ToPoint = PT2
                                    FB.Shape = L
                                    FC.InsertFeature(FB)
                                    iInsertCnt += 1
                                    If iInsertCnt = 500 Then
                                        FC.Flush()
                                        iInsertCnt = 0
                                    End If
                                End If
                            End If
                        Next k
                    Else
                        ' A failed calculation adds no edges from this source, and the loop goes
                        ' on to the next vertex.
                        MsgLog.AddMessage("A line of sight calculation failed. This may indicate a geometry problem. Please inspect your data carefully.", SEMessageType.mtWarning)
                    End If

                Next j
                If G_CANCEL_ALL_PROCESSING Then Exit Function
                System.Windows.Forms.Application.DoEvents()
            Next i

            If bWriteOutput Then
                FC.Flush()
                ReleaseCOMObject(FC)
                ReleaseCOMObject(FB)
                FCIE.StopLoadOnlyMode()
                FCIE.StopEditing()
            End If
            If bWriteLOSPolys Then
                FCP.Flush()
                ReleaseCOMObject(FCP)
                ReleaseCOMObject(FBP)
                FCIL.StopLoadOnlyMode()
                FCIL.StopEditing()
            End If
            ' An error flag set during the passes ends the function with False before the graph is
            ' optimized or written.
            If G_ERROR Then Exit Function
            MsgLog.AddMessage(CStr(GD.NodeCnt) & " nodes added to graph", SEMessageType.mtPlainText)
            MsgLog.AddMessage(CStr(GD.EdgeCnt) & " edges added to graph", SEMessageType.mtPlainText)
            StatusMessage = "Optimizing graph..."
            InformProgress(90)
            GD.PerformEdgeTableOptimization()
            'write to disk
            Dim XMLS As New XmlSerializer(GetType(GTGraphData))
            ' FileMode.Create replaces any existing file at sOutFile.
            Dim FS As New System.IO.FileStream(sOutFile, IO.FileMode.Create, IO.FileAccess.Write, IO.FileShare.None)
            XMLS.Serialize(FS, GD)
            FS.Close()
        Catch ex As Exception
            ' Outside debug mode the exception is rethrown once the Finally block has run.
            G_ERROR = True
            If G_DEBUG Then
                ShowErrorMessage(ex)
            Else
                Throw
            End If
        Finally
            ' A cancel or an error leaves no output class in load-only mode or in an edit session.
            ' A class stopped already, or never started, is left as it is.
            If bWriteOutput Then
                FCIN.StopLoadOnlyMode()
                FCIN.StopEditing()
                FCIE.StopLoadOnlyMode()
                FCIE.StopEditing()
            End If
            If bWriteLOSPolys Then
                FCIL.StopLoadOnlyMode()
                FCIL.StopEditing()
            End If
            ' These releases cover the cursors and buffers still held when a cancel or an
            ' exception leaves the passes early.
            ReleaseCOMObject(F)
            ReleaseCOMObject(FB)
            ReleaseCOMObject(FC)
            ReleaseCOMObject(FBP)
            ReleaseCOMObject(FCP)
            StatusMessage = ""
            InformProgress(0)
        End Try
        Return True
    End Function
    ''' <summary>
    ''' Loads rings exactly as Calculate does, then, for every row of the ring stored at index 8
    ''' (closing row included), runs a sight-line calculation against all rings and inserts the
    ''' result as a polygon into FCIOut, flushing after each insert. At least nine rings must be
    ''' stored; FCIOutFB is opened and closed for editing along with FCIOut.
    ''' </summary>
    Friend Sub TestLOSPolys(ByVal FCIOut As UTFeatureClassInterface, ByVal FCIOutFB As UTFeatureClassInterface)

        Dim AL As Integer()
        Dim XY() As Array
        Dim XY2(,) As Double
        Dim XY3(,) As Double
        Dim j, Cycle, I1, c, Coords As Integer

        Dim L2 As VULineOfSight2DProcessor

        Dim F As IFeature
        Dim FC As IFeatureCursor = Nothing
        Dim FCP As IFeatureCursor = Nothing
        Dim FB, FBP As IFeatureBuffer
        Dim GDS As IGeoDataset
        Dim GBAG As IGeometryBag
        Dim GCOL As IGeometryCollection
        Dim PT As IPoint
        Dim POR As IPointCollection
        Dim PG As IPolygon4 = Nothing
        Dim RG As IRing = Nothing

        F = Nothing
        GBAG = Nothing
        GCOL = Nothing
        RG = Nothing
        FB = Nothing
        FBP = Nothing

        StatusMessage = "Loading polygons..."
        InformProgress(0)
        GD = New GTGraphData()
        FC = FCIP.GetFeatureCursor(Nothing)
        Coords = FCIP.FeatureCount
        F = FC.NextFeature()
        ReDim XY(Coords)
        ReDim AL(Coords)
        Cycle = 0
        While Not F Is Nothing

            If Not F.Shape Is Nothing Then
                If F.Shape.IsEmpty = False Then
                    PG = CType(F.Shape, IPolygon4)
                    PG.SimplifyPreserveFromTo()
                    GBAG = PG.ExteriorRingBag
                    GCOL = GBAG
                    For I1 = 0 To GCOL.GeometryCount - 1
                        RG = CType(GCOL.Geometry(I1), IRing)
                        XY2 = GetCoordinateArray(RG)
                        If c > XY.GetUpperBound(0) Then
                            ReDim Preserve XY(XY.GetUpperBound(0) + 100)
                            ReDim Preserve AL(AL.GetUpperBound(0) + 100)
                        End If
                        XY(c) = XY2
                        AL(c) = XY2.GetUpperBound(0) + 1
                        c += 1
                        ' Cycle accumulates the vertex count here.
                        Cycle += XY2.GetUpperBound(0)
                    Next I1
                End If
            End If
            ReleaseCOMObject(F)
            F = FC.NextFeature
            If G_CANCEL_ALL_PROCESSING Then Exit Sub
            System.Windows.Forms.Application.DoEvents()
        End While
        ReleaseCOMObject(FC)
        PT = Nothing
        POR = Nothing

        FC = FCIOut.FeatureClass.Insert(True)
        FB = FCIOut.FeatureClass.CreateFeatureBuffer()
        FCP = FCIOutFB.FeatureClass.Insert(True)
        FBP = FCIOutFB.FeatureClass.CreateFeatureBuffer()
        FCIOut.StartEditing()
        FCIOut.StartLoadOnlyMode()
        FCIOutFB.StartEditing()
        FCIOutFB.StartLoadOnlyMode()

        GDS = CType(FCIP.FeatureClass, IGeoDataset)
        XY2 = CType(XY(8), Double(,))
        For j = 0 To XY2.GetUpperBound(0)

            L2 = New VULineOfSight2DProcessor
            L2.Radius = GDS.Extent.Width + GDS.Extent.Height
            L2.SetSourcePoint(XY2(j, 0), XY2(j, 1))

            For I1 = 0 To c - 1
                XY3 = CType(XY(I1), Double(,))
                L2.AddBarrierCoords(XY3)
            Next I1
            L2.Calculate()
            XY3 = L2.ResultVisibilityCoords
            PG = New PolygonClass
            POR = PG
            For k As Integer = 0 To XY3.GetUpperBound(0)
                PT = New PointClass
                PT.PutCoords(XY3(k, 0), XY3(k, 1))
                POR.AddPoint(PT)
            Next
            FB.Shape = PG
            FC.InsertFeature(FB)
            FC.Flush()
        Next j
        FC.Flush()
        ReleaseCOMObject(FC)
        FCP.Flush()
        ReleaseCOMObject(FCP)
        FCIOut.StopLoadOnlyMode()
        FCIOut.StopEditing()
        FCIOutFB.StopLoadOnlyMode()
        FCIOutFB.StopEditing()
        ReleaseCOMObject(F)
        ReleaseCOMObject(PG)
        ReleaseCOMObject(GBAG)
        ReleaseCOMObject(GCOL)
        ReleaseCOMObject(RG)
        ReleaseCOMObject(FB)
        ReleaseCOMObject(FBP)
        ReleaseCOMObject(GDS)
        ReleaseCOMObject(PT)
        ReleaseCOMObject(POR)
        L2 = Nothing
        GD = Nothing

    End Sub

End Class
End Namespace
